/*
 * Wraps the Windows point-of-service barcode scanner API as a ScannerDriver. GetDevicesAsync lists
 * local and Bluetooth scanners as DeviceInfo entries tagged MSPointOfService. OpenAsync gets the
 * scanner named by DeviceID, or the system default, then claims it, hooks its events and enables
 * it. Each decoded label then reaches OnScan. CloseAsync undoes this, disabling and disposing the
 * claim before the scanner itself.
 */
using Valtatia.Xamarin.HardwareBarcode.Drivers;
using System.Collections.Generic;
using Windows.Devices.Enumeration;
using Windows.Devices.PointOfService;
using Windows.Storage.Streams;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
    internal class PointOfServiceScannerDriver : ScannerDriver
    {
        private Windows.Devices.PointOfService.BarcodeScanner m_wbsScanner;
        private ClaimedBarcodeScanner m_cbsClaimedScanner;

        public static async System.Threading.Tasks.Task<List<DeviceInfo>> GetDevicesAsync()
        {
			var infos = new List<DeviceInfo>();

            //Scan for it
            var devices = await DeviceInformation.FindAllAsync(Windows.Devices.PointOfService.BarcodeScanner.GetDeviceSelector(PosConnectionTypes.Local | PosConnectionTypes.Bluetooth));

            //Add to list
            foreach (var device in devices)
                infos.Add(new DeviceInfo(device.Name, device.Id, DeviceType.MSPointOfService));

            return infos;
        }

        public override string DeviceID { get; set; }

        public override async System.Threading.Tasks.Task OpenAsync()
        {
            //Get the scanner
            if (string.IsNullOrEmpty(DeviceID))
                m_wbsScanner = await Windows.Devices.PointOfService.BarcodeScanner.GetDefaultAsync();
            else
                m_wbsScanner = await Windows.Devices.PointOfService.BarcodeScanner.FromIdAsync(DeviceID);

            //Connect
            if (m_wbsScanner != null)
            {
                m_cbsClaimedScanner = await m_wbsScanner.ClaimScannerAsync();
                // If the claim fails, m_wbsScanner stays set and no events are hooked; CloseAsync
                // still disposes it.
                if (m_cbsClaimedScanner == null)
                    return;

                m_cbsClaimedScanner.DataReceived += m_cbsClaimedScanner_DataReceived;
                m_cbsClaimedScanner.ReleaseDeviceRequested += m_cbsClaimedScanner_ReleaseDeviceRequested;

                // Ask the OS to decode the barcode data.
                m_cbsClaimedScanner.IsDisabledOnDataReceived = false;
                // With decoding on, ScanDataLabel holds the decoded label that the DataReceived
                // handler reads as text.
                m_cbsClaimedScanner.IsDecodeDataEnabled = true;

                //Make a claim up to get data from scanner
                await m_cbsClaimedScanner.EnableAsync();
            }
        }

        private void m_cbsClaimedScanner_DataReceived(ClaimedBarcodeScanner sender, BarcodeScannerDataReceivedEventArgs args)
        {
            //Get scanned data
            var scannedData = string.Empty;
            // The whole label buffer is read as one string, and an empty label produces no OnScan
            // call.
            using (DataReader dataReader = DataReader.FromBuffer(args.Report.ScanDataLabel))
            {
                scannedData = dataReader.ReadString(args.Report.ScanDataLabel.Length);
            }

            //Send back if good scan
            if (!string.IsNullOrEmpty(scannedData))
            {
                OnScan(scannedData, string.Empty);
            }
        }

        /// <summary>
        /// Refusing every release request keeps this claim even when another client asks for the
        /// scanner.
        /// </summary>
        private void m_cbsClaimedScanner_ReleaseDeviceRequested(object sender, ClaimedBarcodeScanner e)
        {
            // Always retain the device
            e.RetainDevice();
        }

        public override async System.Threading.Tasks.Task CloseAsync()
        {
            //If we have claimed scanner, release it
            if (m_cbsClaimedScanner != null)
            {
                //Release claim
                await m_cbsClaimedScanner.DisableAsync();

                //release resources
                m_cbsClaimedScanner.Dispose();

                //Reset object
                m_cbsClaimedScanner = null;
            }

            //Release base scanner
            if (m_wbsScanner != null)
            {
                //Release resources
                m_wbsScanner.Dispose();

                //Reset object
                m_wbsScanner = null;
            }
        }

        /// <summary>
        /// The settings are ignored and an already completed task is returned.
        /// </summary>
        public override System.Threading.Tasks.Task UpdateConfig(ScannerSettings ssSettings)
        {
            //Not supporting this driver
            return System.Threading.Tasks.Task.CompletedTask;
        }
    }
}
