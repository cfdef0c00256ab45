// Stand-in: Honeywell's AIDC cross-platform SDK (Honeywell.AIDC.CrossPlatform): a barcode reader that
// opens when the device has Honeywell's software (shared library com.honeywell.android.honeywell_mdm),
// keeps the settings set on it, and raises BarcodeDataReady for each barcode fed to
// Android.StandIn.ScannerHardware while enabled.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.StandIn;

namespace Honeywell.AIDC.CrossPlatform
{
	public class BarcodeDataArgs : EventArgs
	{
		public BarcodeDataArgs(string strData, string strSymbologyName)
		{
			Data = strData;
			SymbologyName = strSymbologyName;
			TimeStamp = DateTime.Now;
		}

		public string Data { get; }
		public string SymbologyName { get; }
		public DateTime TimeStamp { get; }
	}

	public class BarcodeReader : IDisposable
	{
		#region Nested

		public class Result
		{
			public enum Codes { SUCCESS = 0, READER_ALREADY_OPENED = 1, DEVICE_NOT_FOUND = 2, NOT_SUPPORTED = 3, INTERNAL_ERROR = 4 }

			public Result(Codes cCode, string strMessage) { Code = cCode; Message = strMessage; }
			public Codes Code { get; }
			public string Message { get; }
		}

		/// <summary>Names of the reader's settings.</summary>
		public class BarcodeReaderSettingKeys
		{
			public string TriggerScanMode => "DEC_TRIGGER_SCAN_MODE";
			public string Code128Enabled => "DEC_CODE128_ENABLED";
			public string Code39Enabled => "DEC_CODE39_ENABLED";
			public string Ean8Enabled => "DEC_EAN8_ENABLED";
			public string Ean8CheckDigitTransmitEnabled => "DEC_EAN8_CHECK_DIGIT_TRANSMIT";
			public string Ean13Enabled => "DEC_EAN13_ENABLED";
			public string Ean13CheckDigitTransmitEnabled => "DEC_EAN13_CHECK_DIGIT_TRANSMIT";
			public string Interleaved25Enabled => "DEC_I25_ENABLED";
			public string Interleaved25MaximumLength => "DEC_I25_MAX_LENGTH";
			public string Pdf417Enabled => "DEC_PDF417_ENABLED";
			public string QrCodeEnabled => "DEC_QR_ENABLED";
			public string UpcAEnable => "DEC_UPCA_ENABLE";
			public string UpcACheckDigitTransmitEnabled => "DEC_UPCA_CHECK_DIGIT_TRANSMIT";
			public string NotificationGoodReadEnabled => "NTF_GOOD_READ_ENABLED";
			public string NotificationBadReadEnabled => "NTF_BAD_READ_ENABLED";
			public string Postal2DMode => "DEC_POSTAL_2D_MODE";
			public string RssEnabled => "DEC_RSS_14_ENABLED";
			public string RssExpandedEnabled => "DEC_RSS_EXPANDED_ENABLED";
			public string RssLimitedEnabled => "DEC_RSS_LIMITED_ENABLED";
			public string UpcATranslateEan13 => "DEC_UPCA_TRANSLATE_TO_EAN13";
		}

		public class BarcodeReaderSettingValues
		{
			public string TriggerScanMode_OneShot => "oneShot";
			public string Postal2DMode_Usps => "usps";
		}

		#endregion

		#region Fields

		private readonly Dictionary<string, object> m_dicSettings = new Dictionary<string, object>();
		private bool m_blnEnabled;
		private readonly Action<string, string> m_actReader;

		#endregion

		/// <summary>
		/// The reader name is ignored, where the SDK opens the reader it names.
		/// </summary>
		public BarcodeReader(string strReaderName)
		{
			m_actReader = OnFed;
		}

		public event EventHandler<BarcodeDataArgs> BarcodeDataReady;

		public bool IsReaderOpened { get; private set; }
		public BarcodeReaderSettingKeys SettingKeys { get; } = new BarcodeReaderSettingKeys();
		public BarcodeReaderSettingValues SettingValues { get; } = new BarcodeReaderSettingValues();

		/// <summary>The settings last set on the reader.</summary>
		public IReadOnlyDictionary<string, object> Settings => m_dicSettings;

		public Task<Result> OpenAsync()
		{
			if (IsReaderOpened)
				return Task.FromResult(new Result(Result.Codes.READER_ALREADY_OPENED, "Reader already opened"));
			if (!ScannerHardware.HasLibrary("com.honeywell.android.honeywell_mdm"))
				return Task.FromResult(new Result(Result.Codes.DEVICE_NOT_FOUND, "No Honeywell reader"));
			IsReaderOpened = true;
			ScannerHardware.Attach(m_actReader);
			return Task.FromResult(new Result(Result.Codes.SUCCESS, ""));
		}

		public Task<Result> CloseAsync()
		{
			IsReaderOpened = false;
			m_blnEnabled = false;
			ScannerHardware.Detach(m_actReader);
			return Task.FromResult(new Result(Result.Codes.SUCCESS, ""));
		}

		public Task<Result> EnableAsync(bool blnEnable)
		{
			m_blnEnabled = blnEnable && IsReaderOpened;
			return Task.FromResult(new Result(Result.Codes.SUCCESS, ""));
		}

		public Task<Result> SoftwareTriggerAsync(bool blnOn)
		{
			// Does nothing here and starts no scan, where the SDK turns the scan engine on or off;
			// a barcode arrives only when fed through ScannerHardware.
			return Task.FromResult(new Result(Result.Codes.SUCCESS, ""));
		}

		public Task<Result> SetAsync(Dictionary<string, object> dicSettings)
		{
			foreach (var kvp in dicSettings)
				m_dicSettings[kvp.Key] = kvp.Value;
			return Task.FromResult(new Result(Result.Codes.SUCCESS, ""));
		}

		/// <summary>A fed scan, decoded as the reader is set: UPC-A becomes EAN-13 when asked.</summary>
		private void OnFed(string strBarcode, string strSymbology)
		{
			if (!m_blnEnabled)
				return;
			string strName = strSymbology;
			if (ScannerHardware.Normalise(strSymbology) == "UPCA" && m_dicSettings.TryGetValue(SettingKeys.UpcATranslateEan13, out object o) && o is bool b && b && strBarcode.Length == 12)
			{
				strBarcode = "0" + strBarcode;
				strName = "EAN13";
			}
			BarcodeDataReady?.Invoke(this, new BarcodeDataArgs(strBarcode, strName));
		}

		public void Dispose()
		{
			ScannerHardware.Detach(m_actReader);
		}
	}
}
