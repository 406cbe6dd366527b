/*
 * Tests the live view of MainForm. A timer reads the Service, the Onboarding and the selected
 * station log from a logs folder beside the test executable into three text boxes. Each test
 * recreates that folder and opens a new form, writes files and runs Pump until the timer has
 * ticked, then reads the private controls by reflection. ClearTests reuses the static paths and
 * helpers, and both classes share the one folder, so tests run one at a time.
 */
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace QuaneMex.Tests
{
    /// <summary>Drives MainForm as Program.Main creates it, with its logs/ folder beside the executable.</summary>
    public class LiveViewTests : IDisposable
    {
        internal static readonly string Logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs");
        /// <summary>
        /// The weekday in English whatever the machine culture, for example "Monday", as used in
        /// the day log file names.
        /// </summary>
        internal static readonly string Day = DateTime.Now.ToString("dddd", new CultureInfo("en-US"));
        internal static string ServiceLog => Path.Combine(Logs, $"JALNOLIO_LCM_Service_{Day}_DayLog.txt");
        internal static string OnboardingLog => Path.Combine(Logs, $"OnboardingService_{Day}_DayLog.txt");
        /// <summary>
        /// D2 pads the station number: 7 gives DebugLog07.txt, 10 gives DebugLog10.txt.
        /// </summary>
        internal static string StationLog(int n) => Path.Combine(Logs, $"DebugLog{n:D2}.txt");

        protected readonly MainForm form;

        public LiveViewTests()
        {
            if (Directory.Exists(Logs)) Directory.Delete(Logs, true);
            Directory.CreateDirectory(Logs);
            form = new MainForm();
            form.Show();
        }

        public void Dispose() => form.Close();

        /// <summary>
        /// Reads a private instance field of the form by name; a wrong name makes GetField return
        /// null and the call throw.
        /// </summary>
        internal static T Get<T>(Form f, string name) =>
            (T)f.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);

        protected TextBox Box(string name) => Get<TextBox>(form, name);

        /// <summary>Runs the message loop long enough for the one-second timer to tick.</summary>
        internal static void Pump(int ms = 1600)
        {
            // DoEvents handles pending messages, timer ticks included; 1600 ms leaves margin past
            // one tick, and the short sleep keeps the loop from spinning.
            var end = DateTime.Now.AddMilliseconds(ms);
            while (DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(20); }
        }

        [Fact]
        public void TickShowsNewLinesAndMissingFiles()
        {
            File.WriteAllText(ServiceLog, "first\r\nsecond line");
            Pump();
            Assert.Equal(new[] { "first", "second line" }, Box("txtService").Lines);
            // A missing file is shown as a bracketed message that holds its full path.
            Assert.Equal($"[Datei nicht gefunden: {OnboardingLog}]", Box("txtOnboarding").Text);
            Assert.Equal($"[Datei nicht gefunden: {StationLog(1)}]", Box("txtSELDARIO").Text);
        }

        [Fact]
        public void TickKeepsOnlyTheLastThousandLines()
        {
            using (var w = new StreamWriter(OnboardingLog))
                for (int i = 1; i <= 1500; i++) w.Write((i > 1 ? "\r\n" : "") + "line " + i);
            Pump();
            var lines = Box("txtOnboarding").Lines;
            Assert.Equal(1000, lines.Length);
            Assert.Equal("line 501", lines[0]);
            Assert.Equal("line 1500", lines[999]);
        }

        [Fact]
        public void StationRadioSwitchesThirdBoxAtOnce()
        {
            File.WriteAllText(StationLog(7), "station seven");
            Get<RadioButton>(form, "rb07").Checked = true;
            // There is no Pump here, so checking a station button must reload the third box at
            // once, not at the next tick.
            Assert.Equal("station seven", Box("txtSELDARIO").Text);
            Get<RadioButton>(form, "rb10").Checked = true;
            Assert.Equal($"[Datei nicht gefunden: {StationLog(10)}]", Box("txtSELDARIO").Text);
        }

        [Fact]
        public void StopHoldsTheBoxUntilStart()
        {
            File.WriteAllText(ServiceLog, "before");
            Pump();
            var button = Get<Button>(form, "btnStartStop");
            // The first click turns the button caption to "Start" and stops the updates, so the
            // file changed meanwhile must not appear until the second click.
            button.PerformClick();
            Assert.Equal("Start", button.Text);
            File.WriteAllText(ServiceLog, "after");
            Pump();
            Assert.Equal("before", Box("txtService").Text);
            button.PerformClick();
            Pump();
            Assert.Equal("after", Box("txtService").Text);
        }
    }
}
