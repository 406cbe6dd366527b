/*
 * Serves a JSON API that answers only loopback callers, and only while Globals.EMCAPIEnabled() was
 * true when the controller was built. POST reads the first task of the request. The types Normal,
 * Force Check, Reset Errors and Reset Processes make sure a per-task SQLite database exists and
 * point the service INI at it. When the scheduled task JALNOLIO-LCM-Service is Ready, they also
 * store the sent credentials, sync the LCMDevices table in one transaction and start that task.
 * Status returns the task state and every device row, Delete removes the task database, and GET
 * lists the command files. Past the access check, POST passes the incoming request (through
 * MaskSecrets) and every reply to LogJson, and GET logs its reply.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using JALNOLIO_LCM_Web;
using JALNOLIO_LCM_Web.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Microsoft.Win32.TaskScheduler;
using System.IO;
using System.Security.Cryptography;
using System.Text;


namespace JALNOLIO_LCM_Web.Controllers
{
    [Route("api/[controller]")]
    [ApiController]
    public class EMCController : ControllerBase
    {
        /// <summary>
        /// Field initializers run whenever the controller is constructed, so these three settings
        /// are read from Globals again for each new instance rather than once per process.
        /// </summary>
        public string MOSCALCMFolder = Globals.JALNOLIOPath();
        /// <summary>
        /// PL is passed as the second argument to Globals.DecryptS and Globals.EncryptS when Post
        /// compares and stores the passwords in SELDARIO.ini.
        /// </summary>
        public string PL = Globals.PL();
        /// <summary>
        /// Checked together with the caller's address in Post and Get; when false, both return 401
        /// before anything is logged.
        /// </summary>
        public bool APIEnabled = Globals.EMCAPIEnabled();

        /// <summary>
        /// Writes a log entry to the EMC log file if logging is enabled.
        /// </summary>
        private void LogJson(string direction, string content)
        {
            // Any failure, from reading the INI to writing the file, is swallowed by the empty
            // catch, so logging never changes a request's result.
            try
            {
                IniFile ini;
                // The INI beside the application binary is read again on each call, so switching
                // EMCApiLogging takes effect without a restart.
                string exe = AppContext.BaseDirectory;
                ini = new IniFile(System.IO.Path.Combine(exe, "JALNOLIO_LCM_Web.ini"));


                string logging = ini.IniReadValue("Settings", "EMCApiLogging");
                // Only the value "1" turns logging on; any other value, including an empty one,
                // returns here without touching the log folder.
                if (!string.Equals(logging, "1", StringComparison.OrdinalIgnoreCase))
                {
                    return;
                }


                // In MOSCALCMFolder/Logs loggen
                string logFolder = Path.Combine(MOSCALCMFolder, "Logs");
                // CreateDirectory is a no-op when the folder already exists, so it can run before
                // each entry.
                Directory.CreateDirectory(logFolder);

                // The file is named EMC_yyyy-MM-dd.log after the local date, so entries roll into
                // a new file each day.
                string filename = Path.Combine(logFolder, $"EMC_{DateTime.Now:yyyy-MM-dd}.log");

                string timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                // Without a known remote address the entry shows IP:unknown.
                string ip = HttpContext.Connection.RemoteIpAddress?.ToString() ?? "unknown";
                // Each entry is a header line "[timestamp] [direction] [IP:address]", then the
                // content on the following lines, then a blank line separating it from the next
                // entry.
                string logLine = $"[{timestamp}] [{direction}] [IP:{ip}]{Environment.NewLine}{content}{Environment.NewLine}{Environment.NewLine}";

                // File.AppendAllText ist OK bei Low Volume. Bei High Volume besser File.AppendAllTextAsync.
                System.IO.File.AppendAllText(filename, logLine, System.Text.Encoding.UTF8);
            }
            catch
            {
                // niemals API/Controller deswegen crashen lassen
            }
        }

        // Passwörter vor dem Loggen maskieren
        private static string MaskSecrets(object request)
        {
            // A null request is logged as the text "null" instead of reaching FromObject.
            if (request == null)
            {
                return "null";
            }

            // The request is turned into a JSON tree so that properties at any depth, including
            // those inside the Task, Authentication and Devices lists, can be found by name.
            JToken token = JToken.FromObject(request);
            // ToList takes a snapshot of the properties first, because assigning property.Value
            // while enumerating Descendants directly would change the tree being enumerated; the
            // cast assumes the request serializes to an object or array.
            foreach (JProperty property in ((JContainer)token).Descendants().OfType<JProperty>().ToList())
            {
                // The match is a case-insensitive substring test, so UserAuthPass,
                // SystemManagerPass, PasswordAuthPass and DomainAuthPass are all masked; a
                // property whose value is null or not a string keeps its value.
                if (property.Name.IndexOf("Pass", StringComparison.OrdinalIgnoreCase) >= 0 && property.Value.Type == JTokenType.String)
                {
                    property.Value = "***";
                }
            }

            // Indented output spreads the masked request over several lines of the log entry.
            return token.ToString(Newtonsoft.Json.Formatting.Indented);
        }

        [HttpPost]
        public IActionResult Post([FromBody] IncomingRequest request)
        {
            // This default is replaced below by the per-task path built from the task ID.
            string MOSCALCMDB = Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM.db");

            var ipString = HttpContext.Connection.RemoteIpAddress?.ToString();
            string commandfile = "";

            // && binds tighter than ||, so the call is refused when the remote address is neither
            // the IPv4 nor the IPv6 loopback, or when the API is disabled; a null address also
            // fails the test.
            if (ipString != "127.0.0.1" && ipString != "::1" || APIEnabled == false)
            {
                return Unauthorized("Access denied!");
            }

            // The request is logged before any validation, so even malformed calls leave an IN
            // entry.
            LogJson("IN", MaskSecrets(request));

            // check for invalid requests
            if (request.Task == null || request.Task.Count == 0)
            {
                // An empty or missing Task list gets the same error text as a task ID that fails
                // the folder check; the reply is a JSON string, not an error status code.
                string erroMessage = "Error. Invalid call.";
                LogJson("OUT", erroMessage);
                return new JsonResult(erroMessage);
            }

            // Only the first task is read; further entries in the list are ignored.
            string tasktype = request.Task[0].TaskType;
            string taskid = request.Task[0].TaskID;
            commandfile = request.Task[0].CommandFile;

            Console.WriteLine($"TaskType: {tasktype}, TaskID: {taskid}, CommandFile: {commandfile}");

            // The task ID becomes the database file name: TaskID "T1" uses T1.db inside
            // MOSCALCMFolder.
            MOSCALCMDB = Path.Combine(MOSCALCMFolder, taskid + ".db");

            // Rejects task IDs such as "..\x" whose combined path resolves outside MOSCALCMFolder;
            // Path.Combine also lets a rooted ID replace the folder entirely, which this check
            // catches as well.
            if (!IsInsideFolder(MOSCALCMFolder, MOSCALCMDB))
            {
                string erroMessage = "Error. Invalid call.";
                LogJson("OUT", erroMessage);
                return new JsonResult(erroMessage);
            }

            // JALNOLIO_LCM_Service.ini receives the current task's DatabaseName below.
            IniFile wsini = new IniFile(Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM_Service.ini"));

            /****************************************/
            /* Set JALNOLIO-LCM database for new task, */
            /* copy empty database to new task.     */
            /* Alter SystemManger global data  and  */
            /* MFP-RUI and LBP-RUI passwords.       */
            /* Start scheduled service.             */
            /****************************************/

            if (tasktype == "Normal" || tasktype == "Force Check" || tasktype == "Reset Errors" || tasktype == "Reset Processes")
            {
                // Command file "Update" maps to LCMCommands\Update.mlc; the same folder check
                // stops names like "..\x" from pointing elsewhere, and the file must already
                // exist.
                string commandFilePath = Path.Combine(MOSCALCMFolder, "LCMCommands", commandfile + ".mlc");
                if (!IsInsideFolder(Path.Combine(MOSCALCMFolder, "LCMCommands"), commandFilePath) || !System.IO.File.Exists(commandFilePath))
                {
                    string erroMessage = "Error. CommandFile does not exist.";
                    LogJson("OUT", erroMessage);
                    return new JsonResult(erroMessage);
                }
                else
                {
                    // An existing task database is reused with its devices intact; only a missing
                    // one is copied from JALNOLIO_LCM_Empty.db.
                    if (!System.IO.File.Exists(MOSCALCMDB))
                    {
                        string sourceDbPath = Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM_Empty.db");
                        if (System.IO.File.Exists(sourceDbPath))
                        {
                            System.IO.File.Copy(sourceDbPath, MOSCALCMDB, true);
                            Console.WriteLine("Copied a new database.");
                            //write task Id in Service INI-File
                            wsini.IniWriteValue("Settings", "DatabaseName", taskid + ".db");
                        }
                        else
                        {
                            // Without the template the request ends here, before DatabaseName is
                            // written.
                            Console.WriteLine("Could not find source DB.");
                            string erroMessage = "Error. JALNOLIO DB error.";
                            LogJson("OUT", erroMessage);
                            return new JsonResult(erroMessage);
                        }
                    }
                    else
                    {
                        //write task Id in Service INI-File
                        wsini.IniWriteValue("Settings", "DatabaseName", taskid + ".db");
                    }

                    string taskName = "JALNOLIO-LCM-Service";
                    // Only Ready continues. The database copy and the DatabaseName write above
                    // have already happened, so a request refused here as Running, Disabled or not
                    // found still leaves the service INI pointing at this task's database.
                    TaskState taskState = GetTaskState(taskName);
                    if (taskState == TaskState.Ready)
                    {
                        // Task is ready. Alter global data
                        if (request.Authentication != null && request.Authentication.Count>0)
                        {
                            // Reached only when the request carries at least one Authentication
                            // entry, and only the first is used; without one, SELDARIO.ini is left
                            // as it is and only the device table changes.
                            IniFile wssini = new IniFile(Path.Combine(MOSCALCMFolder, "SELDARIO.ini"));

                            string wsuser = request.Authentication[0].UserAuthUsername;
                            // Each value is written only when it differs from what is stored, so
                            // an unchanged request leaves SELDARIO.ini untouched.
                            if (wsuser != wssini.IniReadValue("Credentials", "MfpRuiUser"))
                                wssini.IniWriteValue("Credentials", "MfpRuiUser", wsuser);

                            string wspass = request.Authentication[0].UserAuthPass;
                            // Password fields are compared with the decrypted stored value and
                            // written encrypted with PL, while the user, domain and system manager
                            // names are compared and stored as plain text.
                            if (wspass != Globals.DecryptS(wssini.IniReadValue("Credentials", "MfpRuiPass"), PL))
                                wssini.IniWriteValue("Credentials", "MfpRuiPass", Globals.EncryptS(wspass, PL));

                            string susrname = request.Authentication[0].SystemManagerID;
                            if (susrname != wssini.IniReadValue("Credentials", "Username"))
                                wssini.IniWriteValue("Credentials", "Username", susrname);

                            string suserpass = request.Authentication[0].SystemManagerPass;
                            if (suserpass != Globals.DecryptS(wssini.IniReadValue("Credentials", "Password"), PL))
                                wssini.IniWriteValue("Credentials", "Password", Globals.EncryptS(suserpass, PL));

                            string lbppass = request.Authentication[0].PasswordAuthPass;
                            if (lbppass != Globals.DecryptS(wssini.IniReadValue("Credentials", "LBPRuiPass"), PL))
                                wssini.IniWriteValue("Credentials", "LBPRuiPass", Globals.EncryptS(lbppass, PL));

                            string lmdomain = request.Authentication[0].DomainAuthDomainame;
                            if(lmdomain!= wssini.IniReadValue("Credentials", "LMDomain"))
                                wssini.IniWriteValue("Credentials", "LMDomain", lmdomain);

                            string lmusr = request.Authentication[0].DomainAuthUser;
                            if (lmusr != wssini.IniReadValue("Credentials", "LMUser"))
                                wssini.IniWriteValue("Credentials", "LMUser", lmusr);

                            string lmpass = request.Authentication[0].DomainAuthPass;
                            if (lmpass != Globals.DecryptS(wssini.IniReadValue("Credentials", "LMPass"), PL))
                                wssini.IniWriteValue("Credentials", "LMPass", Globals.EncryptS(lmpass, PL));
                        }

                        // write devices to DB
                        string connectionString = "NoWCHAR = true; Data Source = " + MOSCALCMDB;

                        // One connection and one transaction cover reading, deleting, updating and
                        // inserting, so the device table changes as a whole or not at all.
                        using (SQLiteConnection connection = new SQLiteConnection(connectionString))
                        {
                            // Herstellen der Verbindung
                            connection.Open();
                            // Starten einer Transaktion
                            using (SQLiteTransaction transaction = connection.BeginTransaction())
                            {
                                // Everything from here, including StartTask, runs inside this try,
                                // so any exception, such as a null Devices list in the request,
                                // ends in the catch with a rollback and an error reply.
                                try
                                {


                                    // **************************************************
                                    // 1) Aktuelle Devices aus der DB laden
                                    // **************************************************
                                    var dbDevices = new HashSet<string>(); // Hält alle CommonName-Werte, die bereits vorhanden sind

                                    // dbDevices holds names as stored; names written by this
                                    // controller are already in CleanUp form.
                                    string selectQuery = "SELECT CommonName FROM LCMDevices";
                                    using (SQLiteCommand selectCommand = new SQLiteCommand(selectQuery, connection))
                                    using (SQLiteDataReader reader = selectCommand.ExecuteReader())
                                    {
                                        while (reader.Read())
                                        {
                                            dbDevices.Add(reader.GetString(0));
                                        }
                                    }

                                    // Alle CommonNames aus dem JSON-Request
                                    var requestedDevices = new HashSet<string>(request.Devices.Select(d => CleanUp(d.CommonName)));

                                    // **************************************************
                                    // 2) Löschen nicht mehr benötigter Geräte
                                    // **************************************************
                                    // Alle Einträge, die nicht mehr im JSON-Request vorkommen, aus der DB entfernen
                                    foreach (var dbCommonName in dbDevices)
                                    {
                                        // Names are compared in the CleanUp form that inserts
                                        // store, so a name that CleanUp alters keeps its row.
                                        if (!requestedDevices.Contains(dbCommonName))
                                        {
                                            // Each stale name is deleted with its own
                                            // parameterized statement inside the transaction; a
                                            // table holding A, B and C with a request for B and C
                                            // removes only A.
                                            string deleteQuery = "DELETE FROM LCMDevices WHERE CommonName = @CommonName";
                                            using (SQLiteCommand deleteCommand = new SQLiteCommand(deleteQuery, connection))
                                            {
                                                deleteCommand.Parameters.AddWithValue("@CommonName", dbCommonName);
                                                deleteCommand.ExecuteNonQuery();
                                            }

                                        }
                                    }



                                    // **************************************************
                                    // 3) Updates für vorhandene Geräte durchführen
                                    // **************************************************
                                    foreach (var device in request.Devices)
                                    {
                                        // Prüfen, ob im dbDevices-Set ein passender CommonName vorhanden ist
                                        if (dbDevices.Contains(CleanUp(device.CommonName)))
                                        {
                                            // Update existing record
                                            string updateQuery = @"
                                    UPDATE LCMDevices 
                                    SET HostName = @HostName, SerialNumber = @SerialNumber, CommandFile = @CommandFile, Auto = @Auto 
                                    WHERE CommonName = @CommonName";

                                            // Existing devices get the request's command file and
                                            // Auto = true each time, so one request moves every
                                            // listed device to the same command file.
                                            using (SQLiteCommand updateCommand = new SQLiteCommand(updateQuery, connection))
                                            {
                                                updateCommand.Parameters.AddWithValue("@HostName", CleanUp(device.HostName));
                                                updateCommand.Parameters.AddWithValue("@SerialNumber", CleanUp(device.SerialNumber));
                                                updateCommand.Parameters.AddWithValue("@CommandFile", CleanUp(commandfile));
                                                updateCommand.Parameters.AddWithValue("@Auto", true);
                                                updateCommand.Parameters.AddWithValue("@CommonName", CleanUp(device.CommonName));

                                                updateCommand.ExecuteNonQuery();
                                            }

                                            // Datum gestern
                                            var yesterday = DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd");

                                            // This table-wide update sits inside the device loop.
                                            // It runs once for every requested device already in
                                            // the table, each time setting LastContact to
                                            // yesterday's date for all rows with Status 1 to 4. It
                                            // does not run at all when every requested device is
                                            // new.
                                            if (tasktype == "Force Check")
                                            {
                                                string updateLastContactQuery = "UPDATE LCMDevices SET LastContact = @LastContact WHERE Status>0 AND Status<5";
                                                using (SQLiteCommand updateLastContactCommand = new SQLiteCommand(updateLastContactQuery, connection))
                                                {
                                                    updateLastContactCommand.Parameters.AddWithValue("@LastContact", yesterday);
                                                    updateLastContactCommand.ExecuteNonQuery();
                                                }
                                            }

                                            // Likewise table-wide and repeated per existing
                                            // device: rows with Status 6 or 8 and ActualCommandNo
                                            // above 0 get their error counters cleared and Status
                                            // 5.
                                            if (tasktype == "Reset Errors")
                                            {
                                                string updateLastErrorQuery = @"
                                        UPDATE LCMDevices SET ErrorCounter=0,LMErrorCounter=0,CommandStatus='Error. Reset.', 
                                        Status=5 WHERE (Status=6 OR Status=8) AND ActualCommandNo>0";
                                                using (SQLiteCommand updateLastErrorCommand = new SQLiteCommand(updateLastErrorQuery, connection))
                                                {
                                                    updateLastErrorCommand.ExecuteNonQuery();
                                                }
                                            }

                                            // Every row with a Status above 0 returns to Status 0
                                            // with its command fields, counters and check dates
                                            // cleared and LastContact set to yesterday; repeating
                                            // it per device gives the same result.
                                            if (tasktype == "Reset Processes")
                                            {
                                                string updateLastResetProcessQuery = @"
                                        UPDATE LCMDevices SET ActualCommand='',CommandStatus='',WorkingOn='',CommandHandle=0,ErrorTime=null, 
                                        ErrorCounter=0,LMErrorCounter=0,Status=0,ActualCommandNo=0,LastSSLCertCheck=null,Last802CertCheck=null, 
                                        LastContact = @LastContact WHERE Status > 0";
                                                using (SQLiteCommand updateLastResetProcessCommand = new SQLiteCommand(updateLastResetProcessQuery, connection))
                                                {
                                                    updateLastResetProcessCommand.Parameters.AddWithValue("@LastContact", yesterday);
                                                    updateLastResetProcessCommand.ExecuteNonQuery();
                                                }
                                            }

                                        }
                                        else
                                        {
                                            // Create new record -> hier INSERT durchführen
                                            string insertQuery = @"
                                    INSERT INTO LCMDevices (DeviceID, HostName, CommonName, SerialNumber, CommandFile, Auto)
                                    VALUES (NULL, @HostName, @CommonName, @SerialNumber, @CommandFile, @Auto)";

                                            // New devices get only their names, serial number,
                                            // command file and Auto. dbDevices is not updated
                                            // after an insert, so a new name that appears twice in
                                            // the request is inserted twice.
                                            using (SQLiteCommand insertCommand = new SQLiteCommand(insertQuery, connection))
                                            {
                                                insertCommand.Parameters.AddWithValue("@HostName", CleanUp(device.HostName));
                                                insertCommand.Parameters.AddWithValue("@CommonName", CleanUp(device.CommonName));
                                                insertCommand.Parameters.AddWithValue("@SerialNumber", CleanUp(device.SerialNumber));
                                                insertCommand.Parameters.AddWithValue("@CommandFile", CleanUp(commandfile));
                                                insertCommand.Parameters.AddWithValue("@Auto", true);

                                                insertCommand.ExecuteNonQuery();
                                            }
                                        }
                                    }

                                    // The commit comes before StartTask, so the device changes
                                    // persist even when starting the task throws.
                                    transaction.Commit();

                                    StartTask(taskName);

                                    string okMessage = "OK. Task started.";
                                    LogJson("OUT", okMessage);
                                    // As with every POST reply other than Status, the result is a
                                    // JSON string beginning with "OK." or "Error.".
                                    return new JsonResult(okMessage);

                                }
                                catch (Exception ex)
                                {
                                    // The rollback undoes all device changes. INI changes made
                                    // above are not part of the transaction and remain. After the
                                    // commit (StartTask failed) there is nothing left to roll back.
                                    if (transaction.Connection != null)
                                        transaction.Rollback();
                                    // ex.Message goes to the caller and to the log unchanged.
                                    string erroMessage = "Error. Message: " + ex.Message;
                                    LogJson("OUT", erroMessage);
                                    return new JsonResult(erroMessage);
                                }
                            }
                        }

                    }
                    else if (taskState == TaskState.Running)
                    {
                        string erroMessage = "Error. JALNOLIO-LCM service is still running.";
                        LogJson("OUT", erroMessage);
                        return new JsonResult(erroMessage);
                    }
                    else if (taskState == TaskState.Disabled)
                    {
                        string erroMessage = "Error. The JALNOLIO-LCM service is disabled.";
                        LogJson("OUT", erroMessage);
                        return new JsonResult(erroMessage);
                    }
                    else
                    {
                        string erroMessage = "Error. The JALNOLIO-LCM service is not installed as a scheduled task.";
                        LogJson("OUT", erroMessage);
                        return new JsonResult(erroMessage);
                    }
                }
            }

            // **** Get Status etc. **** //

            if (tasktype == "Status")
            {
                string taskName = "JALNOLIO-LCM-Service";
                // Status reads the scheduled task state and the task database only, and writes
                // nothing.
                TaskState taskState = GetTaskState(taskName);
                string servicestate = "";
                // States not listed here, such as Queued, leave servicestate empty in the reply.
                if (taskState == TaskState.Ready)
                {
                    servicestate = "ready";
                }
                else if (taskState == TaskState.Running)
                {
                    servicestate = "running";
                }
                else if (taskState == TaskState.Disabled)
                {
                    servicestate = "disabled";
                }
                else if (taskState == TaskState.Unknown)
                {
                    servicestate = "unknown";
                }

                // A task ID without a database file is reported as not found even when the
                // scheduled task exists.
                if (!System.IO.File.Exists(MOSCALCMDB))
                {
                    string erroMessage = "Error. Task ID not found.";
                    LogJson("OUT", erroMessage);
                    return new JsonResult(erroMessage);
                }

                // ifnull turns NULL columns into empty strings, and substr keeps the first ten
                // characters of the certificate dates. LastContact is reformatted to
                // year-month-day hour:minute, and a NULL or unparsable value gives an empty
                // string.
                string jsonSql = @"select Status, DeviceId, ifnull(HostName,'') as HostName, CommonName, ifnull(SerialNumber,'') as SerialNumber, ifnull(commandfile,'') as CommandFile, Auto,
                        substr(ifnull(CertDateTLS,''),1,10) as CertDateTLS, ifnull(CertNameTLS,'') as CertNameTLS,
                        substr(ifnull(CertDate802,''),1,10) as CertDate802, ifnull(CertName802,'') as CertName802,
                        ifnull(strftime('%Y-%m-%d %H:%M', LastContact),'') as LastContact,
                        ifnull(ActualCommand,'') as ActualCommand, ifnull(CommandStatus,'') as CommandStatus from LCMDevices";

                DataTable dataTable = new DataTable();
                string connectionString = "NoWCHAR = true; Data Source = " + MOSCALCMDB;

                using (SQLiteConnection connection = new SQLiteConnection(connectionString))
                {
                    connection.Open();
                    using (SQLiteCommand command = new SQLiteCommand(jsonSql, connection))
                    {
                        using (SQLiteDataReader reader = command.ExecuteReader())
                        {
                            dataTable.Load(reader);
                        }
                    }
                    connection.Close();
                }

                // Newtonsoft serializes a DataTable as an array of row objects keyed by column
                // name; parsing it back into a JArray lets it nest inside the reply object instead
                // of appearing as an escaped string.
                JArray jsonArray = JArray.Parse(JsonConvert.SerializeObject(dataTable));
                JObject statusReply = new JObject
                {

                    ["Task"] = new JObject
                    {

                        ["TaskID"] = taskid,
                        ["Status"] = servicestate
                    },
                    ["Devices"] = jsonArray
                };

                // Jetzt: Log als schön formatierten JSON-String und dann zurückgeben!
                string finalLog = statusReply.ToString(Newtonsoft.Json.Formatting.Indented);
                LogJson("OUT", finalLog);
                // Unlike the other replies, Status returns a JSON object with Task and Devices.
                return new JsonResult(statusReply);
            }

            // Delete Task
            if (tasktype == "Delete")
            {
                // Delete only removes the database file; the scheduled task state is not checked,
                // and DatabaseName in the service INI is not changed.
                if (System.IO.File.Exists(MOSCALCMDB))
                {
                    try
                    {
                        // A file still held open by another process makes Delete throw, which
                        // becomes the error reply below.
                        System.IO.File.Delete(MOSCALCMDB);
                        string okMessage = "OK. Task DB deleted.";
                        LogJson("OUT", okMessage);
                        return new JsonResult(okMessage);
                    }
                    catch (Exception ex)
                    {
                        string erroMessage = "Error. Task DB could not be deleted: " + ex.Message;
                        LogJson("OUT", erroMessage);
                        return new JsonResult(erroMessage);
                    }
                }
                else
                {
                    // A missing database also answers OK, so repeating Delete gives the same
                    // reply.
                    string okMessage = "OK. Task DB deleted.";
                    LogJson("OUT", okMessage);
                    return new JsonResult(okMessage);
                }
            }
            else
            {
                // Reached only for types other than the six handled, since each of the four update
                // types and Status returns inside its own block.
                string erroMessage = "Error. Unknown Command.";
                LogJson("OUT", erroMessage);
                return new JsonResult(erroMessage);
            }
        }

        [HttpGet]
        public IActionResult Get()
        {
            var ipString = HttpContext.Connection.RemoteIpAddress?.ToString();

            // Überprüfen, ob die Anfrage von einer anderen IP stammt
            if (ipString != "127.0.0.1" && ipString != "::1" || APIEnabled == false)
            {
                return Unauthorized("Access denied!");
            }

            // Namen der Kommandodateien sammeln
            string[] mlcFiles = Directory.GetFiles(Path.Combine(MOSCALCMFolder, "LCMCommands"), "*.mlc");
            string retval = "";

            foreach (string file in mlcFiles)
            {
                string filename = Path.GetFileName(file);
                // Removes the four characters of ".mlc": files A.mlc and B.mlc give "A,B", in the
                // order GetFiles returns them, which is not guaranteed to be sorted.
                filename = filename.Substring(0, filename.Length - 4);
                retval = retval + filename + ",";
            }

            // Drops the trailing comma; with no files the reply is an empty string.
            retval = retval.Trim(',');

            LogJson("OUT-GET", retval);

            return new JsonResult(retval);
        }


        // Method to get the status of a scheduled task
        static TaskState GetTaskState(string taskName)
        {
            // A TaskService is opened per call and disposed at the end of the block. FindTask with
            // true searches all folders, and a missing task comes back as Unknown, which Post
            // reports as not installed.
            using (TaskService ts = new TaskService())
            {
                Microsoft.Win32.TaskScheduler.Task task = ts.FindTask(taskName, true);

                if (task != null)
                {
                    return task.State; // Return the status of the task
                }

                return TaskState.Unknown;
            }
        }

        // Method to start a scheduled task
        static void StartTask(string taskName)
        {
            using (TaskService ts = new TaskService())
            {
                // FindTask searches subfolders as well, as GetTaskState does. If it is not found,
                // nothing starts, yet the caller has already committed and still reports success.
                Microsoft.Win32.TaskScheduler.Task task = ts.FindTask(taskName, true);
                if (task != null)
                {
                    // Start the task
                    task.Run();
                }
                else
                {
                    Console.WriteLine($"Der geplante Task '{taskName}' wurde nicht gefunden.");
                }
            }
        }

        private static bool IsInsideFolder(string baseFolder, string path)
        {
            try
            {
                // A null or empty base folder resolves to the current directory.
                string basePath = Path.GetFullPath(string.IsNullOrEmpty(baseFolder) ? "." : baseFolder);
                // The trailing separator stops a sibling such as "LCMCommands2" from passing as
                // inside "LCMCommands".
                if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    basePath += Path.DirectorySeparatorChar;
                }
                string fullPath = Path.GetFullPath(path);
                // The comparison ignores case; the base folder itself, without a name after it,
                // does not count as inside.
                return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // Paths GetFullPath cannot resolve, such as ones with invalid characters, count as
                // outside.
                return false;
            }
        }

        /// <summary>
        /// Letters are tested by ASCII range, so characters such as 'é' or 'ß' are dropped as well.
        /// Post applies this to every device value it stores and to the names it compares, so two
        /// request names that differ only in dropped characters map to the same row.
        /// </summary>
        static string CleanUp(string input)
        {
            // Erstellen eines StringBuilder zum Speichern des bereinigten Strings
            var cleaned = new StringBuilder();

            // Durchlaufen des ursprünglichen Strings
            foreach (var c in input ?? "")
            {
                // Überprüfen, ob das Zeichen alphanumerisch, ein Punkt, Minus, Plus oder Unterstrich ist
                if ((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') || c == '.' || c=='-' || c=='+' || c=='_')
                {
                    // Hinzufügen des gültigen Zeichens zum bereinigten String
                    cleaned.Append(c);
                }
            }

            // Only letters, digits, '.', '-', '+' and '_' survive, and then leading and trailing
            // hyphens are removed. "--Host Name!-" becomes "HostName". A null input gives an empty
            // string.
            return cleaned.ToString().Trim('-');
        }

    }
}
