/*
 * Keeps one shared barcode reader for the app and routes each scan to the page on top of
 * navigation. InitAsync closes any current reader and picks a device type, either from the caller
 * or from the first attached built-in reader of four supported kinds, then opens it. If no device
 * is found or setup throws, it switches the app to manual entry. OpenAsync and CloseAsync take a
 * single semaphore, and the unlocked helpers under them assume it is held. Once a reader is open,
 * each scan has one fixed character stripped and goes to the top page's binding context if that
 * context implements the listener interface.
 */
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.Xamarin.HardwareBarcode;
using System;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Helpers
{
    static class HardwareScanner
    {
        #region Variables
        /// <summary>
        /// The single reader instance, where null means closed; only OpenScannerAsync and
        /// CloseScannerAsync assign it.
        /// </summary>
        static BarcodeScanner ms_bsBarcodeScanner;
        // The menu's set-up and each page's appearance open the scanner on worker threads; one
        // open or close at a time, so no second scanner (and second scan handler) is left open.
        static readonly System.Threading.SemaphoreSlim ms_ssOpenClose = new System.Threading.SemaphoreSlim(1, 1);
        #endregion


        #region Properties

        /// <summary>
        /// True only after a reader has been opened, enabled, configured and subscribed; closing or
        /// a failed init clears it.
        /// </summary>
        public static bool HardwareScannerAvailable { get; private set; }
        /// <summary>
        /// Set when no supported device is found or init throws; nothing here sets it back to
        /// false.
        /// </summary>
        public static bool HardwareScannerRequireManual { get; private set; }
        /// <summary>
        /// InitAsync fills this in; with no value, OpenScannerAsync marks the scanner unavailable
        /// instead of opening.
        /// </summary>
        public static DeviceType? HardwareScannerDeviceType { get; set; }
        public static string HardwareScannerDeviceTypeID { get; set; }
        /// <summary>
        /// Read only inside SetSettings, so after changing this or the UPC-A option, call
        /// SetSettings to apply it to an open reader.
        /// </summary>
        public static bool HardwareScannerEnableQRCode { get; set; }
        public static bool HardwareScannerTranslateUPCAToEAN13 { get; set; }

        #endregion


        #region Methods

        /// <summary>
        /// A supplied dtType skips device discovery, and its device ID is left empty.
        /// </summary>
        public static async Task InitAsync(DeviceType? dtType = null)
        {
            try
            {
                // Closing first releases the previous reader and its scan handler before another
                // device is chosen.
                await CloseAsync();

                if (!dtType.HasValue)
                {
                    // Bluetooth readers are left out, so discovery lists only attached devices.
                    BarcodeScanner.EnableBluetoothDevices = false;

                    var dInfos = await BarcodeScanner.GetDevicesAsync();

                    dInfos.RemoveAll(dInfo => dInfo.Type != DeviceType.AxiomTC && dInfo.Type != DeviceType.DatalogicHeron &&
                                        dInfo.Type != DeviceType.ZebraTC51 &&
                                        dInfo.Type != DeviceType.Motorola);
                    // Returns without opening; availability stays false if a reader was just
                    // closed at the start.
                    if (dInfos.Count <= 0)
                    {
                        HardwareScannerRequireManual = true;

                        return;
                    }

                    HardwareScannerDeviceType = dInfos[0].Type;
                    HardwareScannerDeviceTypeID = dInfos[0].ID;
                }
                else
                {
                    HardwareScannerDeviceType = dtType.Value;
                    HardwareScannerDeviceTypeID = ""; //Default = empty string when initializing w/o DeviceInfo
                }

                await OpenAsync();
            }
            catch (Exception ex)
            {
                HardwareScannerRequireManual = true;
                HardwareScannerAvailable = false;

                await App.Database.AddLog(ex);
            }
        }
        /// <summary>
        /// Does nothing when a reader exists and is available; a reader that exists but is marked
        /// unavailable is torn down and reopened.
        /// </summary>
        public static async Task OpenAsync()
        {
            await ms_ssOpenClose.WaitAsync();
            try
            {
                // An open scanner stays open: a second open before the vendor SDK had answered the
                // first left that first reader open on the device.
                if (ms_bsBarcodeScanner == null || !HardwareScannerAvailable)
                {
                    // Disposes any leftover reader before OpenScannerAsync creates a new one.
                    await CloseScannerAsync();
                    await OpenScannerAsync();
                }
            }
            finally { ms_ssOpenClose.Release(); }
        }
        static async Task OpenScannerAsync()
        {

            if (HardwareScannerDeviceType.HasValue)
            {
                ms_bsBarcodeScanner = new BarcodeScanner();

                await ms_bsBarcodeScanner.OpenAsync(HardwareScannerDeviceType.Value, HardwareScannerDeviceTypeID);

                await ms_bsBarcodeScanner.EnableAsync();

                await SetSettings();

                // Subscribed only after open, enable and configuration succeed, and the available
                // flag is set last.
                ms_bsBarcodeScanner.BarcodeScanned += OnBarcodeScannedEvent;

                HardwareScannerAvailable = true;
            }
            else
                HardwareScannerAvailable = false;
        }
        public static async Task CloseAsync()
        {
            await ms_ssOpenClose.WaitAsync();
            try { await CloseScannerAsync(); }
            finally { ms_ssOpenClose.Release(); }
        }
        static async Task CloseScannerAsync()
        {
            if (ms_bsBarcodeScanner != null)
            {
                // Unhooked before closing so the static handler is not left attached to a disposed
                // reader.
                ms_bsBarcodeScanner.BarcodeScanned -= OnBarcodeScannedEvent;

                await ms_bsBarcodeScanner.CloseAsync();

                ms_bsBarcodeScanner.Dispose();
                ms_bsBarcodeScanner = null;

                HardwareScannerAvailable = false;
            }
        }
        /// <summary>
        /// Does nothing while closed and does not take the semaphore.
        /// </summary>
        public static async Task SetSettings()
        {
            if (ms_bsBarcodeScanner != null)
                await ms_bsBarcodeScanner.SetConfig(new ScannerSettings
                {
                    EnableQrCode = HardwareScannerEnableQRCode,
                    TryConvertUPCAToEAN13 = HardwareScannerTranslateUPCAToEAN13
                });
        }
        /// <summary>
        /// async void: callers cannot await it, and errors are only logged; the reader stays open
        /// but stops scanning until Enable.
        /// </summary>
        public static async void Disable()
        {
            try
            {
                if (ms_bsBarcodeScanner != null)
                    await ms_bsBarcodeScanner.DisableAsync();
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }
        public static async void Enable()
        {
            try
            {
                if (ms_bsBarcodeScanner != null)
                    await ms_bsBarcodeScanner.EnableAsync();
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Reports only that an instance exists, not that it opened successfully.
        /// </summary>
        public static bool CheckScanner()
        {
            return ms_bsBarcodeScanner != null;
        }

        static string ProcessBarcode(string strBarcode)
        {
            return strBarcode.Replace("�", "");
        }
        #endregion


        #region Events

        static void OnBarcodeScannedEvent(Object sender, BarcodeScannedEventArgs e)
        {
            string strBarcode = ProcessBarcode(e.Barcode);
            string strSymbology = e.Symbology;

            global::Xamarin.Forms.Page pActivePage = global::Xamarin.Forms.Application.Current.MainPage;

            // With an empty stack the scan is dropped.
            if (pActivePage.Navigation.NavigationStack.Count < 1)
                return;

            // The last stack entry is the visible page; if its BindingContext is not a listener,
            // the scan is silently discarded.
            global::Xamarin.Forms.Page pPage = pActivePage.Navigation.NavigationStack[pActivePage.Navigation.NavigationStack.Count - 1];
            IBarcodeListener pListener = pPage.BindingContext as IBarcodeListener;

            if (pListener != null)
                pListener.BarcodeScanned(strBarcode, strSymbology);
        }

        #endregion
    }
}
