/*
 * Code-behind for a page that lists validated SMS orders. It builds the list's templates as
 * resources before the XAML loads, then passes swipe, tap, focus, cancel and weight-entry events
 * to the page model taken from the binding context.
 */
using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        public ValidateSMSOrderDetailsPage()
        {
            // the list's header and row templates, which the XAML reads as page resources
            Resources = new ResourceDictionary { { "HeaderTemplate", CreateLineHeaderTemplate() }, { "ItemTemplate", CreateValidatedOrderItemTemplate() } };
            // Runs after Resources is set, so the XAML can resolve both templates.
            this.InitializeComponent();
            this.lvValidatedOrderItems.SwipeEnded += (s, e) =>
            {
                // The page model maps the swiped row position through GetIndexOfOrder before
                // storing it.
                ViewModel.ItemIndex = ViewModel.GetIndexOfOrder(e.ItemIndex);
            };
        }

        public ValidateSMSOrderDetailsPageModel ViewModel
        {
            // The cast throws if BindingContext holds another type.
            get { return (ValidateSMSOrderDetailsPageModel)BindingContext; }
        }

        private void LvValidatedOrderItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            if (e.ItemData != null && e.ItemData is ValidateSMSOrders)
            {
                ViewModel.SelectedValidatedOrder = e.ItemData as ValidateSMSOrders;
            }
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupClose();
        }

        private void SelectEntry_Focused(object sender, FocusEventArgs e)
        {
            // Records the entry that last gained focus; a sender that is not an Entry stores null.
            ViewModel.SelectedEntry = sender as Entry;
        }

        private async void TxtWeight_Completed(object sender, EventArgs e)
        {
            Entry s = (Entry)sender;

            // A weight of zero or below leaves the barcode unchanged and shows an error alert
            // instead.
            if (s.Text.ConvertToDecimal() > 0M)
            {
                ViewModel.CurrentBarcode.ProductWeight = s.Text.ConvertToDecimal();
                s.Unfocus();
                ViewModel.IsPopup = false;
                // The popup is hidden and the entry unfocused before the barcode fix is awaited.
                await ViewModel.FixBarcodeAsync(ViewModel.CurrentBarcode);
            }
            else
            {
                await DisplayAlert("ERROR", "Invalid Weight!", "Ok");
            }

        }
    }
}
