/*
 * Tests the device endpoints of the web service through the shared Server fixture: login, listing,
 * insert, three kinds of update, delete and the command file list. Requests go over HTTP with the
 * admin or user token, and the result is checked by reading JALNOLIO_LCM.db directly with
 * Server.Rows. All classes in the "server" collection share one service and one database, so rows
 * from other tests remain, and each test finds its own row by a unique CommonName or by its
 * DeviceID.
 */
using System.Globalization;
using System.Net;
using Xunit;

namespace JALNOLIO_LCM_Web.Tests
{
    /// <summary>Login, the device list and the command files, against the running service.</summary>
    [Collection("server")]
    public class DevicesTests
    {
        readonly Server s;
        readonly string db;
        /// <summary>
        /// The service's main device database inside the fixture's data folder.
        /// </summary>
        public DevicesTests(Server server) { s = server; db = Path.Combine(s.Data, "JALNOLIO_LCM.db"); }

        /// <summary>
        /// Inserts as admin and looks the new DeviceID up by CommonName; Single fails if the name
        /// was used before, so each test passes its own name.
        /// </summary>
        int Insert(string commonName)
        {
            var r = s.Call(HttpMethod.Post, "api/Devices", new { HostName = "127.0.0.1", CommonName = commonName, SerialNumber = "SN " + commonName, CommandFile = "Std", Auto = true }, s.Admin);
            Assert.Equal("Device inserted successfully", r.Text);
            return Convert.ToInt32(Server.Rows(db, "select DeviceID from LCMDevices where CommonName=?", commonName).Single()["DeviceID"]);
        }

        Dictionary<string, object> Row(int id) => Server.Rows(db, "select * from LCMDevices where DeviceID=?", id).Single();

        [Fact]
        public void Login_GivesAdminAndUserTokens_WrongPasswordOrNoTokenGets401()
        {
            Assert.Equal(HttpStatusCode.OK, s.Login("admin", "JalnolioAdmin1").Status);
            Assert.Equal(HttpStatusCode.OK, s.Login("user", "JalnolioUser1").Status);
            Assert.Equal(HttpStatusCode.Unauthorized, s.Login("admin", "JalnolioUser1").Status);
            Assert.Equal(HttpStatusCode.Unauthorized, s.Call(HttpMethod.Get, "api/Devices").Status);
            // A token changed by one appended character must be refused like a missing one.
            Assert.Equal(HttpStatusCode.Unauthorized, s.Call(HttpMethod.Get, "api/Devices", token: s.Admin + "x").Status);
        }

        [Fact]
        public void Get_ListsDevices_ForAdminAndUser()
        {
            int id = Insert("list-me");
            foreach (string token in new[] { s.Admin, s.User })
            {
                var r = s.Call(HttpMethod.Get, "api/Devices", token: token);
                Assert.Equal(HttpStatusCode.OK, r.Status);
                var dev = r.Body.EnumerateArray().Single(d => d.GetProperty("DeviceID").GetInt32() == id);
                Assert.Equal("list-me", dev.GetProperty("CommonName").GetString());
                // The serial number was sent as "SN list-me" and comes back as "SNlist-me", so the
                // service removes the space.
                Assert.Equal("SNlist-me", dev.GetProperty("SerialNumber").GetString());
            }
        }

        [Fact]
        public void Post_InsertsAsAdmin_UserGets403()
        {
            int id = Insert("new-one");
            Assert.Equal("127.0.0.1", Row(id)["HostName"]);
            // A device without HostName and SerialNumber is still accepted.
            Assert.Equal("Device inserted successfully", s.Call(HttpMethod.Post, "api/Devices", new { CommonName = "no-serial", CommandFile = "c", Auto = true }, s.Admin).Text);
            var r = s.Call(HttpMethod.Post, "api/Devices", new { HostName = "h", CommonName = "by-user", SerialNumber = "s", CommandFile = "c", Auto = true }, s.User);
            Assert.Equal(HttpStatusCode.Forbidden, r.Status);
            // The refused user request must not leave a row behind.
            Assert.Empty(Server.Rows(db, "select * from LCMDevices where CommonName='by-user'"));
        }

        [Fact]
        public void Put_PlainEdit_OverwritesNamesAndAuto()
        {
            int id = Insert("edit-me");
            var r = s.Call(HttpMethod.Put, "api/Devices", new { DeviceID = id, HostName = "10.1.2.3", CommonName = "edited!", SerialNumber = "X9", CommandFile = "Other", Auto = false }, s.Admin);
            Assert.Equal("Device updated successfully", r.Text);
            var row = Row(id);
            // "edited!" is stored as "edited", so the service strips the exclamation mark from the
            // common name; Auto reads back as a bool.
            Assert.Equal(("10.1.2.3", "edited", "X9", "Other", false), ((string)row["HostName"], (string)row["CommonName"], (string)row["SerialNumber"], (string)row["CommandFile"], (bool)row["Auto"]));
        }

        [Fact]
        public void Put_SetYesterday_MovesLastContactBackADay()
        {
            int id = Insert("lease");
            // With SetYesterday the other fields are ignored: CommonName keeps "lease" and only
            // LastContact moves.
            s.Call(HttpMethod.Put, "api/Devices", new { DeviceID = id, SetYesterday = true, HostName = "ignored", CommonName = "ignored", SerialNumber = "", CommandFile = "", Auto = false }, s.Admin);
            var row = Row(id);
            var last = DateTime.ParseExact((string)row["LastContact"], "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            // LastContact is stored as text in that format; the gap to now minus one day must be
            // between -1 and 60 seconds.
            Assert.InRange((DateTime.Now.AddDays(-1) - last).TotalSeconds, -1, 60);
            Assert.Equal("lease", row["CommonName"]);
        }

        [Fact]
        public void Put_ResetCommand_ZeroesCountersAndSetsStatus5()
        {
            int id = Insert("errored");
            // The error state is set directly in the database, since the reset must clear values
            // the API did not set.
            Server.Exec(db, "update LCMDevices set ErrorCounter=3, LMErrorCounter=2, FinalErrorCounter=1, Status=6, CommandStatus='Error.' where DeviceID=?", id);
            var r = s.Call(HttpMethod.Put, "api/Devices", new { DeviceID = id, ResetCommand = true }, s.Admin);
            Assert.Equal("Device updated successfully", r.Text);
            var row = Row(id);
            // SQLite integers read back as long; the reset zeroes all three counters, sets Status
            // 5 and appends " Reset." to the old CommandStatus.
            Assert.Equal((0L, 0L, 0L, 5L, "Error. Reset."), ((long)row["ErrorCounter"], (long)row["LMErrorCounter"], (long)row["FinalErrorCounter"], (long)row["Status"], (string)row["CommandStatus"]));
        }

        [Fact]
        public void Delete_RemovesTheRow_UserGets403()
        {
            int id = Insert("delete-me");
            // The user's 403 comes first, so the admin delete below proves the row was still
            // there.
            Assert.Equal(HttpStatusCode.Forbidden, s.Call(HttpMethod.Delete, "api/Devices/" + id, token: s.User).Status);
            Assert.Equal("Device deleted successfully", s.Call(HttpMethod.Delete, "api/Devices/" + id, token: s.Admin).Text);
            Assert.Empty(Server.Rows(db, "select * from LCMDevices where DeviceID=?", id));
        }

        [Fact]
        public void CommandFiles_JoinsTheMlcNames()
        {
            // Server creates the LCMCommands folder; only .mlc files are listed, without their
            // extension.
            string dir = Path.Combine(s.Data, "LCMCommands");
            File.WriteAllText(Path.Combine(dir, "Renew.mlc"), "");
            File.WriteAllText(Path.Combine(dir, "notes.txt"), "");
            var names = s.Call(HttpMethod.Get, "api/CommandFiles", token: s.User).Text.Split(',');
            Assert.Contains("Renew", names);
            Assert.DoesNotContain("notes", names);
        }
    }
}
