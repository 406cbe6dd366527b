// Stand-in for WMI (System.Management: ManagementObjectSearcher, ManagementObjectCollection,
// ManagementObject), with only the members SELDARIO calls. It answers one kind of query over the
// machine's process table in /proc:
//   SELECT <properties> FROM Win32_Process [WHERE <property>='<value>']
// Properties: ProcessId (uint), Name (the kernel's name of the program, /proc/<pid>/comm, at most
// 15 characters: "chromium", where Windows gives the file name "msedge.exe"), CommandLine (the
// arguments joined by blanks; null when the process shows none). As in WQL, names and the
// compared value ignore case. Processes that end while being read are left out.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementObjectSearcher : IDisposable
    {
        static readonly Regex Wql = new Regex(
            @"^\s*SELECT\s+(?<props>.+?)\s+FROM\s+Win32_Process\s*(WHERE\s+(?<prop>\w+)\s*=\s*'(?<value>[^']*)'\s*)?$",
            RegexOptions.IgnoreCase);

        readonly string query;

        public ManagementObjectSearcher(string queryString)
        {
            query = queryString;
        }

        public ManagementObjectCollection Get()
        {
            Match m = Wql.Match(query);
            if (!m.Success) throw new NotSupportedException("Only SELECT ... FROM Win32_Process [WHERE Property='value'] is served: " + query);
            string[] props = m.Groups["props"].Value.Split(',').Select(p => p.Trim()).ToArray();
            var found = new List<ManagementObject>();
            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                if (!uint.TryParse(Path.GetFileName(dir), out uint pid)) continue;
                try
                {
                    string cmd = File.ReadAllText(Path.Combine(dir, "cmdline")).TrimEnd('\0').Replace('\0', ' ');
                    var all = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
                    {
                        ["ProcessId"] = pid,
                        ["Name"] = File.ReadAllText(Path.Combine(dir, "comm")).TrimEnd('\n'),
                        ["CommandLine"] = cmd == "" ? null : cmd,
                    };
                    if (m.Groups["prop"].Success &&
                        !string.Equals(Convert.ToString(all[m.Groups["prop"].Value]), m.Groups["value"].Value, StringComparison.OrdinalIgnoreCase))
                        continue;
                    found.Add(new ManagementObject(props.ToDictionary(p => p, p => all[p], StringComparer.OrdinalIgnoreCase)));
                }
                catch (IOException) { } // the process ended
            }
            return new ManagementObjectCollection(found);
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        readonly List<ManagementObject> items;

        internal ManagementObjectCollection(List<ManagementObject> items)
        {
            this.items = items;
        }

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ManagementObject
    {
        readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        /// <summary>A property the query selected; an unknown name throws, as WMI's "Not found".</summary>
        public object this[string propertyName] => properties[propertyName];
    }
}
