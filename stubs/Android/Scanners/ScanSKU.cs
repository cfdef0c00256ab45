// Stand-in: the ScanSKU hand-held's scan service (the vendor's Android.Device.ScanDevice binding). It
// exists only when the device has the vendor's library (SharedLibraries has android.device); a barcode
// fed to Android.StandIn.ScannerHardware while the scanner is open is sent as the vendor does, as a
// "scan.rcv.message" broadcast with extras "barocode" (bytes) and "length".
using System;
using System.Text;
using Android.Content;
using Android.StandIn;

namespace Android.Device
{
	public class ScanDevice : Java.Lang.Object
	{
		private readonly Action<string, string> m_actReader;

		public ScanDevice()
		{
			if (!ScannerHardware.HasLibrary("android.device"))
				throw new Java.Lang.Exception("ScanDevice service not found");
			m_actReader = OnFed;
		}

		public bool IsScanOpened { get; private set; }
		public int IndicatorLightMode { get; set; }
		public int ScanLaserMode { get; set; }
		public int OutScanMode { get; private set; }
		public bool Beep { get; private set; }
		public bool Vibrate { get; private set; } = true;

		public bool OpenScan()
		{
			if (!IsScanOpened)
				ScannerHardware.Attach(m_actReader);
			IsScanOpened = true;
			return true;
		}

		public bool CloseScan()
		{
			ScannerHardware.Detach(m_actReader);
			IsScanOpened = false;
			return true;
		}

		public void StopScan() { }
		public void StartScan() { }
		public bool SetOutScanMode(int intMode) { OutScanMode = intMode; return true; }
		public bool SetScanBeep() { Beep = true; return true; }
		public bool SetScanUnVibrate() { Vibrate = false; return true; }

		/// <summary>Broadcast mode (0) sends the scan; other modes would type it into the focused field.</summary>
		private void OnFed(string strBarcode, string strSymbology)
		{
			if (OutScanMode != 0)
				return;
			byte[] abytBarcode = Encoding.ASCII.GetBytes(strBarcode);
			var intentScan = new Intent("scan.rcv.message");
			intentScan.PutExtra("barocode", abytBarcode);
			intentScan.PutExtra("length", abytBarcode.Length);
			AndroidDevice.SendBroadcast(intentScan);
		}
	}
}
