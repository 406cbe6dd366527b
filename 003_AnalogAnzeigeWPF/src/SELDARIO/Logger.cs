using System;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace SELDARIO
{
    public static class Logger
    {
        private static readonly object _lock = new object();

        // TextBox may be null until Init() is called; Log() is safe in both directions
        private static TextBox _logTextBox = null;

        // Log directory is always relative to the exe, never absolute
        private static string LogDir => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
        /// <summary>
        /// There is one file per ProcessNumber, so parallel processes never write to the same log.
        /// </summary>
        private static string LogFile => Path.Combine(LogDir, "DebugLog" + Globals.ProcessNumber + ".txt");

        public static void Init(TextBox textBox)
        {
            _logTextBox = textBox;
        }

        public static void Log(string message)
        {
            string line = DateTime.Now.ToString("HH:mm:ss") + "  " + message;

            // Logging only gates the file. The TextBox receives every line regardless.
            if (Globals.Logging > 0)
            {
                // The lock serialises file access between threads of this process, and keeps the
                // KeepLogs check and the first write together.
                lock (_lock)
                {
                    Directory.CreateDirectory(LogDir);
                    // With KeepLogs false the first write overwrites the file, so each run starts
                    // with a fresh log. KeepLogs is then set so later lines append.
                    if (Globals.KeepLogs)
                    {
                        try
                        {
                            File.AppendAllText(LogFile, line + Environment.NewLine, Encoding.UTF8);
                        }
                        catch (Exception ex)
                        {
                            // Log write failed — write a minimal fallback entry and do NOT recurse
                            try
                            {
                                // There is one fallback file per process and day. It records the
                                // exception together with the line that could not be written.
                                string fallback = Path.Combine(LogDir, "ErrorLog" + Globals.ProcessNumber + "_" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
                                string errLine = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  [WRITE ERROR] {ex.GetType().Name}: {ex.Message}{Environment.NewLine}  Original message: {line}{Environment.NewLine}";
                                File.AppendAllText(fallback, errLine, Encoding.UTF8);
                            }
                            catch { /* truly give up — do not recurse into Log() */ }
                        }
                    }
                    else
                    {
                        try { File.WriteAllText(LogFile, line + Environment.NewLine, Encoding.UTF8); Globals.KeepLogs = true; }
                        catch (Exception ex)
                        {
                            // Log write failed — write a minimal fallback entry and do NOT recurse
                            try
                            {
                                string fallback = Path.Combine(LogDir, "ErrorLog" + Globals.ProcessNumber + "_" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
                                string errLine = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  [WRITE ERROR on first log write] {ex.GetType().Name}: {ex.Message}{Environment.NewLine}  Original message: {line}{Environment.NewLine}";
                                File.AppendAllText(fallback, errLine, Encoding.UTF8);
                            }
                            catch { /* truly give up — do not recurse into Log() */ }
                        }
                    }
                }
            }

            // Guard against TextBox not yet initialised (e.g. called from ProcessArguments)
            if (_logTextBox == null) return;

            // Always marshal to the TextBox's own thread to avoid cross-thread exceptions
            if (_logTextBox.InvokeRequired)
            {
                // BeginInvoke returns without waiting, so the caller is never blocked by the UI
                // thread.
                _logTextBox.BeginInvoke(new Action(() =>
                {
                    AppendLine(line);
                }));
            }
            else
            {
                AppendLine(line);
            }
        }

        private static void AppendLine(string line)
        {
            _logTextBox.AppendText(line + Environment.NewLine);
            // Moving the caret to the end and scrolling keeps the newest line visible.
            _logTextBox.SelectionStart = _logTextBox.Text.Length;
            _logTextBox.ScrollToCaret();
        }
    }
}
