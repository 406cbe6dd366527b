/*
 * Tests the Clear and Clear all buttons of MainForm. Each test empties the logs folder beside the
 * executable, then opens a new form, writes log files and runs Pump so the form's timer loads
 * them. It then clicks a button and answers the confirmation box through Click, which polls for
 * open modal forms. The paths, the reflection helper Get and Pump come from LiveViewTests through
 * the static import.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static QuaneMex.Tests.LiveViewTests;

namespace QuaneMex.Tests
{
    /// <summary>Clear and Clear all Logs through MainForm, answering the modal message box as a user would.</summary>
    public class ClearTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own form, and Dispose
        /// closes it.
        /// </summary>
        readonly MainForm form;

        public ClearTests()
        {
            // Recreating the folder before the form exists means each test starts with no log
            // files, so nothing from an earlier test can show up in a box.
            if (Directory.Exists(Logs)) Directory.Delete(Logs, true);
            Directory.CreateDirectory(Logs);
            form = new MainForm();
            form.Show();
        }

        public void Dispose() => form.Close();

        TextBox Box(string name) => Get<TextBox>(form, name);

        /// <summary>
        /// Clicks the button; each message box it opens is answered by clicking the next reply's
        /// button. Returns the captions of the boxes that came up.
        /// </summary>
        static string Click(Button button, params string[] replies)
        {
            // The modal box runs its own message loop inside PerformClick, and this Windows Forms
            // timer ticks in that loop, which is how the replies are clicked before PerformClick
            // returns.
            var captions = new List<string>();
            Form answered = null;
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    // The main form is not modal, so only message boxes match; skipping the box
                    // just answered stops a box that is still closing from being counted on the
                    // next tick.
                    var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f != answered);
                    // Once every reply has been used, later boxes are left open; Single below
                    // throws if no button carries the expected reply text.
                    if (box == null || captions.Count == replies.Length) return;
                    answered = box;
                    captions.Add(box.Text);
                    // With replies "Yes","OK", the first box is answered Yes and the following
                    // error box OK, and the captions read "Confirm,Error".
                    box.Controls.OfType<Button>().Single(b => b.Text == replies[captions.Count - 1]).PerformClick();
                };
                timer.Start();
                button.PerformClick();
            }
            // Joined with commas; an empty string means no box came up.
            return string.Join(",", captions);
        }

        [Fact]
        public void ClearAsksAndNoKeepsYesEmptiesEachBox()
        {
            // Station 3 is selected, so the third box shows DebugLog03; the station 4 file checks
            // that clearing touches only the selected station.
            Get<RadioButton>(form, "rb03").Checked = true;
            var boxes = new[] { ("Service", ServiceLog), ("Onboarding", OnboardingLog), ("SELDARIO", StationLog(3)) };
            foreach (var (name, file) in boxes) File.WriteAllText(file, name + " line");
            File.WriteAllText(StationLog(4), "other station");
            // Pump lets the timer fill the boxes first, so the later box text checks compare
            // against loaded content.
            Pump();
            foreach (var (name, file) in boxes)
            {
                var clear = Get<Button>(form, "btnClear" + name);
                // Answering No must leave both the file and its box unchanged; Yes must empty
                // both.
                Assert.Equal("Confirm", Click(clear, "No"));
                Assert.Equal(name + " line", File.ReadAllText(file));
                Assert.Equal(name + " line", Box("txt" + name).Text);
                Assert.Equal("Confirm", Click(clear, "Yes"));
                Assert.Equal("", File.ReadAllText(file));
                Assert.Equal("", Box("txt" + name).Text);
            }
            Assert.Equal("other station", File.ReadAllText(StationLog(4)));
        }

        [Fact]
        public void ClearAllYesEmptiesServiceOnboardingAndAllStations()
        {
            // Service, Onboarding and station logs 1 through 10, twelve files in all, so Clear all
            // must reach stations that are not shown.
            var files = new[] { ServiceLog, OnboardingLog }.Concat(Enumerable.Range(1, 10).Select(StationLog)).ToList();
            foreach (var f in files) File.WriteAllText(f, "old");
            Pump();
            var clearAll = Get<Button>(form, "btnClearAll");
            Assert.Equal("Confirm", Click(clearAll, "No"));
            Assert.All(files, f => Assert.Equal("old", File.ReadAllText(f)));
            Assert.Equal("Confirm", Click(clearAll, "Yes"));
            Assert.All(files, f => Assert.Equal("", File.ReadAllText(f)));
            // Only the three visible boxes can be checked; the station box shows the default
            // station.
            Assert.All(new[] { "txtService", "txtOnboarding", "txtSELDARIO" }, b => Assert.Equal("", Box(b).Text));
        }

        [Fact]
        public void FileThatCannotBeWrittenShowsErrorBox()
        {
            // Pump first so the box shows the file before the lock is taken.
            File.WriteAllText(ServiceLog, "held");
            Pump();
            // The writing service holds the log without sharing it.
            using (new FileStream(ServiceLog, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                Assert.Equal("Confirm,Error", Click(Get<Button>(form, "btnClearService"), "Yes", "OK"));
            // The failed write ends in an error box and the form stays open.
            Assert.True(form.Visible);
        }
    }
}
