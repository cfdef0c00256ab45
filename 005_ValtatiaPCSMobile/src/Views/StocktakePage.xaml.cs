/*
 * Runs a stocktake scanning screen whose state all lives in the StocktakePageModel held as
 * BindingContext; the page only reads and sets its properties. The constructor builds the XAML
 * view, adds an Upload menu item bound to the model's upload command, and records the row index
 * whenever a list swipe ends. Other handlers pass the focused quantity entry to the model, close
 * the count-info popup, and keep the serial and pallet lookup switches from both being on while
 * choosing the input prompt texts.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class StocktakePage : BaseScannerPage
	{
		/// <summary>
		/// Casts BindingContext on every read, so it is null before a context is set, and the cast
		/// throws if the context is of another type.
		/// </summary>
		public StocktakePageModel ViewModel { get => (StocktakePageModel)BindingContext; }

		/// <summary>The scanned-items list, named lvItems in the code and lvItems2 in the XAML.</summary>
		private Syncfusion.ListView.XForms.SfListView lvItems => lvItems2;

		public StocktakePage ()
		{
			// Must run first: it creates lvItems2 from the XAML, and subscribing to its events
			// earlier would dereference null.
			InitializeComponent();
            AddToolbarItem();
            try
            {
                lvItems.SwipeEnded += (s, e) =>
                {
                    // Stores the swiped row's index on the model, then clears the list selection
                    // so the swiped row is not left selected.
                    ViewModel.ItemIndex = e.ItemIndex;
                    lvItems.SelectedItem = null;
                };
                lvItems2.SwipeEnded += (s, e) =>
                {
                    ViewModel.ItemIndex = e.ItemIndex;
                    lvItems2.SelectedItem = null;
                };
            }
            catch (Exception ex) { }
        }

        void AddToolbarItem()
        {
            ToolbarItem menu = new ToolbarItem
            {
                Text = "Upload",
                IconImageSource = "ReportWithNumbersUpArrow64.png",
                Order = ToolbarItemOrder.Secondary
            };
            // Binds by property name, so the command resolves against the page's BindingContext;
            // the Secondary order puts the item in the overflow menu.
            menu.SetBinding(ToolbarItem.CommandProperty, nameof(StocktakePageModel.UploadStocktakeCommand));
            ToolbarItems.Add(menu);
        }

        private void PopupStockInfo_Closed(object sender, EventArgs e)
        {
            try
            {
                var myPopup = (Syncfusion.XForms.PopupLayout.SfPopupLayout)sender;
            }
            catch (Exception ex) { }
        }
        private void popupStockInfo_Opened(object sender, EventArgs e)
        {
            try
            {
                var myPopup = (Syncfusion.XForms.PopupLayout.SfPopupLayout)sender;
            }
            catch (Exception ex) { }
        }

        void Entry_Focused(CustomSelectAllEntry sender, FocusEventArgs e)
        {
            try
            {
                // Gives the model the entry that just gained focus so it knows which field to act
                // on.
                ViewModel.SelectedEntry = sender;
            }
            catch (Exception ex) { }
        }
        private void ProductQty_Completed(object sender, EventArgs e)
        {

        }
        private void ProductWeight_Completed(object sender, EventArgs e)
        {

        }

        private void Button_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Clears the model's count-info popup flag when the button is pressed.
                ViewModel.IsPopupCountInfo = false;
            }
            catch (Exception ex) { }
        }

        private void sSerialLookUp_Toggled(object sender, ToggledEventArgs e)
        {
            try
            {
                if (ViewModel is not null)
                {
                    // Switching serial lookup on clears pallet lookup, but switching it off leaves
                    // pallet as it was. The prompts are then chosen with serial checked first,
                    // then pallet, then barcode. For example, turning serial on while pallet is on
                    // clears pallet, and the serial prompts are shown if IsSerialLookup is true.
                    if (e.Value) { ViewModel.IsPalletLookup = false; }
                    if (ViewModel.IsSerialLookup)
                    {
                        ViewModel.Hint = "Enter Serial No";
                        ViewModel.Placeholder = "Enter Serial No";
                        ViewModel.HeplerText = $"Type/Enter Serial No.";
                    }
                    else if (ViewModel.IsPalletLookup)
                    {
                        ViewModel.Hint = "Enter Pallet No";
                        ViewModel.Placeholder = $"Enter Pallet No";
                        ViewModel.HeplerText = $"Type/Enter Pallet No.";
                    }
                    else
                    {
                        ViewModel.Hint = "Enter Barcode/Product Code";
                        ViewModel.Placeholder = "Enter Barcode/Product Code";
                        ViewModel.HeplerText = $"Scan/Enter Barcode or Product Code.";
                    }
                }
            }
            catch (Exception ex) { }
        }

        private void sPalletLookUp_Toggled(object sender, ToggledEventArgs e)
        {
            try
            {
                if (ViewModel is not null)
                {
                    // Mirrors the serial handler: switching pallet on clears serial, then the same
                    // serial, pallet, barcode order picks the prompt texts.
                    if (e.Value) { ViewModel.IsSerialLookup = false; }
                    if (ViewModel.IsSerialLookup)
                    {
                        ViewModel.Hint = "Enter Serial No";
                        ViewModel.Placeholder = "Enter Serial No";
                        ViewModel.HeplerText = $"Type/Enter Serial No.";
                    }
                    else if (ViewModel.IsPalletLookup)
                    {
                        ViewModel.Hint = "Enter Pallet No";
                        ViewModel.Placeholder = $"Enter Pallet No";
                        ViewModel.HeplerText = $"Type/Enter Pallet No.";
                    }
                    else
                    {
                        ViewModel.Hint = "Enter Barcode/Product Code";
                        ViewModel.Placeholder = "Enter Barcode/Product Code";
                        ViewModel.HeplerText = $"Scan/Enter Barcode or Product Code.";
                    }
                }
            }
            catch (Exception ex) { }
        }
    }
}
