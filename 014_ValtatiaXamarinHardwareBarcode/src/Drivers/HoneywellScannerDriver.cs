using Honeywell.AIDC.CrossPlatform;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	/// <summary>
	/// Represents a Honeywell onboard barcode scanner
	/// </summary>
	internal class HoneywellScannerDriver : ScannerDriver
	{
		#region Fields

		/// <summary>
		/// Barcode reader instance
		/// </summary>
		private BarcodeReader m_brReader = null;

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
			//Check for Honeywell MDM shared library
			if(DeviceDetect.DoesSharedLibraryExist("com.honeywell.android.honeywell_mdm") == true)
				return true;
			//Check for Honeywell system library
			if(DeviceDetect.DoesSystemLibraryExist("vendor.honeywell.scanled") == true)
				return true;
			//Check for Honeywell barcode library
			if(DeviceDetect.FileExists("/system/lib/libDecoder.so") == true)
				return true;
			//Check for Honeywell scan-sled service
			if(DeviceDetect.IsSystemPackageInstalled("com.honeywell.scanledservice") == true)
				return true;
			// Each of several independent markers counts as a Honeywell device, because different
			// models expose different ones. The checks run in order and the first match wins.
			if(DeviceDetect.IsSystemPackageInstalled("com.honeywell.daemon") == true)
				return true;
			// No marker found means this is not a Honeywell device.
			return false;
		}

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		public override async Task OpenAsync()
		{
			//Check barcode reader instance
			if(m_brReader == null)
			{
				//Create barcode reader
				m_brReader = new BarcodeReader(null);

				//Set up event handlers
				m_brReader.BarcodeDataReady += m_brReader_BarcodeDataReady;

				//Open device
				await OpenBarcodeReader();
			}
		}

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public override async Task CloseAsync()
		{
			//Check barcode reader instance
			if(m_brReader != null)
			{
				//Disable and close the device
				await CloseBarcodeReader();

				//Remove event handlers
				m_brReader.BarcodeDataReady -= m_brReader_BarcodeDataReady;

				//Release instance
				m_brReader.Dispose();
				// Dispose happens after the handler is removed so that no data event fires into a
				// disposed reader.
				m_brReader = null;
			}
		}

		/// <summary>
		/// Enables the scanner device to process barcode scans
		/// </summary>
		public override Task EnableAsync()
		{
			// The reader is enabled only while an instance exists; otherwise this is a no-op.
			if(m_brReader != null)
				return m_brReader.EnableAsync(true);
			return Task.CompletedTask;
		}

		/// <summary>
		/// Disables the scanner device from processing barcode scans
		/// </summary>
		public override Task DisableAsync()
		{
			if(m_brReader != null)
				return m_brReader.EnableAsync(false);
			return Task.CompletedTask;
		}

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public override async Task UpdateConfig(ScannerSettings ssSettings)
		{
			// Settings are applied only while the reader is open; otherwise they are dropped, not
			// queued.
			if(m_brReader != null && m_brReader.IsReaderOpened == true)
				await SetConfig(ssSettings);
		}

		/// <summary>
		/// Opens the barcode reader
		/// </summary>
		private async Task OpenBarcodeReader()
		{
			// READER_ALREADY_OPENED is treated as success so that defaults are still applied. Any
			// other result releases the reader so that a later open tries again, with no error.
			BarcodeReader.Result openResult = await m_brReader.OpenAsync();

			if(openResult.Code == BarcodeReader.Result.Codes.SUCCESS ||
				openResult.Code == BarcodeReader.Result.Codes.READER_ALREADY_OPENED)
			{
				//Initially configure all symbologies to their default values
				await SetConfig(new ScannerSettings());
			}
			else
			{
				m_brReader.BarcodeDataReady -= m_brReader_BarcodeDataReady;
				m_brReader.Dispose();
				m_brReader = null;
			}
		}

		/// <summary>
		/// Closes the barcode reader
		/// </summary>
		public async Task CloseBarcodeReader()
		{
			//Check barcode reader instance
			if(m_brReader != null && m_brReader.IsReaderOpened == true)
			{
				//Stop any software triggered scan
				await m_brReader.SoftwareTriggerAsync(false);

				//Close the barcode reader so it can be opened again later
				await m_brReader.CloseAsync();
			}
		}

		/// <summary>
		/// Handles a barcode ready event
		/// </summary>
		private void m_brReader_BarcodeDataReady(object sender, BarcodeDataArgs e)
		{
			// Honeywell raises data events on a background thread, so OnScan is marshalled to the
			// UI thread.
			Device.BeginInvokeOnMainThread(() =>
			{
				// SymbologyName values such as "Code 128" are mapped to common names in OnScan.
				OnScan(e.Data, e.SymbologyName);
			});
		}

		/// <summary>
		/// Sets the scanner configuration
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		private async Task SetConfig(ScannerSettings ssSettings)
		{
			// Every setting failure is swallowed, so a rejected key leaves the whole dictionary
			// unapplied, with no error.
			try
			{
				//Enable and update the settings only if the reader is open
				if(m_brReader.IsReaderOpened == true)
				{
					// Check digits are always transmitted. Interleaved 2 of 5 allows up to 100
					// characters, and the scan mode is one-shot per trigger.
					Dictionary<string, object> dicSettings = new Dictionary<string, object>
					{
						{ m_brReader.SettingKeys.TriggerScanMode, m_brReader.SettingValues.TriggerScanMode_OneShot },
						{ m_brReader.SettingKeys.Code128Enabled, ssSettings.EnableCode128 },
						{ m_brReader.SettingKeys.Code39Enabled, ssSettings.EnableCode39 },
						{ m_brReader.SettingKeys.Ean8Enabled, ssSettings.EnableEan8 },
						{ m_brReader.SettingKeys.Ean8CheckDigitTransmitEnabled, true },
						{ m_brReader.SettingKeys.Ean13Enabled, ssSettings.EnableEan13 },
						{ m_brReader.SettingKeys.Ean13CheckDigitTransmitEnabled, true },
						{ m_brReader.SettingKeys.Interleaved25Enabled, ssSettings.EnableI2of5 },
						{ m_brReader.SettingKeys.Interleaved25MaximumLength, 100 },
						{ m_brReader.SettingKeys.Pdf417Enabled, ssSettings.EnablePdf417 },
						{ m_brReader.SettingKeys.QrCodeEnabled, ssSettings.EnableQrCode },
						{ m_brReader.SettingKeys.UpcAEnable, ssSettings.EnableUpca },
						{ m_brReader.SettingKeys.UpcACheckDigitTransmitEnabled, true },
						{ m_brReader.SettingKeys.NotificationGoodReadEnabled, true },
						{ m_brReader.SettingKeys.NotificationBadReadEnabled, true },
						{ m_brReader.SettingKeys.Postal2DMode, m_brReader.SettingValues.Postal2DMode_Usps },
						{ m_brReader.SettingKeys.RssEnabled, ssSettings.EnableOtherSymbologies },
						{ m_brReader.SettingKeys.RssExpandedEnabled, ssSettings.EnableOtherSymbologies },
						{ m_brReader.SettingKeys.RssLimitedEnabled, ssSettings.EnableOtherSymbologies },
						{ m_brReader.SettingKeys.UpcATranslateEan13, ssSettings.TryConvertUPCAToEAN13 }
					};

					//Enable settings
					await m_brReader.SetAsync(dicSettings);
				}
			}
			catch
			{
			}
		}

		#endregion Methods
	}
}
