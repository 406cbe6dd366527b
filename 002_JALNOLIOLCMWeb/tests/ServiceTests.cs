/*
 * Tests the service state query and the device StartService call against the shared fixture of the
 * "server" collection. Every test here uses that fixture's task file, marker file and data folder.
 * Each test sets the task state with SetTask before it calls anything. The StartService tests also
 * create a device of their own through the API and read its id back from the database. The tests
 * then compare the exact response texts.
 */
using Xunit;

namespace JALNOLIO_LCM_Web.Tests
{
    /// <summary>The scheduled-task state and StartService, through the Task Scheduler stand-in.</summary>
    [Collection("server")]
    public class ServiceTests
    {
        readonly Server s;
        public ServiceTests(Server server) { s = server; }

        /// <summary>
        /// Sends the start request as Admin and returns only the response body, which the tests
        /// match word for word.
        /// </summary>
        string StartService(int id) =>
            s.Call(HttpMethod.Put, "api/Devices", new { DeviceID = id, StartService = true }, s.Admin).Text;

        int Device(string commonName)
        {
            s.Call(HttpMethod.Post, "api/Devices", new { HostName = "127.0.0.1", CommonName = commonName, SerialNumber = "1", CommandFile = "Std", Auto = true }, s.Admin);
            // Single() throws when no row or several rows carry this CommonName, so each test
            // passes a name of its own.
            return Convert.ToInt32(Server.Rows(Path.Combine(s.Data, "JALNOLIO_LCM.db"), "select DeviceID from LCMDevices where CommonName=?", commonName).Single()["DeviceID"]);
        }

        [Fact]
        public void GetState_AnswersReadyDisabledUnknown_OtherCommandUnknown()
        {
            s.SetTask("Ready");
            Assert.Equal("ready", s.GetState());
            // Even while the task is Ready, the command "start" sent by a User answers "unknown".
            Assert.Equal("unknown", s.Call(HttpMethod.Put, "api/Service", new { Command = "start" }, s.User).Text);
            s.SetTask("Disabled");
            Assert.Equal("disabled", s.GetState());
            // With the task file gone, the state reads "unknown" instead of ready or disabled.
            File.Delete(s.TaskFile);
            Assert.Equal("unknown", s.GetState());
        }

        [Fact]
        public void StartService_WritesNextRunOnlyFor_StartsTask_RunningWhileItLives()
        {
            int id = Device("printer-start");
            // longRunning keeps the task alive, so the state stays "running" until StopTask ends
            // it.
            s.SetTask("Ready", longRunning: true);
            Assert.Equal("Service for this device started successfully.", StartService(id));
            Assert.Equal("printer-start", Server.Ini(Path.Combine(s.Data, "JALNOLIO_LCM_Service.ini"), "Settings", "NextRunOnlyFor"));
            // Waits for the marker file, which shows that the task really started, before the
            // state is read.
            Server.WaitFor(() => File.Exists(s.Marker));
            Assert.Equal("running", s.GetState());
            // A second start while the task runs is refused with its own error text.
            Assert.Equal("Error! The JALNOLIO-LCM service is just running. Please try again later.", StartService(id));
            s.StopTask();
            Assert.Equal("ready", s.GetState());
        }

        [Fact]
        public void StartService_ErrorTexts_Disabled_Missing_UnknownDevice()
        {
            int id = Device("printer-err");
            s.SetTask("Disabled");
            Assert.Equal("Error! The JALNOLIO-LCM service is disabled.", StartService(id));
            File.Delete(s.TaskFile);
            Assert.Equal("Error! The JALNOLIO-LCM service is not installed as a scheduled task.", StartService(id));
            s.SetTask("Ready");
            // An id with no device row fails even though the task is Ready.
            Assert.Equal("Error starting service for this device.", StartService(999999));
            // None of the refused starts above left a marker file behind.
            Assert.False(File.Exists(s.Marker));
        }
    }
}
