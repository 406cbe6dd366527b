using System;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace SELDARIO
{
	internal class PortCheck
	{
		/// <summary>
		/// Checks if the HTTP port or, failing that, the HTTPS port is open on the given host
		/// and stores the scheme and port found in Globals.
		/// </summary>
		/// <param name="Host">The hostname or IP address to check.</param>
		/// <returns>"ok" if a port is open, or "-1" if neither port is open.</returns>
		public static async Task<string> CheckPortsAndReturnOkOrMinus1Async(string Host)
		{
			Logger.Log("Checking Ports for '" + Host + "' ...");
			string httpStartCall = "";
			
			// UseOnlyCanonPorts switches the probe to 8000 and 8443 instead of 80 and 443.
			string Port = Globals.UseOnlyCanonPorts ? "8000" : "80";
			if (await IsPortOpenAsync(Host, Int32.Parse(Port), 3000))
			{
				httpStartCall = "http";
				Logger.Log("Port "+Port+" is open.");
			} else
			{
				Logger.Log("No connect at Port "+Port+".");
			}
			
			// HTTPS is tried only when HTTP gave no connect, so HTTP wins when both are open.
			if (httpStartCall == "")
			{
				Port = Globals.UseOnlyCanonPorts ? "8443" : "443";
				if (await IsPortOpenAsync(Host, Int32.Parse(Port), 3000))
				{
					httpStartCall = "https";
					Logger.Log("Port "+Port+" is open.");
				}
				else
				{
					Logger.Log("No connect at Port "+Port+".");
				}
			}
			
			// When neither port answers, Globals are left unchanged.
			if (httpStartCall == "")
				{
				return "-1";
			}

			Globals.HTTPStartCall = httpStartCall;
			// Port still holds whichever port answered, because it is reassigned only when HTTP
			// failed.
			Globals.StartPort = Port;

			return "ok";
		}

		private static async Task<bool> IsPortOpenAsync(string host, int port, int timeoutMs = 3000)
		{
			try
			{
				using (var client = new TcpClient())
				{
					var connectTask = client.ConnectAsync(host, port);
					var timeoutTask = Task.Delay(timeoutMs);

					var completedTask = await Task.WhenAny(connectTask, timeoutTask);
					// On timeout the pending connect is not awaited. Disposing the client ends it.
					return completedTask == connectTask && client.Connected;
				}
			}
			catch
			{
				return false;
			}
		}


	}
}
