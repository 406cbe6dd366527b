/*
 * Runs the built web service as a child dotnet process for the "server" test collection and gives
 * tests helpers to reach it. The constructor copies the build output and builds a temporary data
 * folder with two databases from LCMDevices.sql. It then writes appsettings.json with free
 * loopback ports and starts the process with TASKSCHEDULER_FOLDER set, polls until it answers and
 * logs in twice to keep an admin and a user token. Call wraps each request in a Reply; SetTask and
 * StopTask control the scheduled task through its file, and Rows, Exec, Ini and SetSetting work on
 * files directly.
 */
using System.Data.SQLite;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Text.Json;
using Xunit;

namespace JALNOLIO_LCM_Web.Tests
{
    /// <summary>
    /// Starts the built service as its own process: a copy of the build output with its shipped
    /// JALNOLIO_LCM_Web.ini and an appsettings.json on free ports, a temporary JALNOLIO folder made
    /// as the README's step makes it, and a task folder for the Task Scheduler stand-in.
    /// </summary>
    public sealed class Server : IDisposable
    {
        public const string TaskName = "JALNOLIO-LCM-Service";
        /// <summary>
        /// Root holds app (the copied build), JALNOLIO (the data folder), tasks (the task file),
        /// and the marker and pid files.
        /// </summary>
        public readonly string Root, AppDir, Data, Tasks;
        public readonly HttpClient Http;
        /// <summary>
        /// Fetched once; appsettings sets TokenExpiration to 60.
        /// </summary>
        public string Admin, User;
        readonly Process proc;
        /// <summary>
        /// Collects the child's stdout and stderr for the start failure message; the handlers run
        /// on other threads, hence the lock.
        /// </summary>
        readonly StringBuilder output = new StringBuilder();

        public Server()
        {
            Root = Directory.CreateTempSubdirectory("lcmweb-").FullName;
            AppDir = Path.Combine(Root, "app");
            Data = Path.Combine(Root, "JALNOLIO");
            Tasks = Path.Combine(Root, "tasks");
            // The tests change files in the copy, such as the ini and appsettings.json, never in
            // the build output.
            CopyDir(Meta("AppDir"), AppDir);
            Directory.CreateDirectory(Path.Combine(Data, "LCMCommands"));
            Directory.CreateDirectory(Tasks);
            string schema = File.ReadAllText(Path.Combine(Meta("SrcDir"), "LCMDevices.sql"));
            // Opening the connection creates the database file, and the schema script fills it.
            Exec(Path.Combine(Data, "JALNOLIO_LCM.db"), schema);
            Exec(Path.Combine(Data, "JALNOLIO_LCM_Empty.db"), schema);

            // Port 0 lets the system pick; both listeners are open at the same time, so the two
            // ports differ, and both are freed for the service.
            var l1 = new TcpListener(IPAddress.Loopback, 0); l1.Start();
            var l2 = new TcpListener(IPAddress.Loopback, 0); l2.Start();
            int port = ((IPEndPoint)l1.LocalEndpoint).Port, port2 = ((IPEndPoint)l2.LocalEndpoint).Port;
            l1.Stop(); l2.Stop();
            File.WriteAllText(Path.Combine(AppDir, "appsettings.json"), JsonSerializer.Serialize(new
            {
                Ports = new { HTTPPort = port, HTTPSPort = port2 },
                Security = new { CertificateName = "", ForceHTTPS = 0, TokenExpiration = 60 },
                Paths = new { JALNOLIOFolder = Data }
            }));

            var psi = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = Root };
            psi.ArgumentList.Add(Path.Combine(AppDir, "JALNOLIO_LCM_Web.dll"));
            psi.Environment["TASKSCHEDULER_FOLDER"] = Tasks;
            proc = Process.Start(psi);
            // The handlers are attached before BeginOutputReadLine, so no line is missed.
            proc.OutputDataReceived += (_, e) => { lock (output) output.AppendLine(e.Data); };
            proc.ErrorDataReceived += (_, e) => { lock (output) output.AppendLine(e.Data); };
            proc.BeginOutputReadLine();
            proc.BeginErrorReadLine();

            Http = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{port}/"), Timeout = TimeSpan.FromSeconds(20) };
            // Polls every 100 ms; refused connections surface as AggregateException from Result,
            // and the loop fails after 30 seconds or as soon as the process has exited.
            for (var sw = Stopwatch.StartNew(); ; Thread.Sleep(100))
            {
                try { if (Http.GetAsync("").Result.IsSuccessStatusCode) break; }
                catch (AggregateException) { }
                if (proc.HasExited || sw.Elapsed > TimeSpan.FromSeconds(30))
                    throw new Exception("Service did not start:\n" + output);
            }
            Admin = Login("admin", "JalnolioAdmin1").Body.GetProperty("token").GetString();
            User = Login("user", "JalnolioUser1").Body.GetProperty("token").GetString();
        }

        /// <summary>
        /// Assembly metadata supplies AppDir and SrcDir; First throws if a key is absent.
        /// </summary>
        static string Meta(string key) =>
            typeof(Server).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == key).Value;

        static void CopyDir(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string f in Directory.GetFiles(from))
                File.Copy(f, Path.Combine(to, Path.GetFileName(f)));
            // A subfolder named JALNOLIO in the build output is not copied.
            foreach (string d in Directory.GetDirectories(from))
                if (Path.GetFileName(d) != "JALNOLIO")
                    CopyDir(d, Path.Combine(to, Path.GetFileName(d)));
        }

        public void Dispose()
        {
            // Kill(true) also ends child processes such as a running task;
            // InvalidOperationException means the process had already exited.
            try { proc.Kill(true); proc.WaitForExit(5000); } catch (InvalidOperationException) { }
            Http.Dispose();
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }

        // ---- HTTP ----
        public record Reply(HttpStatusCode Status, JsonElement Body)
        {
            /// <summary>
            /// A JSON string body comes back unquoted, so "OK. Task started." compares directly;
            /// any other body gives its raw JSON text.
            /// </summary>
            public string Text => Body.ValueKind == JsonValueKind.String ? Body.GetString() : Body.ToString();
        }

        public Reply Call(HttpMethod method, string path, object body = null, string token = null)
        {
            var req = new HttpRequestMessage(method, path);
            if (body != null)
                req.Content = new StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json");
            if (token != null)
                req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token);
            var res = Http.Send(req);
            string text = res.Content.ReadAsStringAsync().Result;
            JsonElement json = default;
            // A body that is not JSON, empty included, is wrapped as a JSON string: an empty body
            // gives Text "".
            try { json = JsonDocument.Parse(text).RootElement; }
            catch (JsonException) { json = JsonDocument.Parse(JsonSerializer.Serialize(text)).RootElement; }
            return new Reply(res.StatusCode, json);
        }

        public Reply Login(string user, string pass) =>
            Call(HttpMethod.Post, "api/auth/login", new { Username = user, Password = pass });

        public Reply Emc(object request) => Call(HttpMethod.Post, "api/EMC", request);

        /// <summary>
        /// The getstate command, sent with the user token, returns the state as text, for example
        /// "ready".
        /// </summary>
        public string GetState() =>
            Call(HttpMethod.Put, "api/Service", new { Command = "getstate" }, User).Text;

        // ---- Task Scheduler stand-in: the task file ----
        public string TaskFile => Path.Combine(Tasks, TaskName);
        public string Marker => Path.Combine(Root, "task-ran.txt");
        public string PidFile => Path.Combine(Root, "task.pid");

        /// <summary>Registers the task; a long one writes its pid and sleeps until StopTask.</summary>
        public void SetTask(string state, bool longRunning = false)
        {
            // The shell command appends a line to the marker; a long task writes its own pid with
            // $$ and exec makes sleep keep that pid.
            string cmd = $"echo ran >> '{Marker}'" + (longRunning ? $"; echo $$ > '{PidFile}'; exec sleep 60" : "");
            // The task file holds one State line and one Command line.
            File.WriteAllText(TaskFile, $"State={state}\nCommand={cmd}\n");
            // Deleting the old marker and pid means any that appear later come from this task.
            File.Delete(Marker);
            File.Delete(PidFile);
        }

        public void StopTask()
        {
            // Waits until the pid is written; ArgumentException means the process is already gone,
            // and the final wait lasts until the service no longer reports running.
            WaitFor(() => File.Exists(PidFile) && File.ReadAllText(PidFile).Trim() != "");
            try { Process.GetProcessById(int.Parse(File.ReadAllText(PidFile).Trim())).Kill(); } catch (ArgumentException) { }
            WaitFor(() => GetState() != "running");
        }

        public static void WaitFor(Func<bool> cond)
        {
            // Polls every 50 ms and fails the test after 15 seconds.
            for (var sw = Stopwatch.StartNew(); !cond(); Thread.Sleep(50))
                Assert.True(sw.Elapsed < TimeSpan.FromSeconds(15), "timed out waiting");
        }

        // ---- Files ----
        /// <summary>Runs sql with its ? placeholders bound to values, in order.</summary>
        public static List<Dictionary<string, object>> Rows(string db, string sql, params object[] values)
        {
            var rows = new List<Dictionary<string, object>>();
            using var con = new SQLiteConnection("Data Source=" + db);
            con.Open();
            using var cmd = new SQLiteCommand(sql, con);
            // Parameters have no names, so each ? binds to the next value in order.
            foreach (var v in values) cmd.Parameters.Add(new SQLiteParameter { Value = v });
            using var r = cmd.ExecuteReader();
            while (r.Read())
            {
                var row = new Dictionary<string, object>();
                // Columns are keyed by name and database NULL becomes null; SQLite integers come
                // back as long.
                for (int i = 0; i < r.FieldCount; i++) row[r.GetName(i)] = r.IsDBNull(i) ? null : r.GetValue(i);
                rows.Add(row);
            }
            return rows;
        }

        public static void Exec(string db, string sql, params object[] values)
        {
            using var con = new SQLiteConnection("Data Source=" + db);
            con.Open();
            using var cmd = new SQLiteCommand(sql, con);
            foreach (var v in values) cmd.Parameters.Add(new SQLiteParameter { Value = v });
            cmd.ExecuteNonQuery();
        }

        /// <summary>Reads one value of a plain INI file (no Windows API needed for the check).</summary>
        public static string Ini(string file, string section, string key)
        {
            string current = null;
            // A missing file gives null.
            foreach (string raw in File.Exists(file) ? File.ReadAllLines(file) : Array.Empty<string>())
            {
                string line = raw.Trim();
                // A line starting with "[" opens a section; the first key= line inside the wanted
                // section wins.
                if (line.StartsWith("[")) current = line.Trim('[', ']');
                else if (current == section && line.StartsWith(key + "=")) return line.Substring(key.Length + 1);
            }
            return null;
        }

        /// <summary>Sets a [Settings] value in the service's own JALNOLIO_LCM_Web.ini (read per request).</summary>
        public void SetSetting(string key, string value)
        {
            string file = Path.Combine(AppDir, "JALNOLIO_LCM_Web.ini");
            // Every line starting with key= is replaced whatever its section; an absent key is not
            // added.
            var lines = File.ReadAllLines(file).Select(l => l.StartsWith(key + "=") ? key + "=" + value : l);
            File.WriteAllLines(file, lines);
        }
    }

    /// <summary>
    /// xUnit builds one Server for all classes in the "server" collection and disposes it after the
    /// last one.
    /// </summary>
    [CollectionDefinition("server")]
    public class ServerCollection : ICollectionFixture<Server> { }
}
