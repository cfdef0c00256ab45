/*
 * Code-behind for a page that lists orders by customer. Losing focus on either date picker, or
 * pressing Done in the search popup, reloads and re-sorts the orders through the view model.
 * Tapping an order either reports who holds its lock or opens it.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using System;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PickOrderByCustomerPage : BaseScannerPage
    {
        public PickOrderByCustomerPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Every handler goes through this cast, so the binding context must be this page model
        /// type.
        /// </summary>
        public PickOrderByCustomerPageModel ViewModel => (PickOrderByCustomerPageModel)BindingContext;

        private void DatePickerPurchaseOrderStartDate_Unfocused(object sender, global::Xamarin.Forms.FocusEventArgs e)
        {
            ViewModel.GetOrders();
            ViewModel.SortOrders();
        }

        private void DatePickerPurchaseOrderEndDate_Unfocused(object sender, global::Xamarin.Forms.FocusEventArgs e)
        {
            ViewModel.GetOrders();
            ViewModel.SortOrders();
        }

        private async void LvOrders_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            try
            {
                if (e.ItemData is SMSOrder smsOrders)
                {
                    ViewModel.SelectedOrder = smsOrders;                    

                    // A non-null result is the name shown as the lock holder, and a null result
                    // means the order can be opened.
                    var processBy = ViewModel.IsLocked();

                    if (processBy != null)
                    {
                        await DisplayAlert("ALERT", $"The order has been locked by {processBy}.", "Ok");
                    }
                    else
                    {
                        await ViewModel.SelectOrderAsync();
                    }
                }

                ((SfListView)sender).SelectedItem = null;
            }
            catch (Exception ex)
            {
                // The handler is async void, so exceptions are handled here rather than rethrown,
                // and the selection is then left in place.
                await ViewModel.ManageExceptions(ex, "An error has occured!", true);
            }
        }

        private void ButDone_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
            ViewModel.GetOrders();
            ViewModel.SortOrders();
        }

        private void ButAdditionalSearch_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = true;
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            // Unlike Done, this closes the popup without reloading the orders.
            ViewModel.IsPopup = false;
        }
    }
}
