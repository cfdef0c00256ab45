using Valtatia.Xamarin.HardwareBarcode.Drivers;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Valtatia.Xamarin.HardwareBarcode.Hardware
{
	/// <summary>
	/// Represents a hardware barcode scanner
	/// </summary>
	public class HardwareScanner
	{
		#region Events

		/// <summary>
		/// Represents the hardware scanner barcode scanned event handler
		/// </summary>
		/// <param name="strBarcode">Barcode scanned</param>
		/// <param name="strSymbology">Barcode symbology</param>
		public delegate void HardwareScannerBarcodeScannedEventHandler(string strBarcode, string strSymbology);

		/// <summary>
		/// Raised when a barcode is scanned
		/// </summary>
		public static event HardwareScannerBarcodeScannedEventHandler HardwareScannerBarcodeScanned;

		#endregion Events

		#region Fields

		/// <summary>
		/// Scanner driver instance
		/// </summary>
		private static ScannerDriver ms_sdDriver = null;

		#endregion Fields

		#region Properties

		/// <summary>
		/// Gets or sets whether to enable Bluetooth scanner devices
		/// </summary>
		public static bool EnableBluetoothDevices { get; set; } = false;

		#endregion Properties

		#region Methods

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		/// <param name="dtDeviceType">Scanner device type</param>
		/// <param name="strDeviceID">Scanner device identification (i.e. Bluetooth MAC address)</param>
		public static async Task OpenAsync(DeviceType dtDeviceType, string strDeviceID)
		{
			// Only one driver exists process-wide, so the previous driver must be disabled, closed
			// and unsubscribed before it is replaced.
			if(ms_sdDriver != null)
				await CloseAsync();

			ms_sdDriver = null;
			// Onboard drivers are created only if their detection check passes. A Bluetooth driver
			// is always created, and the device ID is checked later, in its OpenAsync.
			switch(dtDeviceType)
			{
				case DeviceType.Honeywell:
					if(HoneywellScannerDriver.IsValidDevice() == true)
						ms_sdDriver = new HoneywellScannerDriver();
					break;
				case DeviceType.Datalogic:
					if(DatalogicScannerDriver.IsValidDevice() == true)
						ms_sdDriver = new DatalogicScannerDriver();
					break;
				case DeviceType.Zebra:
					if(ZebraScannerDriver.IsValidDevice() == true)
						ms_sdDriver = new ZebraScannerDriver();
					break;
				case DeviceType.ScanSKU:
					if(ScanSKU.IsValidDevice() == true)
						ms_sdDriver = new ScanSKU();
					break;
				case DeviceType.BluetoothSerial:
					ms_sdDriver = new BluetoothScannerDriver();
					break;
				case DeviceType.MSPointOfService:
					ms_sdDriver = new PointOfServiceScannerDriver();
					break;
			}
			// A failed detection check leaves the driver null, so the exception below is thrown.
			if(ms_sdDriver != null)
			{
				// The device ID must be set before OpenAsync, because the Bluetooth driver looks
				// up the bonded device by this address.
				ms_sdDriver.DeviceID = strDeviceID;
				// The driver is subscribed before opening so that no scan raised during open or
				// enable is missed.
				ms_sdDriver.BarcodeScanned += ms_sdDriver_BarcodeScanned;
				// If OpenAsync throws, the driver stays assigned and subscribed, so a later
				// OpenAsync or CloseAsync still reaches it.
				await ms_sdDriver.OpenAsync();
				await ms_sdDriver.EnableAsync();
			}
			else
				throw new Exception("Scanner device not found");
		}

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public static async Task CloseAsync()
		{
			// Order matters here: disable, close, dispose, then unsubscribe. Calling this with
			// nothing open is a no-op.
			if(ms_sdDriver != null)
			{
				await ms_sdDriver.DisableAsync();
				await ms_sdDriver.CloseAsync();
				ms_sdDriver.Dispose();
				ms_sdDriver.BarcodeScanned -= ms_sdDriver_BarcodeScanned;
				ms_sdDriver = null;
			}
		}

		/// <summary>
		/// Enables the scanner device to process barcode scans
		/// </summary>
		public static Task EnableAsync()
		{
			if(ms_sdDriver != null)
				return ms_sdDriver.EnableAsync();
			return Task.CompletedTask;
		}

		/// <summary>
		/// Disables the scanner device from processing barcode scans
		/// </summary>
		public static Task DisableAsync()
		{
			if(ms_sdDriver != null)
				return ms_sdDriver.DisableAsync();
			return Task.CompletedTask;
		}

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public static async Task UpdateConfig(ScannerSettings ssSettings)
		{
			if(ms_sdDriver != null)
				await ms_sdDriver.UpdateConfig(ssSettings);
		}

		/// <summary>
		/// Gets a list of devices attached to this device
		/// </summary>
		/// <returns>List of scanner devices attached to this device</returns>
		public static async Task<List<DeviceInfo>> GetDevicesAsync()
		{
			// Onboard scanners are listed in a fixed order. More than one can appear if several
			// detection checks pass.
			List<DeviceInfo> lstDevices = new List<DeviceInfo>();

			if(HoneywellScannerDriver.IsValidDevice() == true)
				lstDevices.Add(new DeviceInfo("Honeywell", "Honeywell", DeviceType.Honeywell));
			if(DatalogicScannerDriver.IsValidDevice() == true)
				lstDevices.Add(new DeviceInfo("DataLogic", "DataLogic", DeviceType.Datalogic));
			if(ZebraScannerDriver.IsValidDevice() == true)
				lstDevices.Add(new DeviceInfo("Zebra", "Zebra", DeviceType.Zebra));
			if(ScanSKU.IsValidDevice() == true)
				lstDevices.Add(new DeviceInfo("ScanSKU", "ScanSKU", DeviceType.ScanSKU));

			// Bonded Bluetooth devices are added only when enabled. The shared setting defaults to
			// false.
			if(EnableBluetoothDevices)
				lstDevices.AddRange(await BluetoothScannerDriver.GetBluetoothDevicesAsync());

			return lstDevices;
		}

		/// <summary>
		/// Handles the pause event from the activity
		/// </summary>
		public static void OnPause()
		{
			// Activity lifecycle calls are forwarded only while a driver is open; otherwise they
			// are ignored.
			ms_sdDriver?.OnPause();
		}

		/// <summary>
		/// Handles the resume event from the activity
		/// </summary>
		public static void OnResume()
		{
			ms_sdDriver?.OnResume();
		}

		/// <summary>
		/// Handles the destroy event from the activity
		/// </summary>
		public static void OnDestroy()
		{
			ms_sdDriver?.OnDestroy();
		}

		#endregion Methods

		#region Event Handlers

		/// <summary>
		/// Handles a barcode scanned event
		/// </summary>
		private static void ms_sdDriver_BarcodeScanned(string strBarcode, string strSymbology)
		{
			HardwareScannerBarcodeScanned?.Invoke(strBarcode, strSymbology);
		}

		#endregion Event Handlers
	}
}
