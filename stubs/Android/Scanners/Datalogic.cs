// Stand-in: Datalogic's Android SDK (Com.Datalogic.*): a barcode manager that initialises when the
// device has Datalogic's library (com.datalogic.device), keeps the symbologies enabled on it, and
// passes each barcode fed to Android.StandIn.ScannerHardware to its read listeners while a trigger is
// enabled.
using System;
using System.Collections.Generic;
using Android.StandIn;

namespace Com.Datalogic.Decode
{
	public enum BarcodeID
	{
		Unknown, Code39, Code128, Gs1_128, Datamatrix, Gs1Datamatrix, Ean13, Ean8, Interleaved25, Pdf417, Qrcode, Gs1Qrcode, Upca,
	}

	public enum Symbology
	{
		Code39, Code128, Gs1_128, Datamatrix, Gs1Datamatrix, Ean13, Ean8, Interleaved25, Pdf417, Qrcode, Gs1Qrcode, Upca,
	}

	public interface IDecodeResult
	{
		string Text { get; }
		BarcodeID BarcodeID { get; }
	}

	public interface IReadListener
	{
		void OnRead(IDecodeResult decodeResult);
	}

	public class DecodeException : Java.Lang.Exception
	{
		public DecodeException(string strMessage) : base(strMessage) { }
	}

	public class BarcodeManager : Java.Lang.Object
	{
		private readonly List<IReadListener> m_lstListeners = new List<IReadListener>();
		private readonly HashSet<Symbology> m_hsEnabled = new HashSet<Symbology>();
		private readonly Action<string, string> m_actReader;

		public BarcodeManager()
		{
			IsInitialized = ScannerHardware.HasLibrary("com.datalogic.device");
			m_actReader = OnFed;
			if (IsInitialized)
				ScannerHardware.Attach(m_actReader);
		}

		public bool IsInitialized { get; private set; }
		internal bool ConvertUpcAToEan13 { get; set; }

		public void AddReadListener(IReadListener irlListener) => m_lstListeners.Add(irlListener);
		public void RemoveReadListener(IReadListener irlListener) => m_lstListeners.Remove(irlListener);

		public void Release()
		{
			ScannerHardware.Detach(m_actReader);
			IsInitialized = false;
		}

		public void EnableAllSymbologies(bool blnEnable)
		{
			foreach (Symbology s in Enum.GetValues<Symbology>())
				EnableSymbology(s, blnEnable);
		}

		public void EnableSymbology(Symbology sSymbology, bool blnEnable)
		{
			if (blnEnable)
				m_hsEnabled.Add(sSymbology);
			else
				m_hsEnabled.Remove(sSymbology);
		}

		private void OnFed(string strBarcode, string strSymbology)
		{
			if (!Com.Datalogic.Device.Input.KeyboardManager.TriggersEnabled)
				return;
			BarcodeID biId = ScannerHardware.ToEnum(strSymbology, BarcodeID.Unknown);
			if (Enum.TryParse(biId.ToString(), out Symbology sSymbology) && !m_hsEnabled.Contains(sSymbology))
				return;
			if (biId == BarcodeID.Upca && ConvertUpcAToEan13 && strBarcode.Length == 12)
			{
				strBarcode = "0" + strBarcode;
				biId = BarcodeID.Ean13;
			}
			var drResult = new DecodeResult(strBarcode, biId);
			foreach (IReadListener irlListener in m_lstListeners.ToArray())
				irlListener.OnRead(drResult);
		}

		private class DecodeResult : IDecodeResult
		{
			public DecodeResult(string strText, BarcodeID biId) { Text = strText; BarcodeID = biId; }
			public string Text { get; }
			public BarcodeID BarcodeID { get; }
		}
	}
}

namespace Com.Datalogic.Decode.Configuration
{
	public class BooleanProperty
	{
		public bool Value { get; private set; }
		public void Set(bool blnValue) => Value = blnValue;
	}

	public class UpcAProperties
	{
		public BooleanProperty ConvertToEan13 { get; } = new BooleanProperty();
	}

	public class ScannerProperties
	{
		public UpcAProperties UpcA { get; } = new UpcAProperties();

		public static ScannerProperties Edit(BarcodeManager bmManager)
		{
			// Only the UPC-A to EAN-13 setting is read back from the manager, where the SDK's Edit
			// loads every scanner property.
			var spProperties = new ScannerProperties();
			spProperties.UpcA.ConvertToEan13.Set(bmManager.ConvertUpcAToEan13);
			return spProperties;
		}

		public int Store(BarcodeManager bmManager, bool blnSave)
		{
			// The blnSave argument is ignored, so the value lives only on this manager, where the
			// SDK can also save it to last across a reboot; 0 is always returned.
			bmManager.ConvertUpcAToEan13 = UpcA.ConvertToEan13.Value;
			return 0;
		}
	}
}

namespace Com.Datalogic.Device.Configuration
{
	/// <summary>Device configuration namespace of the SDK (nothing from it is called).</summary>
	internal static class ConfigurationNamespace { }
}

namespace Com.Datalogic.Device.Input
{
	public interface ITrigger
	{
		bool SetEnabled(bool blnEnabled);
	}

	/// <summary>The scan keys; a scan is read only while they are enabled.</summary>
	public class KeyboardManager : Java.Lang.Object
	{
		internal static bool TriggersEnabled { get; private set; }

		public IList<ITrigger> AvailableTriggers { get; } = new List<ITrigger> { new Trigger() };

		private class Trigger : ITrigger
		{
			public bool SetEnabled(bool blnEnabled)
			{
				TriggersEnabled = blnEnabled;
				return true;
			}
		}
	}
}
