/*
 * Shows a camera barcode scanner while CameraScannerOn is true and hides and disarms it when
 * false; the scan and cancel buttons just flip that property. When a result arrives while armed,
 * the handler switches to the main thread. There it passes the text and format to the binding
 * context of the top page in the main page's navigation stack, if that context is an
 * IBarcodeListener. It then switches the scanner off, so each activation delivers one barcode.
 */
using System;
using Valtatia.PCS.Mobile.Interfaces;
using ZXing;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CameraScanner : StackLayout
    {
        public static readonly BindableProperty CameraScannerOnProperty =
            BindableProperty.Create("CameraScannerOn", typeof(bool), typeof(CameraScanner),
                                    false, BindingMode.OneWay, propertyChanged: CameraScannerOnPropertyChanged);

        /// <summary>
        /// Both visibility and IsScanning follow the new value, so setting CameraScannerOn is the
        /// single switch that shows and arms the scanner together.
        /// </summary>
        public static void CameraScannerOnPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            if (bindable is CameraScanner picker)
            {
                picker.IsVisible = (bool)newValue;
                picker.IsScanning = (bool)newValue;
            }
        }

        public bool CameraScannerOn
        {
            get { return (bool)GetValue(CameraScannerOnProperty); }
            set { SetValue(CameraScannerOnProperty, value); }
        }

        /// <summary>
        /// This is a plain field, not bindable; it only decides whether incoming scan results are
        /// forwarded.
        /// </summary>
        public bool IsScanning;

        public CameraScanner()
        {
            InitializeComponent();
            // The control is set to the same hidden, unarmed state by hand, because the change
            // callback does not run for the property's default false.
            this.IsVisible = false;
            IsScanning = false;

        }

        private void ZXingScannerView_OnScanResult(Result result)
        {
            // Any exception raised in the handler itself is swallowed, so a failed scan leaves the
            // control as it was.
            try
            {
                if (this.IsScanning)
                {
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        if (global::Xamarin.Forms.Application.Current.MainPage.Navigation.NavigationStack.Count >= 1)
                        {
                            // The last entry in NavigationStack is the page currently on top, so
                            // only that page's view model gets the barcode.
                            IBarcodeListener il = global::Xamarin.Forms.Application.Current.MainPage.Navigation.NavigationStack[global::Xamarin.Forms.Application.Current.MainPage.Navigation.NavigationStack.Count - 1].BindingContext as IBarcodeListener;
                            if (il != null)
                                il.BarcodeScanned(result.Text, result.BarcodeFormat.ToString());

                        }
                        this.CameraScannerOn = false;
                    });

                }

            }
            catch (Exception)
            {
                //do nothing
            }

        }

        void btnScan_Clicked(System.Object sender, System.EventArgs e)
        {
            this.CameraScannerOn = true;
        }

        void btnCancel_Clicked(System.Object sender, System.EventArgs e)
        {
            this.CameraScannerOn = false;
        }
    }
}
