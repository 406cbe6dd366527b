using System.Diagnostics;
using System.Threading;
using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// Manual mode: SELDARIO started with no argument, driven through its window with xdotool as
    /// a user does, against the device stand-in.
    /// </summary>
    public class ManualModeTests
    {
        [Fact]
        public void LogonButtonLogsInAndReadsTheActiveCertificates()
        {
            using (new Device())
            {
                LogOnByHand();
                string log = Seldario.Log("");
                Assert.Contains("Login successful.", log);
                Assert.Contains("DeviceType: LBP712Cdn", log);
                Assert.StartsWith("Success,TLS:Default Key#", Seldario.Result("127.0.0.1", "GetActiveCertificates"));
            }
        }

        [Fact]
        public void LogonButtonSendsBasicAuthenticationOnlyToTheDevice()
        {
            using (var device = new BasicAuthDevice())
            {
                LogOnByHand();
                device.AssertOnlyTheDeviceGotTheCredentials();
            }
        }

        /// <summary>
        /// Starts SELDARIO with no argument, types 127.0.0.1 and port 8000 into its window, clicks
        /// "Logon + GAC" until the result is written, then ends it.
        /// </summary>
        static void LogOnByHand()
        {
            // The browser of an earlier start must be gone, or its window is taken for this one's.
            for (int i = 0; i < 30 && Xdotool("search --class chromium") != ""; i++)
                Thread.Sleep(1000);
            using (var p = Seldario.Start(null))
            {
                try
                {
                    // The browser opens once the form has loaded, and takes the keyboard focus: the
                    // keys are sent to the form's window.
                    for (int i = 0; i < 60 && Xdotool("search --class chromium") == ""; i++)
                        Thread.Sleep(1000);
                    string w = Xdotool("search --name ^SELDARIO$").Split('\n')[0];

                    // Points inside the IP box, the port box and the button as Mono lays out the
                    // form. The port box starts at 80; the stand-in listens on 8000.
                    Xdotool("mousemove --window " + w + " 190 23 click 1 key --window " + w + " ctrl+a type --window " + w + " 127.0.0.1");
                    Xdotool("mousemove --window " + w + " 350 23 click 1 key --window " + w + " ctrl+a type --window " + w + " 8000");
                    // Until the browser has started, the button only logs "Playwright is not ready.".
                    int clicks = 0;
                    do
                    {
                        Xdotool("mousemove --window " + w + " 68 23 click 1");
                        Thread.Sleep(1000);
                    } while (++clicks < 60 && Seldario.Log("").TrimEnd().EndsWith("Playwright is not ready."));
                    // "logging in ..." and "reading certificate list ..." come first.
                    for (int i = 0; i < 60 && (Seldario.Result("127.0.0.1", "GetActiveCertificates") ?? "...").EndsWith("..."); i++)
                        Thread.Sleep(1000);
                }
                finally
                {
                    p.Kill();
                    p.WaitForExit(5000);
                }
            }
        }

        static string Xdotool(string arguments)
        {
            // Its stderr is kept off the test output: xdotool warns there about the focus that Xvfb reports.
            var psi = new ProcessStartInfo("xdotool", arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            using (var p = Process.Start(psi))
            {
                string output = p.StandardOutput.ReadToEnd().Trim();
                p.WaitForExit();
                return output;
            }
        }
    }
}
