using System;
using System.Configuration;
using System.Threading;

namespace SmartAlm
{
	/// <summary>
	/// Starts the license server with the settings of SmartAlm.exe.config and runs until stopped.
	/// </summary>
	public class Program
	{
		public static void Main(string[] args)
		{
			var settings = ConfigurationManager.AppSettings;
			using (Server server = new Server())
			{
				Server.OpenLog(settings["LogFile"]);
				server.LoadLicenses(settings["LicensePath"]);
				server.StartSocketServer(int.Parse(settings["Port"]));
				Console.WriteLine("SmartAlm listening on port " + settings["Port"] + "; Ctrl+C stops it.");
				ManualResetEvent stop = new ManualResetEvent(false);
				Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
				stop.WaitOne();
			}
		}
	}
}
