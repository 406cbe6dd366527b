/*
 * Live log viewer that rereads the tails of three log files every second from a "logs" folder next
 * to the executable. The service and onboarding logs are named after the current English weekday,
 * and the third panel shows one of ten numbered debug logs picked by radio buttons. LoadLog
 * replaces a box's text only when the file content differs, then scrolls to the end. Start/Stop
 * pauses the timer, and each Clear button asks for confirmation through CenteredMessageBox before
 * emptying the file and its box.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Linq;
using System.Runtime.InteropServices;
using System.Globalization;

namespace QuaneMex
{
    public partial class MainForm : Form
    {
        [DllImport("user32.dll")]
        private static extern int SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);

        private Timer refreshTimer;
        private const int MaxLines = 1000; // Lese die letzten 1000 Zeilen

        /// <summary>
        /// The weekday is formatted with en-US so the file name stays English on any locale. The
        /// path is rebuilt on every access, so it switches to the new day's file after midnight. On
        /// a Monday this is "JALNOLIO_LCM_Service_Monday_DayLog.txt".
        /// </summary>
        private string LogPath_Service => Path.Combine(logBasePath, $"JALNOLIO_LCM_Service_{DateTime.Now.ToString("dddd", new CultureInfo("en-US"))}_DayLog.txt");
        /// <summary>
        /// Uses the same en-US weekday rule as the service log path, so it also switches files at
        /// midnight.
        /// </summary>
        private string LogPath_Onboarding => Path.Combine(logBasePath, $"OnboardingService_{DateTime.Now.ToString("dddd", new CultureInfo("en-US"))}_DayLog.txt");
        /// <summary>
        /// This is only a prefix: GetWS2Path appends a two-digit index and ".txt", so index 3 gives
        /// "DebugLog03.txt".
        /// </summary>
        private string LogPath_WS2Base => Path.Combine(logBasePath, "DebugLog");

        private bool isRunning = true;
        private string WeekDayName = DateTime.Now.ToString("dddd");
        /// <summary>
        /// The folder is resolved against the executable's directory, not the current working
        /// directory.
        /// </summary>
        private string logBasePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs");
        // UI-Controls
        private Panel panelTop;
        private Button btnStartStop;
        private Label lblVersion;
        private Button btnClearAll;
        private TableLayoutPanel tableMain;

        private GroupBox grpService, grpOnboarding, grpSELDARIO;
        private TextBox txtService, txtOnboarding, txtSELDARIO;
        private Button btnClearService, btnClearOnboarding, btnClearSELDARIO;
        private Panel panelSELDARIO;
        private RadioButton rb01, rb02, rb03, rb04, rb05, rb06, rb07, rb08, rb09, rb10;

        /// <summary>
        /// The timer starts here, which matches isRunning being true and the designer's initial
        /// button text "Stop".
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            SetupTimer();
        }

        private void SetupTimer()
        {
            refreshTimer = new Timer();
            refreshTimer.Interval = 1000; // alle Sekunde
            refreshTimer.Tick += RefreshTimer_Tick;
            refreshTimer.Start();
        }

        /// <summary>
        /// Each tick runs on the UI thread and rereads all three files, so a slow disk delays the
        /// whole form.
        /// </summary>
        private void RefreshTimer_Tick(object sender, EventArgs e)
        {
            // Service-Log
            LoadLog(LogPath_Service, txtService);
            // Onboarding-Log
            LoadLog(LogPath_Onboarding, txtOnboarding);
            // SELDARIO-Log abhängig vom gewählten RadioButton
            LoadLog(GetWS2Path(), txtSELDARIO);
        }

        private string GetWS2Path()
        {
            int idx = GetSelectedWS2Index();
            return $"{LogPath_WS2Base}{idx:D2}.txt";
        }

        /// <summary>
        /// Reads the int Tag of the checked radio button. If no button is checked or its Tag is not
        /// an int, it returns 1.
        /// </summary>
        private int GetSelectedWS2Index()
        {
            foreach (Control ctrl in panelSELDARIO.Controls)
            {
                if (ctrl is RadioButton rb && rb.Checked && rb.Tag is int idx)
                    return idx;
            }
            return 1; // Fallback
        }

        /// <summary>
        /// A missing file or any exception puts a bracketed message into the box instead of
        /// throwing. Skipping unchanged content keeps the caret and scroll position from being
        /// reset every second.
        /// </summary>
        private void LoadLog(string filePath, TextBox textBox)
        {
            try
            {
                if (!File.Exists(filePath))
                {
                    textBox.Text = $"[Datei nicht gefunden: {filePath}]";
                    return;
                }

                string[] lines = ReadLastLines(filePath, MaxLines);
                string content = string.Join(Environment.NewLine, lines);
                if (textBox.Text != content)
                {
                    textBox.Text = content;
                    
                    textBox.SelectionStart = textBox.Text.Length;
                    textBox.ScrollToCaret();
                }
            }
            catch (Exception ex)
            {
                textBox.Text = $"[Fehler: {ex.Message}]";
            }
        }

        private int GetFirstVisibleLine(TextBox tb)
        {
            return SendMessage(tb.Handle, 0x00CE, 0, 0);
        }

        /// <summary>
        /// Reads the file backwards in 4096-byte blocks and stops at the file start or once count
        /// lines are collected. FileShare.ReadWrite lets it read a file another process still has
        /// open for writing. Each decoded block has the carried partial line appended, and every
        /// piece after the first split piece is a complete line inserted at the front.
        /// </summary>
        private string[] ReadLastLines(string filePath, int count)
        {
            var lines = new System.Collections.Generic.List<string>();
            byte[] buffer = new byte[4096];

            using (FileStream fs = new FileStream(filePath,
                FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                long pos = fs.Length;
                string leftover = "";

                while (pos > 0 && lines.Count < count)
                {
                    long toRead = Math.Min(buffer.Length, pos);
                    pos -= toRead;
                    fs.Seek(pos, SeekOrigin.Begin);

                    int read = fs.Read(buffer, 0, (int)toRead);
                    // Bytes at the block start that continue a character begun before it (at most
                    // three in UTF-8) are left to the next block, so that character is decoded whole.
                    int start = 0;
                    while (pos > 0 && start < 3 && (buffer[start] & 0xC0) == 0x80) start++;
                    // Moving pos forward makes the next, earlier block read the skipped
                    // continuation bytes again at its end.
                    pos += start;
                    string chunk = Encoding.UTF8.GetString(buffer, start, read - start) + leftover;

                    var split = chunk.Split(new[] { '\n' });
                    leftover = split[0];
                    for (int i = split.Length - 1; i >= 1; i--)
                        lines.Insert(0, split[i].TrimEnd('\r'));
                }

                // At the file start, the carried piece is the first line. For the file "a\nb\n",
                // the split gives "a", "b" and "", and the result is a, b, and an empty last line.
                if (lines.Count < count && leftover.Length > 0)
                    lines.Insert(0, leftover);
            }

            // Nur die letzten 'count' Zeilen
            return lines.Skip(Math.Max(0, lines.Count - count)).ToArray();
        }

        /// <summary>
        /// Strips a leading four digits, dash, two digits, dash, two digits, plus any whitespace
        /// after it. A line of any other shape is returned unchanged.
        /// </summary>
        private string RemoveLeadingDate(string line)
        {
            if (line.Length >= 10 &&
                line[4] == '-' && line[7] == '-' &&
                char.IsDigit(line[0]) && char.IsDigit(line[1]) &&
                char.IsDigit(line[2]) && char.IsDigit(line[3]) &&
                char.IsDigit(line[5]) && char.IsDigit(line[6]) &&
                char.IsDigit(line[8]) && char.IsDigit(line[9]))
            {
                // Entferne "YYYY-MM-DD" und danach evtl. Leerzeichen(n)
                return line.Substring(10).TrimStart();
            }
            return line;
        }

        private void btnStartStop_Click(object sender, EventArgs e)
        {
            if (isRunning)
            {
                refreshTimer.Stop();
                isRunning = false;
                btnStartStop.Text = "Start";
            }
            else
            {
                refreshTimer.Start();
                isRunning = true;
                btnStartStop.Text = "Stop";
            }
        }

        // Clear-All-Button:
        private void btnClearAll_Click(object sender, EventArgs e)
        {
            // All ten debug files are emptied whatever the selection. They are passed a null box,
            // so the SELDARIO box is cleared once afterwards.
            if (CenteredMessageBox.Show(
                    this,
                    "Clear all logs?",
                    "Confirm",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question
                ) == DialogResult.Yes)
            {
                ClearLogFile(LogPath_Service, txtService);
                ClearLogFile(LogPath_Onboarding, txtOnboarding);
                for (int i = 1; i <= 10; i++)
                    ClearLogFile($"{LogPath_WS2Base}{i:D2}.txt", null);
                txtSELDARIO.Clear();
            }
        }

        // Einzelne Clear-Buttons:
        private void btnClearService_Click(object sender, EventArgs e)
        {
            if (ConfirmClear("Service"))
                ClearLogFile(LogPath_Service, txtService);
        }
        private void btnClearOnboarding_Click(object sender, EventArgs e)
        {
            if (ConfirmClear("Onboarding"))
                ClearLogFile(LogPath_Onboarding, txtOnboarding);
        }
        private void btnClearSELDARIO_Click(object sender, EventArgs e)
        {
            // The index is read only for the confirmation text, and GetWS2Path reads the selection
            // again itself.
            int idx = GetSelectedWS2Index();
            if (ConfirmClear($"SELDARIO {idx:D2}"))
                ClearLogFile(GetWS2Path(), txtSELDARIO);
        }

        private bool ConfirmClear(string logName)
        {
            return CenteredMessageBox.Show(
                       this,
                       $"Clear log '{logName}' ?",
                       "Confirm",
                       MessageBoxButtons.YesNo,
                       MessageBoxIcon.Question
                   ) == DialogResult.Yes;
        }

        /// <summary>
        /// Truncates the file to zero length instead of deleting it. A missing file just clears the
        /// box, and the next tick refills the box from the emptied file.
        /// </summary>
        private void ClearLogFile(string filePath, TextBox textBox)
        {
            try
            {
                if (File.Exists(filePath))
                    File.WriteAllText(filePath, string.Empty);

                textBox?.Clear();
            }
            catch (Exception ex)
            {
                CenteredMessageBox.Show(this,
                    $"Error deleting:\n{ex.Message}", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        // SELDARIO-RadioButton geändert → Log sofort neu laden
        private void RadioSELDARIO_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged fires for both the unchecked and the newly checked button, so only
            // the checked one reloads. Clearing first forces LoadLog to replace the text and
            // scroll to the end.
            if (sender is RadioButton rb && rb.Checked)
            {
                txtSELDARIO.Clear();
                LoadLog(GetWS2Path(), txtSELDARIO);
            }
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Stops and disposes the timer before the base closing logic runs.
            refreshTimer?.Stop();
            refreshTimer?.Dispose();
            base.OnFormClosing(e);
        }

    }
}
