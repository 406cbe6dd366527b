// Stand-in for the Windows Task Scheduler (Microsoft.Win32.TaskScheduler: TaskService, Task,
// TaskState), with only the members the JALNOLIO LCM Web controllers call.
// Tasks live in the folder named by the environment variable TASKSCHEDULER_FOLDER, one file per
// task name (the file name is the task name), with the lines
//   State=Ready            (or Disabled)
//   Command=<shell command that Run() starts with /bin/sh -c>
// A task answers Running while the process its Run() started is alive. Without the variable,
// or without the file, there is no such task (null).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace Microsoft.Win32.TaskScheduler
{
    public enum TaskState
    {
        Unknown = 0,
        Disabled = 1,
        Ready = 3,
        Running = 4
    }

    public sealed class TaskService : IDisposable
    {
        static string Folder => Environment.GetEnvironmentVariable("TASKSCHEDULER_FOLDER");

        /// <summary>Finds a task by name in the root folder, or in any subfolder when searchAllFolders is true.</summary>
        public Task FindTask(string name, bool searchAllFolders)
        {
            if (string.IsNullOrEmpty(Folder) || !Directory.Exists(Folder))
                return null;
            foreach (string file in Directory.GetFiles(Folder, name, searchAllFolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
                return new Task(file);
            return null;
        }

        public void Dispose() { }
    }

    public sealed class Task
    {
        // Processes started by Run(), per task file, so that State sees them from any TaskService.
        static readonly Dictionary<string, Process> started = new Dictionary<string, Process>();
        readonly string file;

        internal Task(string file) { this.file = Path.GetFullPath(file); }

        public TaskState State
        {
            get
            {
                lock (started)
                {
                    if (started.TryGetValue(file, out Process p) && !p.HasExited)
                        return TaskState.Running;
                }
                string state = Read("State");
                if (string.Equals(state, "Ready", StringComparison.OrdinalIgnoreCase)) return TaskState.Ready;
                if (string.Equals(state, "Disabled", StringComparison.OrdinalIgnoreCase)) return TaskState.Disabled;
                return TaskState.Unknown;
            }
        }

        /// <summary>Starts the task's command.</summary>
        public void Run()
        {
            var psi = new ProcessStartInfo("/bin/sh") { UseShellExecute = false };
            psi.ArgumentList.Add("-c");
            psi.ArgumentList.Add(Read("Command") ?? "");
            Process p = Process.Start(psi);
            lock (started)
            {
                started[file] = p;
            }
        }

        string Read(string key)
        {
            foreach (string line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (eq > 0 && line.Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase))
                    return line.Substring(eq + 1).Trim();
            }
            return null;
        }
    }
}
