using Valtatia.Xamarin.HardwareBarcode.Hardware;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

[assembly: global::Xamarin.Forms.Dependency(typeof(Valtatia.Xamarin.HardwareBarcode.Proxy.ScannerProxy))]

namespace Valtatia.Xamarin.HardwareBarcode.Proxy
{
	/// <summary>
	/// Barcode scanner proxy class
	/// </summary>
	internal class ScannerProxy : IScannerProxy
	{
		#region Events

		/// <summary>
		/// Raised when a barcode is scanned
		/// </summary>
		public event EventHandler<BarcodeScannedEventArgs> BarcodeScanned;

		#endregion Events

		#region Properties

		/// <summary>
		/// Gets or sets whether to enable Bluetooth scanner devices
		/// </summary>
		public bool EnableBluetoothDevices
		{
			// This reads and writes shared static state, so every proxy instance sees the same
			// Bluetooth setting.
			get { return HardwareScanner.EnableBluetoothDevices; }
			set { HardwareScanner.EnableBluetoothDevices = value; }
		}

		#endregion Properties

		#region Methods

		/// <summary>
		/// Creates a new instance of the barcode scanner proxy class
		/// </summary>
		public ScannerProxy()
		{
			// The handler is attached to a static event and never detached, so every ScannerProxy
			// created stays referenced and receives every scan for the life of the process.
			HardwareScanner.HardwareScannerBarcodeScanned += HardwareScanner_HardwareScannerBarcodeScanned;
		}

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		/// <param name="dtDeviceType">Scanner device type</param>
		/// <param name="strDeviceID">Scanner device identification (i.e. Bluetooth MAC address)</param>
		public async Task OpenAsync(DeviceType dtDeviceType, string strDeviceID)
		{
			// Opening a new device closes any device already open, because only one driver is held
			// at a time.
			await HardwareScanner.OpenAsync(dtDeviceType, strDeviceID);
		}

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public async Task CloseAsync()
		{
			await HardwareScanner.CloseAsync();
		}

		/// <summary>
		/// Enables the scanner device to process barcode scans
		/// </summary>
		public Task EnableAsync()
		{
			return HardwareScanner.EnableAsync();
		}

		/// <summary>
		/// Disables the scanner device from processing barcode scans
		/// </summary>
		public Task DisableAsync()
		{
			return HardwareScanner.DisableAsync();
		}

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public async Task UpdateConfig(ScannerSettings ssSettings)
		{
			// When no device is open, this completes without applying anything, so the settings
			// are not kept for a later open.
			await HardwareScanner.UpdateConfig(ssSettings);
		}

		/// <summary>
		/// Gets a list of devices attached to this device
		/// </summary>
		/// <returns>List of scanner devices attached to this device</returns>
		public Task<List<DeviceInfo>> GetDevicesAsync()
		{
			return HardwareScanner.GetDevicesAsync();
		}

		#endregion Methods

		#region Event Handlers

		/// <summary>
		/// Handles a barcode scanned event
		/// </summary>
		private void HardwareScanner_HardwareScannerBarcodeScanned(string strBarcode, string strSymbology)
		{
			// The sender is always null; subscribers get the barcode and symbology only through
			// the event arguments.
			BarcodeScanned?.Invoke(null, new BarcodeScannedEventArgs(strBarcode, strSymbology));
		}

		#endregion Event Handlers
	}
}
