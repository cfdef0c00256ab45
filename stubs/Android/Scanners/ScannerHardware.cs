// Stand-in: the hand-held's scanner hardware. A test or host feeds a barcode here (the trigger pulled
// over a label); it reaches whichever vendor SDK stand-in is open and enabled, in that vendor's own
// form (Honeywell event, Datalogic listener, Zebra EMDK data, ScanSKU broadcast, Bluetooth bytes,
// Windows POS report), so the app's driver code handles it as on a device. Which vendor's software
// the device has is a device setting (SharedLibraries, see AndroidDevice.settings).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Android.StandIn
{
	public static class ScannerHardware
	{
		private static readonly List<Action<string, string>> ms_lstReaders = new List<Action<string, string>>();

		/// <summary>Registers an open vendor reader that takes fed scans.</summary>
		internal static void Attach(Action<string, string> actReader)
		{
			lock (ms_lstReaders)
				ms_lstReaders.Add(actReader);
		}

		internal static void Detach(Action<string, string> actReader)
		{
			lock (ms_lstReaders)
				ms_lstReaders.Remove(actReader);
		}

		/// <summary>How many vendor readers are open now.</summary>
		public static int OpenReaders
		{
			get { lock (ms_lstReaders) return ms_lstReaders.Count; }
		}

		/// <summary>
		/// Scans a barcode. The symbology is a plain name (EAN13, EAN8, UPCA, CODE128, GS1_128, CODE39,
		/// DATAMATRIX, QRCODE, PDF417, I2OF5); each vendor turns it into its own code. False when no
		/// reader is open and enabled (the scan goes nowhere, as on a device).
		/// </summary>
		public static bool Feed(string strBarcode, string strSymbology)
		{
			Action<string, string>[] aactReaders;
			lock (ms_lstReaders)
				aactReaders = ms_lstReaders.ToArray();
			foreach (Action<string, string> actReader in aactReaders)
				actReader(strBarcode, strSymbology);
			return aactReaders.Length > 0;
		}

		/// <summary>Upper case, letters and digits only: "Code 128" and "CODE128" match.</summary>
		internal static string Normalise(string strName)
		{
			return new string((strName ?? "").Where(char.IsLetterOrDigit).ToArray()).ToUpperInvariant();
		}

		/// <summary>The enum member whose normalised name matches, else the fallback.</summary>
		internal static T ToEnum<T>(string strName, T tFallback) where T : struct, Enum
		{
			string strWanted = Normalise(strName);
			foreach (T tValue in Enum.GetValues<T>())
				if (Normalise(tValue.ToString()) == strWanted)
					return tValue;
			return tFallback;
		}

		/// <summary>Whether the device has a vendor's system library (device setting SharedLibraries).</summary>
		internal static bool HasLibrary(string strLibrary)
		{
			return AndroidDevice.SharedLibraries.Contains(strLibrary);
		}
	}
}
