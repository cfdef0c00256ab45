/*
 * Declares what a scanner proxy offers: opening a device by type and ID, enabling, configuring,
 * listing devices, and raising BarcodeScanned on each scan.
 */
using System;

using System.Threading.Tasks;

using System.Collections.Generic;


namespace Valtatia.Xamarin.HardwareBarcode.Proxy
{
    internal interface IScannerProxy
	{
		bool EnableBluetoothDevices { get; set; }
		Task OpenAsync(DeviceType dtDeviceType, string? strDeviceID);
		Task CloseAsync();

		Task EnableAsync();
		Task DisableAsync();

		Task UpdateConfig(ScannerSettings ssSettings);

		Task<List<DeviceInfo>> GetDevicesAsync();

		event EventHandler<BarcodeScannedEventArgs> BarcodeScanned;
    }
}
