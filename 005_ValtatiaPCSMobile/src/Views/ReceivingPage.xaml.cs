/*
 * Code-behind for the receiving page. The cancel button clears the selected purchase order and
 * hides the popup. Leaving either date picker stores its date as a search bound, reloads purchase
 * orders, then reapplies the supplier-name search, and any error goes to the view model's handler.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ReceivingPage : BasePurchaseOrderPage
    {
        /// <summary>
        /// Casts on every access, so BindingContext must be a ReceivingPageModel before any handler
        /// runs.
        /// </summary>
        public ReceivingPageModel ViewModel => (ReceivingPageModel)BindingContext;
        public ReceivingPage()
        {
            InitializeComponent();
        }

        void ButCancelPopup_Clicked(object sender, EventArgs e)
        {
            // Clearing the selection as well as the flag leaves no order chosen once the popup
            // closes.
            ViewModel.SelectedPurchaseOrder = null;
            ViewModel.IsPopup = false;
        }

        async void DatePickerPurchaseOrderStartDate_Unfocused(object sender, FocusEventArgs e)
        {
            try
            {
                DatePicker picker = sender as DatePicker;
                if(picker != null)
                {
                    ViewModel.PurchaseOrderStartDate = picker.Date;
                    // The list is reloaded with the new start date first, and the supplier-name
                    // search is applied after it.
                    ViewModel.GetPurchaseOrders();
                    ViewModel.SearchBySupplierName();
                }
            }
            catch (Exception ex)
            {
                // The catch is needed because an exception leaving an async void handler cannot be
                // caught by its caller.
                await ViewModel.ManageExceptions(ex, "An error has occured searching purchase orders!", true);
            }

        }

        async void DatePickerPurchaseOrderEndDate_Unfocused(object sender, FocusEventArgs e)
        {
            try
            {
                DatePicker picker = sender as DatePicker;
                if(picker != null)
                {
                    ViewModel.PurchaseOrderEndDate = picker.Date;
                    // Same order as the start-date handler, with the end date as the changed
                    // bound.
                    ViewModel.GetPurchaseOrders();
                    ViewModel.SearchBySupplierName();
                }
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "An error has occured searching purchase orders!", true);
            }

        }
    }
}
