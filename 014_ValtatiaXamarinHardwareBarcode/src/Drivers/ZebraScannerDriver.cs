/*
 * Runs a Zebra scanner through the EMDK. OpenAsync requests the EMDK manager, which arrives
 * through OnOpened. InitScanner then takes the default scanner, subscribes to its data and status
 * events, and starts a read unless the caller disabled scanning. OnPause and OnResume tear the
 * scanner down and rebuild it, while CloseAsync and OnClosed also release the manager.
 * OnScannerData maps each label type to a symbology name and raises OnScan on the UI thread, and
 * OnScannerStatus re-arms reading on idle. The flags _enabled, _disabledByCaller and
 * _reconfiguring decide across these paths when a read may start.
 */
using Android.Content;
using Android.Runtime;
using Symbol.XamarinEMDK;
using Symbol.XamarinEMDK.Barcode;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	internal class ZebraScannerDriver : ScannerDriver, EMDKManager.IEMDKListener
	{
		/// <summary>
		/// Kept as a copy and applied on every enable, init and reconfiguration, so settings given
		/// before the scanner exists still take effect.
		/// </summary>
		private ScannerSettings _settings = new ScannerSettings();
		public override string? DeviceID { get; set; }

		private EMDKManager? _emdkManager;
		private BarcodeManager? _barcodeManager;
		private Scanner? _scanner;
		private bool _initialized;
		private bool _enabled;
		/// <summary>
		/// True while this code cancels and restarts reads itself, so OnScannerStatus leaves reads
		/// alone in that window.
		/// </summary>
		private bool _reconfiguring;
		private bool _convertUpcAToEan13;
		/// <summary>
		/// Survives DeinitScanner, so a scanner rebuilt in OnResume stays disabled if the caller
		/// disabled it.
		/// </summary>
		private bool _disabledByCaller;

		public static bool IsValidDevice()
		{
			return DeviceDetect.DoesSharedLibraryExist("com.symbol.emdk");
		}

		public override Task OpenAsync()
		{
			EMDKResults results;
			try
			{
				// The manager itself is handed over later through OnOpened, which is where the
				// scanner gets set up.
				results = EMDKManager.GetEMDKManager(Android.App.Application.Context, this);
			}
			catch
			{
				throw new Exception(message: "Zebra scanner initialization failed.");
			}

			if (results.StatusCode != EMDKResults.STATUS_CODE.Success)
			{
				if (!string.IsNullOrEmpty(results?.ExtendedStatusMessage))
				{
					throw new Exception(message: results.ExtendedStatusMessage);
				}
				else
				{
					throw new Exception(message: "Zebra scanner initialization failed.");
				}
			}
			return Task.CompletedTask;
		}

		public override Task CloseAsync()
		{
			Destroy();
			return Task.CompletedTask;
		}

		public override Task EnableAsync()
		{
			// Cleared even when no scanner exists yet, so a later InitScanner enables it.
			_disabledByCaller = false;

			if (_scanner != null)
			{
				if (!_scanner.IsEnabled)
				{
					_scanner.Enable();
				}

				if (!_scanner.IsReadPending)
				{
					// Settings are pushed before each new read, so changes made while disabled
					// apply.
					SetConfig(_settings);
					_scanner.Read();
				}

				_enabled = true;
			}

			return Task.CompletedTask;
		}

		public override Task DisableAsync()
		{
			_enabled = false;
			_disabledByCaller = true;

			if (_scanner != null)
			{
				if (_scanner.IsReadPending)
				{
					_scanner.CancelRead();
				}

				if (_scanner.IsEnabled)
				{
					_scanner.Disable();
				}
			}

			return Task.CompletedTask;
		}

		public override Task UpdateConfig(ScannerSettings ssSettings)
		{
			_settings = ssSettings.Clone();

			// Only an active, enabled scanner is reconfigured now; otherwise the stored copy is
			// applied by the next EnableAsync or InitScanner.
			if (_initialized && _scanner != null && _enabled && _scanner.IsEnabled)
			{
				_reconfiguring = true;

				// The pending read is cancelled before SetConfig and started again after it, so
				// the next read uses the new decoders.
				if (_scanner.IsReadPending)
				{
					_scanner.CancelRead();
				}

				SetConfig(_settings);

				if(_enabled && !_scanner.IsReadPending)
				{
					_scanner.Read();
				}

				_reconfiguring = false;
			}

			return Task.CompletedTask;
		}

		public override void OnResume()
		{
			InitScanner();
		}

		public override void OnPause()
		{
			DeinitScanner();
		}

		public void OnOpened(EMDKManager emdkManager)
		{
			_emdkManager = emdkManager;
			InitScanner();
		}

		public void OnClosed()
		{
			Destroy();
		}

		private void InitScanner()
		{
			// Runs only when a manager exists and no barcode manager is held, so repeated OnResume
			// calls do not subscribe twice.
			if (_emdkManager != null && _barcodeManager == null)
			{
				try
				{
					_barcodeManager = (BarcodeManager)_emdkManager.GetInstance(EMDKManager.FEATURE_TYPE.Barcode);

					if (_barcodeManager == null)
					{
						return;
					}

					// With no supported device, _scanner stays null and the driver stays
					// uninitialized.
					if (_barcodeManager.SupportedDevicesInfo?.Count > 0)
					{
						_scanner = _barcodeManager.GetDevice(BarcodeManager.DeviceIdentifier.Default);
					}
	
					if (_scanner != null)
					{
						// Keeps OnScannerStatus from reacting while the first enable and read are
						// under way.
						_reconfiguring = true;

						_scanner.Data += OnScannerData;
						_scanner.Status += OnScannerStatus;

						if (!_disabledByCaller)
						{
							_scanner.Enable();
							SetConfig(_settings);
							_scanner.Read();
							_enabled = true;
						}

						_initialized = true;
						_reconfiguring = false;
					}
				}
				catch
				{
				}
			}
		}

		private void DeinitScanner()
		{
			if (_emdkManager != null)
			{
				if (_scanner != null)
				{
					try
					{
						_initialized = false;
						_enabled = false;

						_scanner.Data -= OnScannerData;
						_scanner.Status -= OnScannerStatus;

						if (_scanner.IsReadPending)
						{
							_scanner.CancelRead();
						}

						if (_scanner.IsEnabled)
						{
							_scanner.Disable();
						}
					}
					catch
					{
						// ignore
					}
				}

				// Releases only the barcode feature, keeping the EMDK manager for OnResume;
				// Destroy releases the whole manager.
				if (_barcodeManager != null)
				{
					_emdkManager.Release(EMDKManager.FEATURE_TYPE.Barcode);
				}
				// Cleared even if teardown threw, so InitScanner can build a new scanner.
				_barcodeManager = null;
				_scanner = null;
			}
		}

		private void Destroy()
		{
			DeinitScanner();

			if (_emdkManager != null)
			{
				_emdkManager.Release();
				_emdkManager = null;
			}
		}

		private void OnScannerData(object? sender, Scanner.DataEventArgs? e)
		{
			foreach (var scanData in e.P0.GetScanData())
			{
				string symbologyName = "";
				string barcode = scanData.Data;

				if (scanData.LabelType == ScanDataCollection.LabelType.Code39)
				{
					symbologyName = "Code39";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Code128)
				{
					symbologyName = "Code128";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Ean128)
				{
					symbologyName = "GS1-128";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Datamatrix || scanData.LabelType == ScanDataCollection.LabelType.Gs1Datamatrix)
				{
					symbologyName = "DataMatrix";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Ean13)
				{
					symbologyName = "EAN-13";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Ean8)
				{
					symbologyName = "EAN-8";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.I2of5)
				{
					symbologyName = "I2Of5";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Pdf417)
				{
					symbologyName = "PDF417";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Qrcode || scanData.LabelType == ScanDataCollection.LabelType.Gs1Qrcode)
				{
					symbologyName = "QR";
				}
				else if (scanData.LabelType == ScanDataCollection.LabelType.Upca || scanData.LabelType == ScanDataCollection.LabelType.Upce0 || scanData.LabelType == ScanDataCollection.LabelType.Upce1)
				{
					// Only 12-character data is padded, e.g. "036000291452" becomes
					// "0036000291452" reported as EAN-13; any other length is reported as UPC_A.
					if (_convertUpcAToEan13 && barcode.Length == 12)
					{
						barcode = "0" + barcode;
						symbologyName = "EAN-13";
					}
					else
					{
						symbologyName = "UPC_A";
					}
				}

				// Each item is posted to the main thread separately, so OnScan runs on the UI
				// thread once per scanned item.
				Device.BeginInvokeOnMainThread(() =>
				{
					OnScan(barcode, symbologyName);
				});
			}
		}
		
		private void OnScannerStatus(object? sender, Scanner.StatusEventArgs? e)
		{
			StatusData.ScannerStates state = e.P0.State;

			// After DisableAsync, _enabled is false, so an idle status starts nothing.
			if (_scanner != null && state == StatusData.ScannerStates.Idle && _initialized && !_reconfiguring)
			{
				try
				{
					if (!_scanner.IsEnabled && _enabled)
					{
						_scanner.Enable();
					}

					if (_scanner.IsEnabled && _enabled && !_scanner.IsReadPending)
					{
						_scanner.Read();
					}
				}
				catch (ScannerException)
				{
					// If the user pulls the trigger while we are trying to re-enable the scanner,
					// an exception will be thrown, but we don't care since the trigger pull must
					// have succeded somehow.
				}
			}
		}

		private void SetConfig(ScannerSettings ssSettings)
		{
			if (_scanner != null)
			{
				// Starts from the scanner's current config, so only the fields below change.
				var config = _scanner.GetConfig();

				config.SkipOnUnsupported = ScannerConfig.SkipOnUnSupported.None;
				config.ScanParams.DecodeLEDFeedback = true;

				config.DecoderParams.Code39.Enabled = ssSettings.EnableCode39;
				config.DecoderParams.Code128.Enabled = ssSettings.EnableCode128;
				config.DecoderParams.DataMatrix.Enabled = ssSettings.EnableDataMatrix;
				config.DecoderParams.Ean13.Enabled = ssSettings.EnableEan13;
				config.DecoderParams.Ean8.Enabled = ssSettings.EnableEan8;
				config.DecoderParams.I2of5.Enabled = ssSettings.EnableI2of5;
				config.DecoderParams.Pdf417.Enabled = ssSettings.EnablePdf417;
				config.DecoderParams.QrCode.Enabled = ssSettings.EnableQrCode;
				config.DecoderParams.Upca.Enabled = ssSettings.EnableUpca;

				_scanner.SetConfig(config);
			}

			// Set even when no scanner exists, because OnScannerData reads it on every scan.
			_convertUpcAToEan13 = ssSettings.TryConvertUPCAToEAN13;
		}
	}
}
