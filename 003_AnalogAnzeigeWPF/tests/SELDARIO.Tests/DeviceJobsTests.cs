/*
 * Each test starts a fresh Device and runs one SELDARIO job, then checks the reply, the device's
 * console Output, a file in Seldario.Dir or the run's log. Seldario.Run takes a whole
 * semicolon-separated start line and returns an exit code, while Seldario.Job takes a job name and
 * an optional argument and returns the reply text.
 */
using System;
using System.IO;
using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// The jobs that log in and read or install certificates, each started as the LCM service
    /// starts SELDARIO, against the device stand-in.
    /// </summary>
    public class DeviceJobsTests
    {
        // Globals.CreateCertName: the name before the first dot and the date as _yyMMdd.
        static string Named(string name) => name + "_" + DateTime.Now.ToString("yyMMdd");

        [Fact]
        public void DebugLogsInAndTellsTheDevice()
        {
            using (new Device())
            {
                // The start line has four fields, the first being the run id "01" and the last the
                // device address.
                Assert.Equal(0, Seldario.Run("01;0;Debug;127.0.0.1"));
                // The log is read back under the same run id.
                string log = Seldario.Log("01");
                Assert.Contains("Login successful.", log);
                Assert.Contains("DeviceType: LBP712Cdn", log);
                Assert.Contains("serial number: WDF12345, login method: 1", log);
            }
        }

        [Fact]
        public void GetActiveCertificatesListsTheTlsAnd8021XKeys()
        {
            using (new Device())
            {
                string result = Seldario.Job("GetActiveCertificates");
                Assert.StartsWith("Success,TLS:Default Key#", result);
                // The stand-in shows the start date month first ("MM / dd yyyy"), a day before now.
                Assert.Contains("#" + DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd") + "#", result);
                // The tail holds an empty 802.1X entry ("-" and empty fields), then the device
                // type, serial number and login method that Debug also reports.
                Assert.EndsWith("#CN=Canon LBP712Cdn|802.1X:-####|LBP712Cdn|WDF12345|1", result);
            }
        }

        [Fact]
        public void RequestCsrSavesTheDevicesCsr()
        {
            using (var device = new Device())
            {
                // Deleting the old file first means the StartsWith check can only pass on a newly
                // written CSR.
                File.Delete(Path.Combine(Seldario.Dir, "csr1.local.pem"));
                // The argument is the output file, then the subject as
                // host#country#state#city#organization#unit, the order the device echoes as C, S,
                // L, O, OU and CN.
                Assert.Equal("Successfully requested CSR.", Seldario.Job("RequestCSR", "csr1.local.pem;csr1.local#DE#Bayern#Muenchen#JALNOLIO#IT"));
                Assert.StartsWith("-----BEGIN CERTIFICATE REQUEST-----", File.ReadAllText(Path.Combine(Seldario.Dir, "csr1.local.pem")));
                // The key name is the host's part before the first dot plus the date, so
                // csr1.local gives csr1_ followed by yyMMdd.
                Assert.Contains("CSR generated: " + Named("csr1") + " C=DE, S=Bayern, L=Muenchen, O=JALNOLIO, OU=IT, CN=csr1.local", device.Output);
            }
        }

        [Fact]
        public void InstallCertificateFromCsrInstallsTheSignedCertificate()
        {
            using (var device = new Device())
            {
                Seldario.CertificateFromCsr("cert1.local");
                Assert.Contains("Certificate installed: " + Named("cert1"), device.Output);
            }
        }

        [Fact]
        public void InstallCACertificateRegistersTheFile()
        {
            using (var device = new Device())
            {
                // openssl makes a self-signed certificate that serves as the CA file.
                Seldario.Openssl("req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out rootca.pem -subj /CN=Root-Test-CA -days 30");
                Assert.Equal("Successfully installed CA certificate.", Seldario.Job("InstallCACertificate", "rootca.pem"));
                Assert.Contains("CA certificate registered: CN=Root-Test-CA", device.Output);
            }
        }

        [Fact]
        public void InstallPkcs12CertificateRegistersTheKey()
        {
            using (new Device())
            {
                Seldario.Openssl("req -x509 -newkey rsa:2048 -nodes -keyout wlan.key -out wlan.crt -subj /CN=wlan.local -days 30");
                // The password's '&' and '+' must reach the device as they are, and the log masks it
                // for a .p12 file as for a .pfx.
                Seldario.Openssl("pkcs12 -export -in wlan.crt -inkey wlan.key -out wlan.p12 -passout pass:Secr&t+1");
                Assert.Equal("Successfully installed PKCS12 certificate.", Seldario.Job("InstallPKCS12Certificate", "wlan.p12;Secr&t+1"));
                Assert.DoesNotContain("Secr&t+1", Seldario.Log("01"));
            }
        }

        [Fact]
        public void WrongPasswordAndUnknownCommandAreReported()
        {
            // The Device is started with a different password, so login fails and the job's reply
            // is the login error.
            using (new Device("--password 1111111"))
                Assert.Equal("Error. Login failure.", Seldario.Job("GetActiveCertificates"));
            // A second, normal Device shows that an unknown job name gets its own error.
            using (new Device())
                Assert.Equal("Error. Unknown command.", Seldario.Job("Bogus"));
        }
    }
}
