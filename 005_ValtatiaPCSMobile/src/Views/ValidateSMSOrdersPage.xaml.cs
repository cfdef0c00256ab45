/*
 * Code-behind that forwards this page's UI events to its ValidateSMSOrdersPageModel binding
 * context. When either date picker loses focus, or the Done button is clicked, it reloads and then
 * re-sorts the orders. Tapping a list row makes that order the selection and awaits the view
 * model's selection handling, and any error goes to its exception handler.
 */
using Valtatia.PCS.Mobile.ViewModels;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ValidateSMSOrdersPage : BasePage
    {
        public ValidateSMSOrdersPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts BindingContext on every access, so it throws if the context is set to a different
        /// type.
        /// </summary>
        public ValidateSMSOrdersPageModel ViewModel => (ValidateSMSOrdersPageModel)BindingContext;

        private void DatePickerPurchaseOrderStartDate_Unfocused(object sender, FocusEventArgs e)
        {
            // Loading comes before sorting so the sort applies to the freshly fetched list.
            ViewModel.GetOrders();
            ViewModel.SortOrders();
        }

        private void DatePickerPurchaseOrderEndDate_Unfocused(object sender, FocusEventArgs e)
        {
            ViewModel.GetOrders();
            ViewModel.SortOrders();
        }

        private async void LvOrders_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            try
            {
                // Only SMSOrder items are selected; other item data just has the list selection
                // cleared.
                if (e.ItemData is Databases.Models.SMSOrder)
                {
                    ViewModel.SelectedOrder = e.ItemData as Databases.Models.SMSOrder;
                    await ViewModel.SelectOrderAsync();
                }

                ((Syncfusion.ListView.XForms.SfListView)sender).SelectedItem = null;
            }
            catch (Exception ex)
            {
                // When selection fails, the list's selected item is not reset, because that step
                // is skipped.
                await ViewModel.ManageExceptions(ex, "An error has occured selecting orders!", true);
            }
        }

        private void ButDone_Clicked(object sender, EventArgs e)
        {
            // Closes the popup and then reloads and re-sorts, the same pair of calls the date
            // pickers make.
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
            // Closes the popup without reloading the orders.
            ViewModel.IsPopup = false;
        }
    }
}
