/*
 * Each test starts a fresh Device, runs one SELDARIO job through Seldario.Job and checks the job's
 * reply, the device's console Output, or the GetActiveCertificates string, whose segments read
 * like "TLS:name#…" and "|802.1X:name#…". Keys made through Seldario.CertificateFromCsr carry a
 * date suffix after the host part, so most checks match only the prefix such as "ssl1_".
 */
using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// The jobs that put a key to use (TLS, IEEE 802.1X), switch TLS and remove unused keys,
    /// against the device stand-in; GetActiveCertificates reads the outcome back.
    /// </summary>
    public class ActivationTests
    {
        /// <summary>
        /// Reads back which key each use holds, so a test can see what a job changed.
        /// </summary>
        static string Active() => Seldario.Job("GetActiveCertificates");

        [Fact]
        public void ActivateSslCertificateUsesTheKeyFromTheCsr()
        {
            // Disposing the Device stops its process, so keys made here do not reach the next
            // test.
            using (var device = new Device())
            {
                Seldario.CertificateFromCsr("ssl1.local");
                Assert.Equal("Successfully activated SSL certficate.", Seldario.Job("ActivateSSLCertificate", "ssl1.local"));
                Assert.Contains("TLS:ssl1_", Active());
                // TLS activation is expected to restart the device, seen as "Restart" in its
                // output.
                Assert.Contains("Restart", device.Output);
            }
        }

        [Fact]
        public void Activate8021XCertificateUsesTheKeyAndLogin()
        {
            using (var device = new Device())
            {
                Seldario.CertificateFromCsr("dot1x.local");
                // The argument holds the host name, the login and a third value, separated by
                // semicolons.
                Assert.Equal("Successfully activated 802.1X certficate.", Seldario.Job("Activate8021XCertificate", "dot1x.local;wlanuser;radius1"));
                // The leading '|' ties the match to the 802.1X segment that follows the TLS one.
                Assert.Contains("|802.1X:dot1x_", Active());
                Assert.Contains("IEEE 802.1X: on, login wlanuser", device.Output);
            }
        }

        [Fact]
        public void ActivateSslAnd8021XCertificateUsesTheKeyForBoth()
        {
            using (new Device())
            {
                Seldario.CertificateFromCsr("both.local");
                Assert.Equal("Successfully activated SSL and 802.1X certficate.", Seldario.Job("ActivateSSLAnd8021XCertificate", "both.local;wlanuser;radius1"));
                string active = Active();
                Assert.Contains("TLS:both_", active);
                Assert.Contains("|802.1X:both_", active);
            }
        }

        [Fact]
        public void ActivateExistingCertificatesTakeTheExactName()
        {
            using (new Device())
            {
                Seldario.CertificateFromCsr("exist.local");
                // Existing keys are named in full, so the date-suffixed name that
                // CertificateFromCsr produced is rebuilt here.
                string name = "exist_" + System.DateTime.Now.ToString("yyMMdd");
                Assert.Equal("Successfully activated existing SSL certficate.", Seldario.Job("ActivateExistingSSLCertificate", name));
                Assert.Equal("Successfully activated existing 802.1X certficate.", Seldario.Job("ActivateExisting8021XCertificate", "Default Key;wlanuser;radius1"));
                // The '#' after the name shows the whole name matched, not only a prefix.
                Assert.Contains("TLS:" + name + "#", Active());
                Assert.Contains("|802.1X:Default Key#", Active());
            }
        }

        [Fact]
        public void AKeyTheDeviceDoesNotHaveIsNotActivated()
        {
            using (new Device())
            {
                Assert.Equal("Error activating existing SSL certificate.", Seldario.Job("ActivateExistingSSLCertificate", "NoSuchKey"));
                // A failed activation leaves the default key on TLS.
                Assert.Contains("TLS:Default Key#", Active());
            }
        }

        [Fact]
        public void DisableAndEnableTlsSwitchTheRemoteUi()
        {
            using (var device = new Device())
            {
                Assert.Equal("Successfully disabled TLS.", Seldario.Job("DisableTLS"));
                Assert.Contains("Remote UI SSL: off", device.Output);
                Assert.Equal("Successfully enabled TLS.", Seldario.Job("EnableTLS"));
                Assert.Contains("Remote UI SSL: on", device.Output);
            }
        }

        [Fact]
        public void RemoveUnusedCertificatesKeepsTheKeysInUse()
        {
            using (var device = new Device())
            {
                Seldario.CertificateFromCsr("unused.local");
                // The key from the CSR is installed but not put to use, so it is deleted, while
                // Default Key, which holds TLS, stays.
                Assert.Equal("Successfully removed unused certificates.", Seldario.Job("RemoveUnusedCertificates"));
                Assert.Contains("Key deleted: unused_", device.Output);
                Assert.DoesNotContain("Key deleted: Default Key", device.Output);
                Assert.Contains("TLS:Default Key#", Active());
            }
        }
    }
}
