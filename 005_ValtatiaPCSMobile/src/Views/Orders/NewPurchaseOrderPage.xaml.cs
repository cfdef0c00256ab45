/*
 * Code-behind for a Xamarin.Forms page whose view model is its BindingContext; starting a swipe on
 * an order-details grid row makes that row the view model's selected order detail.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Orders
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class NewPurchaseOrderPage : BasePage
    {
        public NewPurchaseOrderPage()
        {
            InitializeComponent();
        }

        public NewPurchaseOrderPageModel ViewModel => (NewPurchaseOrderPageModel)BindingContext;

        private void dgOrderDetails_SwipeStarted(object sender, Syncfusion.SfDataGrid.XForms.SwipeStartedEventArgs e)
        {
            try
            {
                // If the row data is not a SavedOrderDetail, the cast throws and the empty catch
                // keeps the previous selection.
                ViewModel.SelectedOrderDetail = (SavedOrderDetail)e.RowData;
            }
            catch(Exception)
            {
            }
        }
    }
}
