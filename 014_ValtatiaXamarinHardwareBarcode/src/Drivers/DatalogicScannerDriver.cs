using Com.Datalogic.Decode;
using Com.Datalogic.Decode.Configuration;
using Com.Datalogic.Device.Configuration;
using Com.Datalogic.Device.Input;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	/// <summary>
	/// Represents a Datalogic onboard barcode scanner
	/// </summary>
	internal class DatalogicScannerDriver : ScannerDriver, IReadListener
	{
		#region Fields

		/// <summary>
		/// Datalogic barcode manager instance
		/// </summary>
		private BarcodeManager m_bmDecoder = null;

		#endregion Fields

		#region Properties

		/// <summary>
		/// Gets or sets the scanner device identification
		/// </summary>
		public override string DeviceID { get; set; }

		#endregion Properties

		#region Methods

		/// <summary>
		/// Gets whether this is a valid scanner device
		/// </summary>
		/// <returns>True if this is a valid device, false otherwise</returns>
		public static bool IsValidDevice()
		{
			// Detection relies only on the Datalogic shared library being present on the device.
			return DeviceDetect.DoesSharedLibraryExist("com.datalogic.device");
		}

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		public override Task OpenAsync()
		{
			//Check first barcode manager existence
			if(m_bmDecoder == null)
			{
				//Create barcode manager
				m_bmDecoder = new BarcodeManager();

				//Check barcode manager initialization
				if(m_bmDecoder.IsInitialized == false)
				{
					m_bmDecoder.Dispose();
					m_bmDecoder = null;
					throw new System.Exception("DataLogic scanner initialization failed.");
				}
				// Configuration and listener setup happen only on the first open. A decode error
				// here is swallowed, which leaves the manager open but possibly without a
				// listener.
				try
				{
					//Initially configure all symbologies to their default values
					SetConfig(new ScannerSettings());
					//Assign manager as read listener
					m_bmDecoder.AddReadListener(this);
					//Always enable the device
					EnableAsync();
				}
				catch(DecodeException)
				{
					//Decode error - ignore
				}
			}
			// All work is synchronous. The returned task is already complete.
			return Task.CompletedTask;
		}

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public override Task CloseAsync()
		{
			// Triggers are disabled before the manager is released so that no hardware key press
			// starts a scan during teardown.
			if(m_bmDecoder != null)
			{
				//Always disable the device
				DisableAsync();
				//Release barcode manager
				m_bmDecoder.Release();
				//Remove as listener
				m_bmDecoder.RemoveReadListener(this);
				//Dispose the instance
				m_bmDecoder.Dispose();
				m_bmDecoder = null;
			}
			return Task.CompletedTask;
		}

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public override Task UpdateConfig(ScannerSettings ssSettings)
		{
			//Check barcode manager instance
			if(m_bmDecoder != null)
				SetConfig(ssSettings);
			return Task.CompletedTask;
		}

		/// <summary>
		/// Enables the scanner device to process barcode scans
		/// </summary>
		public override Task EnableAsync()
		{
			// Enabling works on the physical trigger keys rather than the decoder, so it also
			// works before the manager exists.
			KeyboardManager kmKeyManager = new KeyboardManager();
			foreach(ITrigger itTrigger in kmKeyManager.AvailableTriggers)
			{
				itTrigger.SetEnabled(true);
			}
			return Task.CompletedTask;
		}

		/// <summary>
		/// Disables the scanner device from processing barcode scans
		/// </summary>
		public override Task DisableAsync()
		{
			KeyboardManager kmKeyManager = new KeyboardManager();
			foreach(ITrigger itTrigger in kmKeyManager.AvailableTriggers)
			{
				itTrigger.SetEnabled(false);
			}
			return Task.CompletedTask;
		}

		/// <summary>
		/// Handles a barcode scan
		/// </summary>
		/// <param name="decodeResult">Decoded barcode scan</param>
		public void OnRead(IDecodeResult decodeResult)
		{
			// Read callbacks arrive off the UI thread, so the event is marshalled to the main
			// thread. The symbology is the enum name, normalised in OnScan.
			Device.BeginInvokeOnMainThread(() =>
			{
				//Raise event with scanned barcode
				OnScan(decodeResult.Text, decodeResult.BarcodeID.ToString());
			});
		}

		/// <summary>
		/// Sets the scanner configuration
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		private void SetConfig(ScannerSettings ssSettings)
		{
			//Master disable/enable
			m_bmDecoder.EnableAllSymbologies(ssSettings.EnableOtherSymbologies);

			//Code39
			try { m_bmDecoder.EnableSymbology(Symbology.Code39, ssSettings.EnableCode39); }
			catch { }
			//Code128
			try { m_bmDecoder.EnableSymbology(Symbology.Code128, ssSettings.EnableCode128); }
			catch { }
			//Datamatrix
			try { m_bmDecoder.EnableSymbology(Symbology.Datamatrix, ssSettings.EnableDataMatrix); }
			catch { }
			//GS1-Datamatrix
			try { m_bmDecoder.EnableSymbology(Symbology.Gs1Datamatrix, ssSettings.EnableDataMatrix); }
			catch { }
			//EAN13
			try { m_bmDecoder.EnableSymbology(Symbology.Ean13, ssSettings.EnableEan13); }
			catch { }
			//EAN8
			try { m_bmDecoder.EnableSymbology(Symbology.Ean8, ssSettings.EnableEan8); }
			catch { }
			//I2of5
			try { m_bmDecoder.EnableSymbology(Symbology.Interleaved25, ssSettings.EnableI2of5); }
			catch { }
			//PDF-417
			try { m_bmDecoder.EnableSymbology(Symbology.Pdf417, ssSettings.EnablePdf417); }
			catch { }
			//QR-Code
			try { m_bmDecoder.EnableSymbology(Symbology.Qrcode, ssSettings.EnableQrCode); }
			catch { }
			//GS1-QR-Code
			try { m_bmDecoder.EnableSymbology(Symbology.Gs1Qrcode, ssSettings.EnableQrCode); }
			catch { }
			//UPC-A
			try { m_bmDecoder.EnableSymbology(Symbology.Upca, ssSettings.EnableUpca); }
			catch { }

			//Convert UPC-A to EAN13
			try
			{
				// Each setting is applied separately and its failures are ignored, so one
				// unsupported option does not block the rest.
				ScannerProperties spProperties = ScannerProperties.Edit(m_bmDecoder);
				// This setting is saved through ScannerProperties instead of EnableSymbology, and
				// Store writes it back to the manager.
				spProperties.UpcA.ConvertToEan13.Set(ssSettings.TryConvertUPCAToEAN13);
				spProperties.Store(m_bmDecoder, false);
			}
			catch { }
		}

		#endregion Methods
	}
}
