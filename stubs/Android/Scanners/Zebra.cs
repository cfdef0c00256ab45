// Stand-in: Zebra's EMDK for Xamarin (Symbol.XamarinEMDK): the EMDK manager opens (listener.OnOpened
// on the main thread) when the device has com.symbol.emdk; its barcode manager gives one scanner that
// keeps its config and, while enabled with a read pending, turns a barcode fed to
// Android.StandIn.ScannerHardware into a Data event, then goes idle (Status event) as the hardware does.
using System;
using System.Collections.Generic;
using Android.Content;
using Android.StandIn;

namespace Symbol.XamarinEMDK
{
	/// <summary>
	/// Follows the EMDK call order: GetEMDKManager, then OnOpened, GetInstance(Barcode), GetDevice,
	/// Enable and Read. The Scanner listens to ScannerHardware from its creation until Release.
	/// Each fed barcode it takes clears the pending read, so the app must call Read again before
	/// the next barcode is delivered.
	/// </summary>
	public class EMDKResults
	{
		public enum STATUS_CODE { Success, Failure, FeatureNotSupported, EmdkNotOpened }

		public STATUS_CODE StatusCode { get; internal set; }
		public string ExtendedStatusMessage { get; internal set; }
	}

	public class EMDKManager : Java.Lang.Object
	{
		public enum FEATURE_TYPE { Barcode, Profile, Version }

		public interface IEMDKListener
		{
			void OnOpened(EMDKManager p0);
			void OnClosed();
		}

		private readonly Dictionary<FEATURE_TYPE, object> m_dicFeatures = new Dictionary<FEATURE_TYPE, object>();

		public static EMDKResults GetEMDKManager(Context ctxContext, IEMDKListener elListener)
		{
			if (!ScannerHardware.HasLibrary("com.symbol.emdk"))
				return new EMDKResults { StatusCode = EMDKResults.STATUS_CODE.Failure, ExtendedStatusMessage = "EMDK is not available on this device" };
			var emManager = new EMDKManager();
			AndroidDevice.BeginInvokeOnMainThread(() => elListener.OnOpened(emManager));
			return new EMDKResults { StatusCode = EMDKResults.STATUS_CODE.Success };
		}

		public object GetInstance(FEATURE_TYPE ftType)
		{
			if (!m_dicFeatures.TryGetValue(ftType, out object objFeature))
			{
				// Only Barcode gives an object here; Profile and Version give null in this stub,
				// whereas EMDK returns its profile and version managers.
				objFeature = ftType == FEATURE_TYPE.Barcode ? new Barcode.BarcodeManager() : null;
				m_dicFeatures[ftType] = objFeature;
			}
			return objFeature;
		}

		public void Release(FEATURE_TYPE ftType)
		{
			if (m_dicFeatures.TryGetValue(ftType, out object objFeature) && objFeature is Barcode.BarcodeManager bm)
				bm.Release();
			m_dicFeatures.Remove(ftType);
		}

		public void Release()
		{
			foreach (FEATURE_TYPE ft in new List<FEATURE_TYPE>(m_dicFeatures.Keys))
				Release(ft);
		}
	}
}

namespace Symbol.XamarinEMDK.Barcode
{
	public class ScannerException : Java.Lang.Exception
	{
		public ScannerException(string strMessage) : base(strMessage) { }
	}

	public class ScannerInfo : Java.Lang.Object
	{
		public string FriendlyName { get; set; }
	}

	public class BarcodeManager : Java.Lang.Object
	{
		public enum DeviceIdentifier { Default, InternalImager1, Bluetooth }

		private Scanner m_sScanner;

		/// <summary>
		/// A fixed single imager here, whereas on a device EMDK lists the scanners it finds.
		/// </summary>
		public IList<ScannerInfo> SupportedDevicesInfo { get; } = new List<ScannerInfo> { new ScannerInfo { FriendlyName = "2D Barcode Imager" } };

		/// <summary>
		/// The identifier is ignored: every call gives the same Scanner, whereas EMDK gives the
		/// scanner for the device asked for.
		/// </summary>
		public Scanner GetDevice(DeviceIdentifier diId) => m_sScanner ??= new Scanner();

		internal void Release()
		{
			m_sScanner?.Release();
			m_sScanner = null;
		}
	}

	public class ScanDataCollection : Java.Lang.Object
	{
		public enum LabelType
		{
			Unknown, Code39, Code128, Ean128, Datamatrix, Gs1Datamatrix, Ean13, Ean8, I2of5, Pdf417, Qrcode, Gs1Qrcode, Upca, Upce0, Upce1,
		}

		public class ScanData : Java.Lang.Object
		{
			public string Data { get; internal set; }
			public LabelType LabelType { get; internal set; }
		}

		private readonly List<ScanData> m_lstData = new List<ScanData>();

		internal ScanDataCollection(ScanData sdData) { m_lstData.Add(sdData); }

		public IList<ScanData> GetScanData() => m_lstData;
	}

	public class StatusData : Java.Lang.Object
	{
		public enum ScannerStates { Idle, Waiting, Scanning, Disabled, Error }

		public ScannerStates State { get; internal set; }
	}

	public class ScannerConfig : Java.Lang.Object
	{
		public enum SkipOnUnSupported { None, Param, All }

		public SkipOnUnSupported SkipOnUnsupported { get; set; }
		public ScanParameters ScanParams { get; } = new ScanParameters();
		public DecoderParameters DecoderParams { get; } = new DecoderParameters();

		public class ScanParameters
		{
			public bool DecodeLEDFeedback { get; set; }
		}

		public class Decoder
		{
			public bool Enabled { get; set; } = true;
		}

		public class DecoderParameters
		{
			public Decoder Code39 { get; } = new Decoder();
			public Decoder Code128 { get; } = new Decoder();
			public Decoder DataMatrix { get; } = new Decoder();
			public Decoder Ean13 { get; } = new Decoder();
			public Decoder Ean8 { get; } = new Decoder();
			public Decoder I2of5 { get; } = new Decoder();
			public Decoder Pdf417 { get; } = new Decoder();
			public Decoder QrCode { get; } = new Decoder();
			public Decoder Upca { get; } = new Decoder();
		}
	}

	public class Scanner : Java.Lang.Object
	{
		public class DataEventArgs : EventArgs
		{
			public DataEventArgs(ScanDataCollection sdcData) { P0 = sdcData; }
			public ScanDataCollection P0 { get; }
		}

		public class StatusEventArgs : EventArgs
		{
			public StatusEventArgs(StatusData sdStatus) { P0 = sdStatus; }
			public StatusData P0 { get; }
		}

		private ScannerConfig m_scConfig = new ScannerConfig();
		private readonly Action<string, string> m_actReader;

		internal Scanner()
		{
			m_actReader = OnFed;
			ScannerHardware.Attach(m_actReader);
		}

		public event EventHandler<DataEventArgs> Data;
		public event EventHandler<StatusEventArgs> Status;

		public bool IsEnabled { get; private set; }
		public bool IsReadPending { get; private set; }

		public void Enable() => IsEnabled = true;

		public void Disable()
		{
			IsEnabled = false;
			IsReadPending = false;
		}

		/// <summary>Arms the scanner for one read; only one read may be pending.</summary>
		public void Read()
		{
			if (!IsEnabled)
				throw new ScannerException("Scanner is not enabled");
			if (IsReadPending)
				throw new ScannerException("A read is already pending");
			IsReadPending = true;
		}

		public void CancelRead() => IsReadPending = false;

		public ScannerConfig GetConfig() => m_scConfig;

		public void SetConfig(ScannerConfig scConfig)
		{
			if (IsReadPending)
				throw new ScannerException("Cannot set the config while a read is pending");
			m_scConfig = scConfig;
		}

		internal void Release()
		{
			ScannerHardware.Detach(m_actReader);
			IsEnabled = false;
			IsReadPending = false;
		}

		private void OnFed(string strBarcode, string strSymbology)
		{
			if (!IsEnabled || !IsReadPending)
				return;
			ScanDataCollection.LabelType ltType = ScannerHardware.Normalise(strSymbology) == "GS1128"
				? ScanDataCollection.LabelType.Ean128
				: ScannerHardware.ToEnum(strSymbology, ScanDataCollection.LabelType.Unknown);
			IsReadPending = false;
			Data?.Invoke(this, new DataEventArgs(new ScanDataCollection(new ScanDataCollection.ScanData { Data = strBarcode, LabelType = ltType })));
			Status?.Invoke(this, new StatusEventArgs(new StatusData { State = StatusData.ScannerStates.Idle }));
		}
	}
}
