/*
 * Code-behind for a page whose Syncfusion data grid selects the swiped row's saved order on the
 * page's view model when a swipe starts.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Orders
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PendingPurchaseOrderPage : BasePage
    {
        public PendingPurchaseOrderPage()
        {
            InitializeComponent();
        }

        public PendingPurchaseOrderPageModel ViewModel => (PendingPurchaseOrderPageModel)BindingContext;

        private void dgOrders_SwipeStarted(object sender, Syncfusion.SfDataGrid.XForms.SwipeStartedEventArgs e)
        {
            try
            {
                // If the binding context or row data is not the expected type, the exception is
                // swallowed and the selection stays unchanged.
                ViewModel.SelectedOrder = (SavedOrder)e.RowData;
            }
            catch (Exception) { }
        }
    }
}
