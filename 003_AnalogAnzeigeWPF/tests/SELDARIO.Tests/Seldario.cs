using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Xunit;

// Every test starts SELDARIO.exe, which writes the same WS2Result.ini and Logs/ beside itself.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SELDARIO.Tests
{
    /// <summary>
    /// Starts SELDARIO.exe as the LCM service does (mono, one argument string) and reads back
    /// WS2Result.ini and Logs/DebugLog&lt;Proc&gt;.txt.
    /// </summary>
    internal static class Seldario
    {
        public static readonly string Dir = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "..", "..", "..", "..", "..", "src", "SELDARIO", "bin", "Debug", "net48"));

        /// <summary>
        /// Starts SELDARIO.exe with the argument, or with none when it is null. Old results and
        /// logs go first.
        /// </summary>
        public static Process Start(string argument)
        {
            File.Delete(Path.Combine(Dir, "WS2Result.ini"));
            if (Directory.Exists(Path.Combine(Dir, "Logs"))) Directory.Delete(Path.Combine(Dir, "Logs"), true);

            var psi = new ProcessStartInfo("mono", "SELDARIO.exe" + (argument == null ? "" : " \"" + argument + "\""))
            {
                WorkingDirectory = Dir,
                UseShellExecute = false,
            };
            return Process.Start(psi);
        }

        /// <summary>
        /// Runs one job to its end and returns the exit code.
        /// </summary>
        public static int Run(string argument, int timeoutMs = 120000)
        {
            using (var p = Start(argument))
            {
                if (!p.WaitForExit(timeoutMs))
                {
                    p.Kill();
                    throw new TimeoutException("SELDARIO did not end: " + argument);
                }
                return p.ExitCode;
            }
        }

        /// <summary>
        /// Runs command against the device stand-in (host 127.0.0.1, login method 0) with the
        /// further arguments p, and returns the result SELDARIO wrote for it.
        /// </summary>
        public static string Job(string command, string p = "")
        {
            Run("01;0;" + command + ";127.0.0.1" + (p == "" ? "" : ";" + p));
            return Result("127.0.0.1", command);
        }

        /// <summary>
        /// Runs openssl in SELDARIO's folder (CertificateBasePath is "."), such as to sign a CSR
        /// by a test CA made there.
        /// </summary>
        public static void Openssl(string arguments)
        {
            var psi = new ProcessStartInfo("openssl", arguments) { WorkingDirectory = Dir, UseShellExecute = false, RedirectStandardError = true };
            using (var p = Process.Start(psi))
            {
                string err = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException("openssl " + arguments + ": " + err);
            }
        }

        /// <summary>
        /// Makes the test CA (ca.pem, ca.key) in SELDARIO's folder, requests a CSR for cn (saved as
        /// cn.pem), signs it by that CA as cn.cer and installs it: the device then holds a key named
        /// Globals.CreateCertName(cn) with its certificate.
        /// </summary>
        public static void CertificateFromCsr(string cn)
        {
            Openssl("req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.pem -subj /CN=SELDARIO-Test-CA -days 30");
            Assert.Equal("Successfully requested CSR.", Job("RequestCSR", cn + ".pem;" + cn + "#DE#Bayern#Muenchen#JALNOLIO#IT"));
            Openssl("x509 -req -in " + cn + ".pem -CA ca.pem -CAkey ca.key -CAcreateserial -days 30 -out " + cn + ".cer");
            Assert.Equal("Successfully installed certificate from CSR.", Job("InstallCertificateFromCSR", cn + ".cer"));
        }

        /// <summary>
        /// The value of key under [section] in WS2Result.ini, or null.
        /// </summary>
        public static string Result(string section, string key)
        {
            string file = Path.Combine(Dir, "WS2Result.ini");
            if (!File.Exists(file)) return null;
            bool inSection = false;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                if (line.StartsWith("[")) { inSection = line == "[" + section + "]"; continue; }
                int eq = line.IndexOf('=');
                if (inSection && eq > 0 && line.Substring(0, eq).Trim() == key) return line.Substring(eq + 1).Trim();
            }
            return null;
        }

        public static string Log(string proc)
        {
            string file = Path.Combine(Dir, "Logs", "DebugLog" + proc + ".txt");
            return File.Exists(file) ? File.ReadAllText(file) : "";
        }

        public static bool Listening(int port)
        {
            try
            {
                using (var c = new TcpClient())
                    return c.ConnectAsync("127.0.0.1", port).Wait(1000) && c.Connected;
            }
            catch { return false; }
        }

        /// <summary>
        /// Waits (up to two minutes) until nothing listens on the ports SELDARIO probes, such as a
        /// device stand-in that another test still runs.
        /// </summary>
        public static void WaitUntilNothingListens(params int[] ports)
        {
            var end = DateTime.UtcNow.AddMinutes(2);
            while (Array.Exists(ports, Listening))
            {
                if (DateTime.UtcNow > end) throw new InvalidOperationException("Something still listens on 127.0.0.1:" + string.Join("/", ports) + ".");
                Thread.Sleep(1000);
            }
        }
    }
}
