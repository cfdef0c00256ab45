/*
 * Code-behind for a stock transfer screen that connects toolbar actions, list gestures and form
 * focus events to a StockTransferPageModel taken from the binding context. Toolbar items are bound
 * by command name, so the view model must expose the named commands. Swipes on either list record
 * the row index on the view model. When a date picker loses focus, the transfer list is reloaded.
 * A tapped transfer row is shown as a read-only alert.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class StockTransferPage : BaseStockTransferPage
	{
		public StockTransferPage()
		{
			this.InitializeComponent();

            // Only one customer setup gets an extra toolbar action: "GALNETRA" adds Lookup,
            // "CyreBex" adds Re-Print, any other value adds nothing.
            if(AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                AddToolbarItem();
            else if(AppSettings.Instance.DefaultCustomerCustomization == "CyreBex")
            {
                var reprintStockTransferToolbarItem = new ToolbarItem()
                {
                    Text = "Re-Print Stock Transfer",
                    Order = ToolbarItemOrder.Secondary
                };
                reprintStockTransferToolbarItem.SetBinding(MenuItem.CommandProperty, nameof(ViewModel.RePrintStockTransferCommand));
                ToolbarItems.Add(reprintStockTransferToolbarItem);
            }

            // Both lists write to the same ItemIndex, so later swipe actions use the index from
            // whichever list was swiped last.
            lvStockTransfers.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
            };

            lvStockTransfersMM.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
            };
        }

        /// <summary>
        /// BindingContext is cast on every access, so this is null until a context is set and
        /// throws InvalidCastException if the context is another type.
        /// </summary>
        public StockTransferPageModel ViewModel
        {
            get
            {
                return ((StockTransferPageModel)BindingContext);
            }
        }

        private void AddToolbarItem()
        {
            var lookupToolbarItem = new ToolbarItem()
            {
                Text = "Lookup",
                IconImageSource = "Find64.png",
                Order = ToolbarItemOrder.Primary
            };
            // The command is found by name on the page's binding context at runtime, so renaming
            // LookupCommand breaks the button without any compile error.
            lookupToolbarItem.SetBinding(MenuItem.CommandProperty, nameof(ViewModel.LookupCommand));
            ToolbarItems.Add(lookupToolbarItem);
        }

        private void LstStockTransferList_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            // Tapped data that is not a StockTransfer record opens nothing.
            if (e.ItemData != null && e.ItemData is Databases.Models.StockTransfer)
            {
                Databases.Models.StockTransfer stock = (Databases.Models.StockTransfer)e.ItemData;

                var message = "";
                message += "Product Description: " + stock.ProductDescription + "\n\n";
                message += "Stocktake Location: " + stock.StocktakeLocation + "\n\n";
                message += "Transaction ID: " + stock.TransactionID + "\n\n";
                // The format gives day, month, two-digit year and 24-hour time; the "/" is
                // replaced by the current culture's date separator.
                message += "DateTime: " + stock.StockTransferDate.ToString("dd/MM/yy HH:mm") + "\n\n";
                message += "Qty: " + stock.StockTransferQuantity + "\n\n";
                message += "Weight: " + stock.StockTransferWeight + "\n\n";

                // The product code becomes the alert title, and the other fields go in the body
                // separated by blank lines.
                DisplayAlert(stock.ProductCode, message, "Ok");
            }
        }

        //Cancel
        private void Cancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void DtpStockTransferDate_Unfocused(object sender, FocusEventArgs e)
        {
            ViewModel.LoadStockTransferSelectList();
        }

        private void ButSerialOk_Clicked(object sender, EventArgs e)
        {
            // Sends the view model's own bound serial and pallet values back to it for processing.
            ViewModel.ProcessSerialNo(ViewModel.SerialNo, ViewModel.EnterPalletID);
        }

        private void TxtSerialNo_Focused(object sender, FocusEventArgs e)
        {
            // Stores the focused entry so that PkrLocation_Focused can unfocus it when the
            // location picker takes focus.
            ViewModel.SelectedEntry = (Entry)sender;
        }

        private void PkrLocation_Focused(object sender, FocusEventArgs e)
        {
            if (ViewModel.SelectedEntry != null)
                ViewModel.SelectedEntry.Unfocus();
        }

        private void btnAdditionalInfo_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Any exception from opening the popup is caught and ignored, so the button then
                // shows nothing.
                ViewModel.ShowPopup(StockTransferPageModel.PopUpForm.PopupAdditionalInfo);
            }
            catch (Exception) { }

        }

        private void dtpStockTransferEndDate_Unfocused(object sender, FocusEventArgs e)
        {
            // The end date picker triggers the same reload as the start date picker, so changing
            // either bound refreshes the list.
            ViewModel.LoadStockTransferSelectList();
        }

        private void dtpReprintStartDate_Unfocused(object sender, FocusEventArgs e)
        {
        }
    }
}
