using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace SELDARIO.Tests
{
    /// <summary>
    /// Starts the device stand-in (stubs/DeviceStandIn, built by test.sh) on 127.0.0.1:8000, the
    /// port SELDARIO probes first with the shipped UseOnlyCanonPorts=1, with a fresh state; Dispose
    /// stops it. Its console output (one line per change it makes) is kept in Output.
    /// </summary>
    internal sealed class Device : IDisposable
    {
        public static readonly string Dll = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "..", "..", "..", "..", "..", "..", "stubs", "DeviceStandIn", "bin", "Debug", "net10.0", "DeviceStandIn.dll"));

        readonly Process proc;
        readonly System.Text.StringBuilder output = new System.Text.StringBuilder();

        public Device(string arguments = "")
        {
            Seldario.WaitUntilNothingListens(8000, 8443);
            var psi = new ProcessStartInfo("dotnet", "\"" + Dll + "\" " + arguments)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            proc = Process.Start(psi);
            proc.OutputDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
            proc.BeginOutputReadLine();
            // Its first line comes once it listens. A connection made while its HttpListener starts
            // would crash .NET's listener (ArgumentNullException in HttpEndPointListener), so the
            // port is not probed here.
            var end = DateTime.UtcNow.AddSeconds(30);
            while (!Output.Contains("Device stand-in ("))
            {
                if (proc.HasExited || DateTime.UtcNow > end) throw new InvalidOperationException("The device stand-in did not start.");
                Thread.Sleep(200);
            }
        }

        public string Output { get { lock (output) return output.ToString(); } }

        public void Dispose()
        {
            try { proc.Kill(); proc.WaitForExit(5000); } catch (InvalidOperationException) { }
            proc.Dispose();
        }
    }
}
