// Host example for the Android head (008): starts PCS Mobile on the Android stand-in as the launcher
// would and reads the user's actions from the console (see DroidHost.cs).
//   dotnet run --project 008_ValtatiaPCSMobileDroid/host -- [--text <bundle>] [--settings <json or file>]
//                                                          [--root <device folder>] [--update-url <url>]
using System;
using System.IO;
using Android.StandIn;

namespace Valtatia.PCS.Mobile.Droid.Host
{
	public static class Program
	{
		public static int Main(string[] args)
		{
			string strText = null;
			string strSettings = null;
			string strUpdateUrl = Environment.GetEnvironmentVariable("VALTATIA_UPDATE_URL");
			for (int intArg = 0; intArg + 1 < args.Length; intArg += 2)
			{
				string strValue = args[intArg + 1];
				switch (args[intArg])
				{
					case "--text":
						// android.intent.extra.TEXT: the encrypted configuration bundle (text or a file holding it).
						strText = File.Exists(strValue) ? File.ReadAllText(strValue).Trim() : strValue;
						break;
					case "--settings":
						// BACK_UP_SETTINGS: a settings backup (JSON text or a file holding it).
						strSettings = File.Exists(strValue) ? File.ReadAllText(strValue) : strValue;
						break;
					case "--root":
						AndroidDevice.Root = Path.GetFullPath(strValue);
						break;
					case "--update-url":
						strUpdateUrl = strValue;
						break;
					default:
						Console.Error.WriteLine("unknown option " + args[intArg]);
						return 2;
				}
			}
			// The update check and the crash log upload go to this address instead of the built-in one.
			if (!string.IsNullOrEmpty(strUpdateUrl))
				Valtatia.AndroidUpdate.UpdateManager.UpdateUrlOverride = strUpdateUrl;

			AndroidDevice.UnhandledOnMainThread += ex => Console.WriteLine("unhandled: " + ex);
			Console.WriteLine("device storage: " + AndroidDevice.Root);

			var dhHost = new DroidHost();
			dhHost.Start(strText, strSettings);
			Console.WriteLine(dhHost.Happenings());
			Console.WriteLine(dhHost.DescribePage());
			Console.WriteLine("(help lists the commands)");

			while (true)
			{
				Console.Write("> ");
				string strLine = Console.ReadLine();
				if (strLine == null || strLine.Trim().Equals("quit", StringComparison.OrdinalIgnoreCase))
					break;
				string strOutput = dhHost.Execute(strLine);
				if (!string.IsNullOrEmpty(strOutput))
					Console.WriteLine(strOutput);
			}
			Android.App.Activity.Current?.Close();
			return 0;
		}
	}
}
