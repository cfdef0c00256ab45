/*
 * Handles the order page's list taps, its Android digital barcode scanning and per-row deletion.
 * LoadCustomBarcode registers the page as listener on the worker from BarcodeFactory,
 * CreateCustomResult sends each scanned result to AddProductViaBarcode, and delete buttons pass
 * their row's OrderModel id to DeleteOrder.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.ListView.XForms;
using Valtatia.Barcoding;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CreateOrderPage : BaseScannerPage
    {
        public CreateOrderPage()
        {
            InitializeComponent();
        }

        void LstOrderDetailList_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            var lstOrderDetailList = (SfListView)sender;
            // Only OrderModel rows get past this check; any other item type is ignored.
            if (e != null && e.ItemData is OrderModel
                && (e.ItemData == null || (e.ItemData != null && !e.ItemData.GetType().Equals(typeof(MenuItem))))
                )
            {
                var orderDetailData = ((OrderModel)e.ItemData).OrderDetailList;
                // A row whose OrderDetailList is null is neither selected nor refreshed.
                if (orderDetailData != null)
                {
                    lstOrderDetailList.SelectedItem = e.ItemData;
                    ((SfListView)sender).RefreshView();
                }
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        #region Custom Barcode Scan
        public void LoadCustomBarcode()
        {
            try
            {
                // The digital scan listener is started only on Android; other platforms get no
                // setup here.
                if (Device.RuntimePlatform.Equals(Device.Android))
                {
                    hasBarcodeReader = false;
                    barcodeWorker = BarcodeFactory.Instance();
                    barcodeWorker.setListener(this);
                    barcodeWorker.startDigitalScanListener();
                }
            }
            catch (Exception ex)
            {

            }
        }

        public override void CreateCustomResult(string result)
        {
            var page = this;
            // The second argument is always passed as an empty string.
            page.AddProductViaBarcode(result, "");
        }

        private void BtnDelete_Tapped(object sender, EventArgs e)
        {
            var page = this;
            string deleteId = null;
            // The type check is exact, so a subclass of OrderModel, like a null binding context,
            // deletes nothing.
            if (((Button)sender).BindingContext != null && ((Button)sender).BindingContext.GetType().Equals(typeof(OrderModel)))
            {
                deleteId = ((OrderModel)((Button)sender).BindingContext).Id;
                page.DeleteOrder(deleteId);
            }

        }
        #endregion
    }
}
