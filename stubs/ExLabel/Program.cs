// Plain stand-in for the ExLabel label printing program (started by 004_ValtatiaIPManager's
// clsLabelPrinting through WScript.Shell). It prints nothing: each print job
//   ExLabel.exe /F="template" /D="data file" [/PRN="printer"] /C="copies" /P
// is appended as one tab-separated line (time, template, data file, printer, copies, label
// lines) to PrintJobs.log beside this program, or to the file EXLABEL_JOURNAL names.
using System;
using System.Collections.Generic;
using System.IO;

namespace ExLabel
{
	internal static class Program
	{
		private static int Main(string[] astrArgs)
		{
			Dictionary<string, string> dicOptions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (string strArg in astrArgs)
			{
				if (!strArg.StartsWith("/")) continue;
				int intEquals = strArg.IndexOf('=');
				string strName = intEquals < 0 ? strArg.Substring(1) : strArg.Substring(1, intEquals - 1);
				string strValue = intEquals < 0 ? "" : strArg.Substring(intEquals + 1).Trim('"');
				dicOptions[strName] = strValue;
			}

			if (!dicOptions.ContainsKey("P") || !dicOptions.TryGetValue("F", out string strTemplate) || !dicOptions.TryGetValue("D", out string strDataFile))
			{
				Console.Error.WriteLine("Usage: ExLabel /F=\"template\" /D=\"data file\" [/PRN=\"printer\"] [/C=\"copies\"] /P");
				return 1;
			}
			if (!File.Exists(strDataFile))
			{
				Console.Error.WriteLine("Data file not found: " + strDataFile);
				return 2;
			}

			dicOptions.TryGetValue("PRN", out string strPrinter);
			if (!dicOptions.TryGetValue("C", out string strCopies)) strCopies = "1";
			// The first data line holds the field names, every further line is one label.
			int intLabels = Math.Max(0, File.ReadAllLines(strDataFile).Length - 1);

			string strJournal = Environment.GetEnvironmentVariable("EXLABEL_JOURNAL");
			if (string.IsNullOrEmpty(strJournal)) strJournal = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintJobs.log");
			File.AppendAllText(strJournal, string.Join("\t", DateTime.Now.ToString("s"), strTemplate, strDataFile, strPrinter ?? "", strCopies, intLabels.ToString()) + Environment.NewLine);
			return 0;
		}
	}
}
