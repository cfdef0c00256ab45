// Stand-in host: starts the old PCS web service stand-in.
// dotnet run --project stubs/PCSWebServiceOld -- [--grades <folder>] [--port <port>]
// (defaults: ./grades, 8087)
using System;
using System.Threading;

namespace Valtatia.Stubs.PCSWebServiceOld
{
	internal static class Program
	{
		private static int Main(string[] astrArgs)
		{
			string strGrades = "grades";
			int intPort = 8087;
			for (int i = 0; i + 1 < astrArgs.Length; i += 2)
			{
				if (astrArgs[i] == "--grades") strGrades = astrArgs[i + 1];
				else if (astrArgs[i] == "--port") intPort = int.Parse(astrArgs[i + 1]);
			}
			using (var pwhHost = new PCSWebServiceHost(strGrades, intPort))
			{
				pwhHost.Start();
				Console.WriteLine("Old PCS web service on " + pwhHost.Url + " grading from " + pwhHost.Grades);
				var mreStop = new ManualResetEventSlim();
				Console.CancelKeyPress += (s, e) => { e.Cancel = true; mreStop.Set(); };
				AppDomain.CurrentDomain.ProcessExit += (s, e) => mreStop.Set();
				mreStop.Wait();
			}
			return 0;
		}
	}
}
