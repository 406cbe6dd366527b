/*
 * Tests the EMC endpoint. It takes a task request with a type, a TaskID, optional credentials and
 * a device list, and answers in plain text, or in JSON for Status. Req, Auth and Devs build the
 * requests as anonymous objects. Each task keeps its own TaskID.db in the data folder, read
 * directly with Server.Rows, and a started task shows through the marker file that Server manages.
 * The constructor puts an empty Std.mlc in place so the default command file exists.
 */
using System.Net;
using Xunit;

namespace JALNOLIO_LCM_Web.Tests
{
    /// <summary>The EMC API: task databases, SELDARIO.ini credentials, device rows, task start, logging.</summary>
    [Collection("server")]
    public class EmcTests
    {
        readonly Server s;
        public EmcTests(Server server)
        {
            s = server;
            // Without Std.mlc the default command file would be refused with "Error. CommandFile
            // does not exist."
            File.WriteAllText(Path.Combine(s.Data, "LCMCommands", "Std.mlc"), "");
        }

        /// <summary>
        /// One task per request; auth and devices left null are sent as JSON null.
        /// </summary>
        static object Req(string type, string id, string cmd = "Std", object auth = null, object devices = null) =>
            new { Task = new[] { new { TaskType = type, TaskID = id, CommandFile = cmd } }, Authentication = auth, Devices = devices };

        /// <summary>
        /// Only the MFP password varies, so a test can change exactly one stored password.
        /// </summary>
        static object[] Auth(string mfpPass) => new[] { new { UserAuthUsername = "ru", UserAuthPass = mfpPass, SystemManagerID = "sm", SystemManagerPass = "sp", PasswordAuthPass = "lp", DomainAuthDomainame = "dom", DomainAuthUser = "du", DomainAuthPass = "dp" } };

        /// <summary>
        /// Devs("p1") gives HostName "h-p1", CommonName "p1" and SerialNumber "Sp1".
        /// </summary>
        static object[] Devs(params string[] names) => names.Select(n => new { HostName = "h-" + n, CommonName = n, SerialNumber = "S" + n }).ToArray();

        string Db(string id) => Path.Combine(s.Data, id + ".db");

        List<Dictionary<string, object>> Rows(string id) => Server.Rows(Db(id), "select * from LCMDevices order by CommonName");

        /// <summary>Sends a task request that must start the task, then waits until the short task has ended.</summary>
        void Started(object request)
        {
            // SetTask deletes the marker, so a marker afterwards proves this request started the
            // task; waiting for "ready" keeps the next request from finding the task still
            // running.
            s.SetTask("Ready");
            Assert.Equal("OK. Task started.", s.Emc(request).Text);
            Server.WaitFor(() => File.Exists(s.Marker) && s.GetState() == "ready");
        }

        [Fact]
        public void Normal_CopiesTemplate_WritesCredentials_SyncsRows_StartsTask()
        {
            string seldario = Path.Combine(s.Data, "SELDARIO.ini");
            Started(Req("Normal", "N1", auth: Auth("rp"), devices: Devs("p1", "p2")));
            // A Normal task points the service's DatabaseName setting at the task's own database.
            Assert.Equal("N1.db", Server.Ini(Path.Combine(s.Data, "JALNOLIO_LCM_Service.ini"), "Settings", "DatabaseName"));
            Assert.Equal(new[] { "p1", "p2" }, Rows("N1").Select(r => r["CommonName"]));
            Assert.Equal("Std", Rows("N1")[0]["CommandFile"]);
            // The task database is a copy, so the template stays empty.
            Assert.Empty(Server.Rows(Path.Combine(s.Data, "JALNOLIO_LCM_Empty.db"), "select * from LCMDevices"));
            foreach (var (key, plain) in new[] { ("MfpRuiUser", "ru"), ("Username", "sm"), ("LMDomain", "dom"), ("LMUser", "du") })
                Assert.Equal(plain, Server.Ini(seldario, "Credentials", key));
            // Plain values are written as given; password keys hold upper-case hex of at least 24
            // characters.
            foreach (var (key, plain) in new[] { ("MfpRuiPass", "rp"), ("Password", "sp"), ("LBPRuiPass", "lp"), ("LMPass", "dp") })
                Assert.Matches("^[0-9A-F]{24,}$", Server.Ini(seldario, "Credentials", key));

            // Same passwords: nothing is rewritten (EncryptS would give new text); rows deleted, updated, inserted.
            string before = seldario + ".before";
            // The copy is compared after each later request.
            File.Copy(seldario, before);
            // p2 comes with a new host and serial and p3 is new, so p1 must be deleted, p2 updated
            // and p3 inserted.
            Started(Req("Normal", "N1", auth: Auth("rp"), devices: new object[] { new { HostName = "new-host", CommonName = "p2", SerialNumber = "S2b" }, Devs("p3")[0] }));
            Assert.Equal(File.ReadAllText(before), File.ReadAllText(seldario));
            var rows = Rows("N1");
            Assert.Equal(new[] { "p2", "p3" }, rows.Select(r => r["CommonName"]));
            Assert.Equal(("new-host", "S2b"), ((string)rows[0]["HostName"], (string)rows[0]["SerialNumber"]));

            // One changed password: only that value is written again.
            Started(Req("Normal", "N1", auth: Auth("rp2"), devices: Devs("p2", "p3")));
            // The changed MFP password gets new text, while the unchanged Password keeps its old
            // value.
            Assert.NotEqual(Server.Ini(before, "Credentials", "MfpRuiPass"), Server.Ini(seldario, "Credentials", "MfpRuiPass"));
            Assert.Equal(Server.Ini(before, "Credentials", "Password"), Server.Ini(seldario, "Credentials", "Password"));

            // A long password (encrypted past 254 characters) reads back whole: sent again, nothing is rewritten.
            var longPassword = Req("Normal", "N1", auth: Auth(new string('p', 64)), devices: Devs("p2", "p3"));
            // The first send changes the stored value, so the copy is taken after it; an unchanged
            // file after the second send shows the long value was read back whole for the
            // comparison.
            Started(longPassword);
            File.Copy(seldario, before, true);
            Started(longPassword);
            Assert.Equal(File.ReadAllText(before), File.ReadAllText(seldario));

            // "p 3" cleans to the stored "p3", whose row and status stay; no host name or serial number is stored empty.
            Server.Exec(Db("N1"), "update LCMDevices set Status=3");
            Started(Req("Normal", "N1", devices: new object[] { Devs("p2")[0], new { HostName = (string)null, CommonName = "p 3", SerialNumber = (string)null } }));
            rows = Rows("N1");
            // Both rows keep Status 3, and the null HostName sent for p3 reads back as an empty
            // string.
            Assert.Equal((3L, 3L, ""), ((long)rows[0]["Status"], (long)rows[1]["Status"], (string)rows[1]["HostName"]));

            // A failing insert rolls back the delete made before it in the same transaction.
            s.SetTask("Ready");
            // The trigger aborts every insert; the request deletes p3 and then fails inserting p4.
            Server.Exec(Db("N1"), "create trigger refuse before insert on LCMDevices begin select raise(abort, 'refused'); end");
            // SetTask above removed the marker, so its absence below shows the failed request did
            // not start the task.
            Assert.StartsWith("Error. Message:", s.Emc(Req("Normal", "N1", devices: new object[] { Devs("p2")[0], Devs("p4")[0] })).Text);
            Assert.Equal(new[] { "p2", "p3" }, Rows("N1").Select(r => r["CommonName"]));
            Assert.False(File.Exists(s.Marker));
        }

        [Fact]
        public void ForceCheck_ResetErrors_ResetProcesses_UpdateTheWholeTable()
        {
            // Expected LastContact is yesterday's date alone, with no time.
            string yesterday = DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd");
            foreach (string type in new[] { "Force Check", "Reset Errors", "Reset Processes" })
            {
                // "Force Check" becomes the TaskID "TForceCheck".
                string id = "T" + type.Replace(" ", "");
                // Each type gets a fresh template copy holding four rows in different states, so
                // one type's changes cannot affect the next.
                File.Copy(Path.Combine(s.Data, "JALNOLIO_LCM_Empty.db"), Db(id));
                Server.Exec(Db(id), @"insert into LCMDevices (CommonName, Status, ActualCommandNo, ErrorCounter, LMErrorCounter, CommandStatus, ActualCommand) values
                    ('d1', 2, 1, 1, 1, 'busy', 'cmd'), ('d2', 6, 1, 3, 2, 'Error.', 'cmd'), ('d3', 8, 0, 3, 0, 'Error.', 'cmd'), ('d4', 0, 0, 0, 0, '', '')");
                Started(Req(type, id, devices: Devs("d1", "d2", "d3", "d4")));
                var r = Rows(id).ToDictionary(x => (string)x["CommonName"]);
                string Contact(string d) => r[d]["LastContact"] as string;
                long Status(string d) => (long)r[d]["Status"];
                switch (type)
                {
                    case "Force Check":
                        // Force Check sets d1 (Status 2) to yesterday and leaves d2 (Status 6) and
                        // d4 (Status 0) without a contact.
                        Assert.Equal((yesterday, (string)null, (string)null), (Contact("d1"), Contact("d2"), Contact("d4")));
                        break;
                    case "Reset Errors":
                        // Reset Errors turns d2 from Status 6 to 5, zeroes its counters and
                        // appends " Reset."; d1 and d3 keep Status 2 and 8.
                        Assert.Equal((5L, 0L, 0L, "Error. Reset."), (Status("d2"), (long)r["d2"]["ErrorCounter"], (long)r["d2"]["LMErrorCounter"], (string)r["d2"]["CommandStatus"]));
                        Assert.Equal((2L, 8L), (Status("d1"), Status("d3")));
                        break;
                    default:
                        // Reset Processes sets d1 to d3 to Status 0, clears their command and
                        // dates them yesterday; d4, already at 0 with no command, keeps a null
                        // contact.
                        Assert.All(new[] { "d1", "d2", "d3" }, d => Assert.Equal((0L, 0L, "", yesterday), (Status(d), (long)r[d]["ActualCommandNo"], (string)r[d]["ActualCommand"], Contact(d))));
                        Assert.Null(Contact("d4"));
                        break;
                }
            }
        }

        [Fact]
        public void Status_GivesTaskStateAndRows_MissingDbIsNotFound()
        {
            Assert.Equal("Error. Task ID not found.", s.Emc(Req("Status", "S-none")).Text);
            File.Copy(Path.Combine(s.Data, "JALNOLIO_LCM_Empty.db"), Db("S1"));
            Server.Exec(Db("S1"), "insert into LCMDevices (CommonName, HostName, Status) values ('s1', '127.0.0.1', 3)");
            // The task file state "Disabled" is reported in lower case.
            s.SetTask("Disabled");
            var body = s.Emc(Req("Status", "S1")).Body;
            Assert.Equal("S1", body.GetProperty("Task").GetProperty("TaskID").GetString());
            Assert.Equal("disabled", body.GetProperty("Task").GetProperty("Status").GetString());
            var dev = body.GetProperty("Devices").EnumerateArray().Single();
            Assert.Equal(("s1", 3), (dev.GetProperty("CommonName").GetString(), dev.GetProperty("Status").GetInt32()));
        }

        [Fact]
        public void Delete_RemovesTheTaskDb()
        {
            File.Copy(Path.Combine(s.Data, "JALNOLIO_LCM_Empty.db"), Db("D1"));
            Assert.Equal("OK. Task DB deleted.", s.Emc(Req("Delete", "D1")).Text);
            Assert.False(File.Exists(Db("D1")));
        }

        [Fact]
        public void ErrorAnswers_UnknownCommand_InvalidCall_MissingCommandFile()
        {
            Assert.Equal("Error. Unknown Command.", s.Emc(Req("Reboot", "E1")).Text);
            Assert.Equal("Error. Invalid call.", s.Emc(new { Devices = Devs("x") }).Text);
            // A TaskID that leaves the data folder is refused, and the main database it names
            // stays.
            Assert.Equal("Error. Invalid call.", s.Emc(Req("Delete", "../JALNOLIO_LCM")).Text);
            Assert.True(File.Exists(Path.Combine(s.Data, "JALNOLIO_LCM.db")));
            Assert.Equal("Error. CommandFile does not exist.", s.Emc(Req("Normal", "E1", cmd: "Nope")).Text);
            // The missing command file is refused before any task database is created.
            Assert.False(File.Exists(Db("E1")));
        }

        [Fact]
        public void Disabled_Api_Gets401_Get_ListsCommandFiles()
        {
            // GET returns the command file names separated by commas.
            Assert.Contains("Std", s.Call(HttpMethod.Get, "api/EMC").Text.Split(','));
            // The service reads its ini per request, so the change works at once; finally restores
            // it for the other tests on the shared server.
            s.SetSetting("EnableEMCAPI", "0");
            try
            {
                Assert.Equal(HttpStatusCode.Unauthorized, s.Emc(Req("Status", "S1")).Status);
                Assert.Equal(HttpStatusCode.Unauthorized, s.Call(HttpMethod.Get, "api/EMC").Status);
            }
            finally { s.SetSetting("EnableEMCAPI", "1"); }
        }

        [Fact]
        public void Logging_WritesInAndOut_WithPasswordsMasked_OnlyWhenEnabled()
        {
            // One EMC log per day in the Logs folder under the data folder.
            string log = Path.Combine(s.Data, "Logs", $"EMC_{DateTime.Now:yyyy-MM-dd}.log");
            s.Emc(Req("Reboot", "L1", auth: Auth("very-secret")));
            string text = File.ReadAllText(log);
            Assert.Contains("[IN]", text);
            Assert.Contains("[OUT]", text);
            // The logged request is indented JSON with each password value replaced by "***".
            Assert.Contains("\"UserAuthPass\": \"***\"", text);
            Assert.Contains("Error. Unknown Command.", text);
            Assert.DoesNotContain("very-secret", text);
            s.SetSetting("EMCApiLogging", "0");
            try
            {
                // With logging off, a request carrying a unique TaskID must not reach the log.
                s.Emc(Req("Reboot", "L2-unlogged"));
                Assert.DoesNotContain("L2-unlogged", File.ReadAllText(log));
            }
            finally { s.SetSetting("EMCApiLogging", "1"); }
        }
    }
}
