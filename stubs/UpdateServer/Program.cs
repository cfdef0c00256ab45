// Stand-in host: starts the update service stand-in.
// dotnet run --project stubs/UpdateServer -- [--root <folder>] [--port <port>]
// (defaults: VALTATIA_UPDATE_ROOT or ./updates, VALTATIA_UPDATE_PORT or 8086)
using System;
using System.Threading;

namespace Valtatia.Stubs.UpdateServer
{
	internal static class Program
	{
		private static int Main(string[] astrArgs)
		{
			string strRoot = Environment.GetEnvironmentVariable("VALTATIA_UPDATE_ROOT") ?? "updates";
			int intPort = int.TryParse(Environment.GetEnvironmentVariable("VALTATIA_UPDATE_PORT"), out int p) ? p : 8086;
			for (int i = 0; i + 1 < astrArgs.Length; i += 2)
			{
				if (astrArgs[i] == "--root") strRoot = astrArgs[i + 1];
				else if (astrArgs[i] == "--port") intPort = int.Parse(astrArgs[i + 1]);
			}
			using (var usServer = new UpdateServer(strRoot, intPort))
			{
				usServer.Start();
				Console.WriteLine("Update server on " + usServer.AndroidUrl + " serving " + usServer.Root);
				var mreStop = new ManualResetEventSlim();
				Console.CancelKeyPress += (s, e) => { e.Cancel = true; mreStop.Set(); };
				AppDomain.CurrentDomain.ProcessExit += (s, e) => mreStop.Set();
				mreStop.Wait();
			}
			return 0;
		}
	}
}
