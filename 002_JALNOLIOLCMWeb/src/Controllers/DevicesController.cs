/*
 * Serves a REST endpoint over the LCMDevices table in a SQLite file. Users with the admin or user
 * role can read every device, and only admins can insert, update or delete rows. Each action
 * builds the connection string from the folder field, opens its own connection, runs one
 * parameterised statement and returns a JSON result. PUT also dispatches on flags in the posted
 * Devices object: it can backdate LastContact, clear error counters, launch the scheduled Windows
 * task for one device, or do a plain field update. Text fields pass through CleanUp before they
 * are stored.
 */
using Microsoft.AspNetCore.Mvc;
using JALNOLIO_LCM_Web.Models;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Text;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Authentication.JwtBearer;

namespace JALNOLIO_LCM_Web.Controllers
{
    /// <summary>
    /// The [controller] token resolves to the class name without its suffix, giving api/Devices.
    /// Stacked Authorize attributes must all be satisfied, so methods marked admin need the admin
    /// role even though this class also admits user.
    /// </summary>
    [Route("api/[controller]")]
    [ApiController]
    [Authorize(Roles = "admin,user")]
    public class DevicesController : ControllerBase
    {
        /// <summary>
        /// Field initialisers run for each controller instance, and ASP.NET Core creates a
        /// controller per request, so the folder is looked up again on every call.
        /// </summary>
        public string MOSCALCMFolder = Globals.JALNOLIOPath();

        [Authorize(Roles = "admin,user")]
        [HttpGet]
        public JsonResult Get()
        {
            // Case when called from Angular Web
            string query = @"select Status, DeviceId, ifnull(HostName,'') as HostName, CommonName, ifnull(SerialNumber,'') as SerialNumber, 
                            ifnull(commandfile,'') as CommandFile, ifnull(DeviceType,'') as DeviceType, Auto,
                            substr(ifnull(CertDateTLS,''),1,10) as CertDateTLS, ifnull(CertNameTLS,'') as CertNameTLS,
                            substr(ifnull(CertDate802,''),1,10) as CertDate802, ifnull(CertName802,'') as CertName802,
                            ifnull(strftime('%Y-%m-%d %H:%M', LastContact),'') as LastContact,
                            ifnull(ActualCommand,'') as ActualCommand, ifnull(CommandStatus,'') as CommandStatus from LCMDevices";    


            // The select above turns NULLs into empty strings, so most fields come back as text.
            // Cert dates keep only their first 10 characters, so 'YYYY-MM-DD hh:mm:ss' becomes
            // 'YYYY-MM-DD'. LastContact is reformatted to minute precision.
            DataTable table = new DataTable();
            // The database file is always JALNOLIO_LCM.db directly inside the folder from
            // Globals.JALNOLIOPath(); every action here opens its own short-lived connection.
            string sqlDataSource = "NoWCHAR = true; Data Source = " + Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM.db");
            SQLiteDataReader myReader;
            // The using blocks dispose the connection and command even when Open or the query
            // throws, so an exception reaches the caller without leaking the file handle.
            using (SQLiteConnection myCon = new SQLiteConnection(sqlDataSource))
            {
                myCon.Open();
                using (SQLiteCommand myCommand = new SQLiteCommand(query, myCon))
                {
                    myReader = myCommand.ExecuteReader();

                    // Load copies every row and the column names from the reader into the table,
                    // so the reader can be closed before the response is built.
                    table.Load(myReader);

                    myReader.Close();
                    myCon.Close();
                }
            }

            return new JsonResult(table);
        }

        [Authorize(Roles = "admin")]
        [HttpPost]
        public JsonResult Post(Devices dev)
        {

            // DeviceID is written as null, which leaves its value to the table's own definition in
            // the database.
            string query = @"insert into LCMDevices (DeviceID,HostName,CommonName,SerialNumber,CommandFile,Auto)
                            values (null,@HostName,@CommonName,@SerialNumber,@CommandFile,@Auto)";

            DataTable table = new DataTable();
            string sqlDataSource = "NoWCHAR = true; Data Source = " + Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM.db");
            SQLiteDataReader myReader;
            using (SQLiteConnection myCon = new SQLiteConnection(sqlDataSource))
            {
                myCon.Open();
                using (SQLiteCommand myCommand = new SQLiteCommand(query, myCon))
                {
                    myCommand.Parameters.AddWithValue("@DeviceID", dev.DeviceID);
                    // CleanUp keeps only ASCII letters, digits and . - + _, so ' my host!.local '
                    // is stored as 'myhost.local'.
                    myCommand.Parameters.AddWithValue("@HostName", CleanUp(dev.HostName));
                    myCommand.Parameters.AddWithValue("@CommonName", CleanUp(dev.CommonName));
                    myCommand.Parameters.AddWithValue("@SerialNumber", CleanUp(dev.SerialNumber));
                    myCommand.Parameters.AddWithValue("@CommandFile", CleanUp(dev.CommandFile));
                    // Auto is bound as received, without CleanUp.
                    myCommand.Parameters.AddWithValue("@Auto", dev.Auto);

                    myReader = myCommand.ExecuteReader();
                    table.Load(myReader);

                    myReader.Close();
                    myCon.Close();
                }
            }

            // The message is the same whatever the insert affected; a failing statement throws
            // before reaching this line.
            return new JsonResult("Device inserted successfully");
        }

        [Authorize(Roles = "admin")]
        [HttpPut]
        public JsonResult Put(Devices dev)
        {
            // This full update is used only by the last branch below, when none of the action
            // flags is set.
            string query = @"update LCMDevices set Hostname = @HostName, 
                            CommonName = @CommonName, 
                            SerialNumber = @SerialNumber,
                            CommandFile = @CommandFile,
                            Auto = @Auto
                            where DeviceID=@DeviceID";

            DataTable table = new DataTable();
            string sqlDataSource = "NoWCHAR = true; Data Source = " + Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM.db");
            SQLiteDataReader myReader;
            string result = "";
            using (SQLiteConnection myCon = new SQLiteConnection(sqlDataSource))
            {
                myCon.Open();
                
                // The flags are tested in the order SetYesterday, ResetCommand, StartService, and
                // the first one that is true wins. A request with several flags set runs only that
                // one action and ignores the other fields.
                if (dev.SetYesterday)   // Case ResetLeaseTime action (called from Angular Web)
                {
                    DateTime yesterday = DateTime.Now.AddDays(-1);
                    // The timestamp is built by hand as yyyy-MM-dd HH:mm:ss from local time one
                    // day back, with zero padding, so hour 9 and minute 5 give '09:05'.
                    string LastContact = yesterday.Year.ToString("D4") + '-' + yesterday.Month.ToString("D2") + '-' + yesterday.Day.ToString("D2") + 
                                         " " + yesterday.Hour.ToString("D2") + ":" + yesterday.Minute.ToString("D2")+ ":" + yesterday.Second.ToString("D2");
                    string queryResetLeaseTime = "UPDATE LCMDevices SET LastContact = @LastContact WHERE DeviceID=@DeviceID";
                    using (SQLiteCommand myCommand = new SQLiteCommand(queryResetLeaseTime, myCon))
                    {
                        myCommand.Parameters.AddWithValue("@LastContact", LastContact);
                        myCommand.Parameters.AddWithValue("@DeviceID", dev.DeviceID);
                        myReader = myCommand.ExecuteReader();
                        table.Load(myReader);
                        myReader.Close();
                        myCon.Close();
                    }
                    result = "Device updated successfully";
                }
                else
                    if (dev.ResetCommand)     // Case ResetCommand action (called from Angular Web)
                {
                    // Clears all three error counters and writes a fixed status text and Status
                    // value for the one device.
                    string queryResetCommand = "UPDATE LCMDevices SET ErrorCounter=0,LMErrorCounter=0,FinalErrorCounter=0,CommandStatus='Error. Reset.',Status=5 WHERE DeviceID=@DeviceID";
                    using (SQLiteCommand myCommand = new SQLiteCommand(queryResetCommand, myCon))
                    {
                        myCommand.Parameters.AddWithValue("@DeviceID", dev.DeviceID);
                        myReader = myCommand.ExecuteReader();
                        table.Load(myReader);
                        myReader.Close();
                        myCon.Close();
                    }
                    result = "Device updated successfully";

                }
                else
                    if (dev.StartService)     // Case StartService action (called from Angular Web)
                    {
                        // The same name is used both to look for a running process and to find the
                        // scheduled task.
                        string serviceNameToCheck = "JALNOLIO-LCM-Service";

                        // A process with this name anywhere on the machine blocks the start,
                        // whatever device it is working on.
                        if (!IsProcessRunning(serviceNameToCheck))
                        {
                            // Check if Task is Running
                            var taskState = GetTaskState(serviceNameToCheck);
                            // Only Ready leads to a start. Running, Disabled and Unknown give
                            // error texts, and any other state, such as Queued, leaves result as
                            // the empty string.
                            if (taskState == Microsoft.Win32.TaskScheduler.TaskState.Running)
                                {
                                result = "Error! The JALNOLIO-LCM service is just running. Please try again later.";
                            }
                            else if (taskState == Microsoft.Win32.TaskScheduler.TaskState.Ready)
                            {
                                string common_name = "";
                                // A second connection is opened while myCon is still open, only to
                                // read the device's CommonName.
                                using (SQLiteConnection myCon2 = new SQLiteConnection(sqlDataSource))
                                {
                                    myCon2.Open();
                                    string query2 = "SELECT CommonName FROM LCMDevices WHERE DeviceID=@DeviceID";
                                    using (SQLiteCommand myCommand2 = new SQLiteCommand(query2, myCon2))
                                    {
                                        myCommand2.Parameters.AddWithValue("@DeviceID", dev.DeviceID);
                                        // If several rows matched, the last one read wins. No
                                        // match, or a NULL CommonName (DBNull.ToString gives ""),
                                        // leaves common_name empty.
                                        using (SQLiteDataReader myReader2 = myCommand2.ExecuteReader())
                                        {
                                            // Iterar sobre los resultados
                                            while (myReader2.Read())
                                            {
                                                // Acceder a los campos del resultado
                                                common_name = myReader2["CommonName"].ToString();
                                            }
                                        }
                                    }
                                }
                                if (common_name == "")
                                {
                                    result = "Error starting service for this device.";
                                }
                                else
                                {
                                    // The ini file sits in the same folder as the database. The
                                    // value is written before the task is run, so it is already in
                                    // place when the task starts.
                                    IniFile serviceIniFile = new IniFile(Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM_Service.ini"));
                                    serviceIniFile.IniWriteValue("Settings", "NextRunOnlyFor", common_name);
                                    // StartTask only logs to the console if the task has vanished
                                    // since GetTaskState, so the success message below is still
                                    // returned in that case.
                                    StartTask(serviceNameToCheck);
                                    result = "Service for this device started successfully.";
                                }

                            }
                            else if (taskState == Microsoft.Win32.TaskScheduler.TaskState.Disabled)
                                {
                                result = "Error! The JALNOLIO-LCM service is disabled.";
                            }
                            else if (taskState == Microsoft.Win32.TaskScheduler.TaskState.Unknown)
                                {
                                result = "Error! The JALNOLIO-LCM service is not installed as a scheduled task.";
                            }
                        }
                        else
                        {
                            result = "Error! The JALNOLIO-LCM service is just running. Please try again later.";
                        }
                    }
                    else

                    {
 
                       // Every editable column is overwritten. A field that CleanUp reduces to
                       // nothing is stored as an empty string.
                       using (SQLiteCommand myCommand = new SQLiteCommand(query, myCon))
                        {
                            myCommand.Parameters.AddWithValue("@DeviceID", dev.DeviceID);
                            myCommand.Parameters.AddWithValue("@HostName", CleanUp(dev.HostName));
                            myCommand.Parameters.AddWithValue("@CommonName", CleanUp(dev.CommonName));
                            myCommand.Parameters.AddWithValue("@SerialNumber", CleanUp(dev.SerialNumber));
                            myCommand.Parameters.AddWithValue("@CommandFile", CleanUp(dev.CommandFile));
                            myCommand.Parameters.AddWithValue("@Auto", dev.Auto);

                            myReader = myCommand.ExecuteReader();
                            table.Load(myReader);
                            myReader.Close();
                            myCon.Close();
                        }
                        result = "Device updated successfully";
                    }
                }
 
            // The response can be "" when the task was in a state none of the branches above
            // handles.
            return new JsonResult(result);
        }

        /// <summary>
        /// The id comes from the route, as in DELETE api/Devices/7. The success message is returned
        /// even when no row had that id.
        /// </summary>
        [Authorize(Roles = "admin")]
        [HttpDelete("{id}")]
        public JsonResult Delete(int id)
        {
            string query = @"delete from LCMDevices where DeviceID=@DeviceID";

            DataTable table = new DataTable();
            string sqlDataSource = "NoWCHAR = true; Data Source = " + Path.Combine(MOSCALCMFolder, "JALNOLIO_LCM.db");
            SQLiteDataReader myReader;
            using (SQLiteConnection myCon = new SQLiteConnection(sqlDataSource))
            {
                myCon.Open();
                using (SQLiteCommand myCommand = new SQLiteCommand(query, myCon))
                {
                    myCommand.Parameters.AddWithValue("@DeviceID", id);
                    myReader = myCommand.ExecuteReader();
                    table.Load(myReader);

                    myReader.Close();
                    myCon.Close();
                }
            }

            return new JsonResult("Device deleted successfully");
        }

        /// <summary>
        /// Returns true at the first match. Process names carry no .exe extension, so the name is
        /// compared as given and case-insensitively.
        /// </summary>
        private static bool IsProcessRunning(string processName)
        {
            // Obtener una lista de todos los procesos en ejecución
            Process[] processes = Process.GetProcesses();

            // Buscar el proceso por su nombre
            foreach (var process in processes)
            {
                if (process.ProcessName.Equals(processName, StringComparison.OrdinalIgnoreCase))
                {
                    return true;  // El servicio está ejecutándose
                }
            }

            return false;  // El servicio no está ejecutándose
        }
        

        /// <summary>
        /// Starts the program without waiting for it. A failure to start is written to the console
        /// instead of being thrown to the caller.
        /// </summary>
        static void StartExternalProgram(string programPath, string arguments)
        {
            try
            {
                // Iniciar el programa externo
                Process.Start(programPath, arguments);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler beim Starten des externen Programms: " + ex.Message);
            }
        }

        /// <summary>
        /// TaskService connects to the local Task Scheduler and is disposed afterwards. FindTask
        /// with true searches subfolders, and a task that is not found is reported as Unknown.
        /// </summary>
        static Microsoft.Win32.TaskScheduler.TaskState GetTaskState(string taskName)
        {
            using (var taskService = new Microsoft.Win32.TaskScheduler.TaskService())
            {
                var task = taskService.FindTask(taskName, true);
                if (task != null)
                {
                    return task.State;
                }
            }
            return Microsoft.Win32.TaskScheduler.TaskState.Unknown;
        }

        /// <summary>
        /// Run returns once the task has been launched, without waiting for it to finish. A missing
        /// task is only logged, not reported back.
        /// </summary>
        static void StartTask(string taskName)
        {
            using (var taskService = new Microsoft.Win32.TaskScheduler.TaskService())
            {
                // FindTask searches subfolders as well, as GetTaskState above does, so the task
                // that was found Ready is the one started.
                var task = taskService.FindTask(taskName, true);
                if (task != null)
                {
                    // Hier können Sie den Task starten:
                    task.Run();
                }
                else
                {
                    Console.WriteLine($"Der geplante Task '{taskName}' wurde nicht gefunden.");
                }
            }
        }

        /// <summary>
        /// Strips a user-supplied value down to the characters allowed in device names and file
        /// names before it is stored. A null input gives an empty string.
        /// </summary>
        static string CleanUp(string input)
        {
            StringBuilder cleaned = new StringBuilder();
            foreach (char c in input ?? "")
            {
                // Only ASCII ranges are tested, so accented or other non-ASCII letters are
                // dropped, for example 'café' becomes 'caf'.
                if ((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') || c == '.' || c == '-' || c == '+' || c == '_')
                {
                    cleaned.Append(c);
                }
            }
            // Trim removes only leading and trailing hyphens, so '-a.b-' becomes 'a.b', while
            // '_x_' and inner hyphens stay.
            return cleaned.ToString().Trim('-');
        }


    }
}
