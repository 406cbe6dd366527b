using System;
using System.IO;
using System.Windows.Forms;

namespace SELDARIO
{
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            Globals.myIniFile = new IniFile(Globals.ResultFileName);

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Only out-of-memory is handled here; other unhandled exceptions take the default
            // path.
            AppDomain.CurrentDomain.UnhandledException += (sender, e) =>
            {
                if (e.ExceptionObject is OutOfMemoryException)
                {
                    // The path is relative to the current directory. Write failures are swallowed
                    // so FailFast still ends the process.
                    try { File.AppendAllText("oom_crash.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " OUT OF MEMORY\r\n"); }
                    catch { }
                    Environment.FailFast("Out of memory");
                }
            };

            Application.Run(new MainForm());
            // The engine's dispose in OnFormClosing can't resume once the message loop has ended;
            // under Mono the process would then wait for Playwright's driver for ever.
            Environment.Exit(0);
        }
    }
}
