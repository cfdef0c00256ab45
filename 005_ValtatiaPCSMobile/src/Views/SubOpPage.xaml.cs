/*
 * Code-behind for the sub-op page that passes user actions to the SubOpPageModel held in
 * BindingContext. The constructor picks the title and optional Lookup toolbar item from the
 * customer customization, then subscribes the product-type picker and list swipe handlers. Most
 * handlers clear the view model's IsPopup flag before calling a view-model method. The serial
 * entry handlers share SelectedEntry, so focusing the location picker can unfocus the last serial
 * entry.
 */
using System;

using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Databases.Models;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Helpers;
using System.Linq;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SubOpPage : BaseScannerPage
    {
        public SubOpPage()
        {
            InitializeComponent();

            // Only the "GALNETRA" customization gets the "Production Process" title and the Lookup
            // toolbar item; any other value, including an empty one, falls through to "Sub Op".
            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                Title = "Production Process";

                AddToolbarItem();
            }
            else
            {
                Title = "Sub Op";
            }

            // A Picker reports SelectedIndex -1 when nothing is chosen, so only a real selection
            // marks the sub op as started and calls WasteBatch.
            pkrProductType.SelectedIndexChanged += (s, e) =>
            {
                if(pkrProductType.SelectedIndex >= 0)
                {
                    ViewModel.IsStartedSubOp = true;
                    ViewModel.WasteBatch();
                }
            };

            // The swiped row's index goes to the view model, and the selection is cleared so the
            // swipe does not leave the row selected.
            lvItems.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
                lvItems.SelectedItem = null;
            };
        }

        /// <summary>
        /// Only the GALNETRA branch of the constructor calls this, so other customizations have no
        /// Lookup item.
        /// </summary>
        private void AddToolbarItem()
        {
            var lookupToolbarItem = new ToolbarItem
            {
                Text = "Lookup",
                IconImageSource = "Find64.png",
                Order = ToolbarItemOrder.Primary
            };

            //The command binding of a toolbar item created in code must be set manually
            lookupToolbarItem.SetBinding(MenuItem.CommandProperty,
                                        new Binding("LookupCommand"));

            ToolbarItems.Add(lookupToolbarItem);
        }

        /// <summary>
        /// Handlers read this property, so BindingContext must already be a SubOpPageModel; another
        /// type makes the cast throw, and null fails at the first member access.
        /// </summary>
        public SubOpPageModel ViewModel => (SubOpPageModel)BindingContext;

        void ButCancel_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        void ButOk_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.IsPopup = false;

            // The popup flag is cleared before SelectPallet runs.
            ViewModel.SelectPallet();
        }

        void ButWeightOk_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.IsPopup = false;
            ViewModel.CheckWeight();
        }

        void LblSelectedDate_Unfocused(global::System.Object sender, FocusEventArgs e)
        {
            ViewModel.GetPallets();
        }

        void ButOkBatch_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        void DatePickerBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.DownloadBatches();
        }

        async void BatchNumbers_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            try
            {
                // The type check skips tapped items that are not Batch, so the cast below never
                // yields null.
                if (e.ItemData is Batch)
                {
                    ViewModel.SelectedBatch = e.ItemData as Batch;
                }
            }
            catch (Exception ex)
            {
                // Exceptions from setting SelectedBatch go to ManageExceptions, because an async
                // void handler's exceptions cannot be caught by its caller.
                await ViewModel.ManageExceptions(ex, "An error has occured selecting a batch!", true);
            }
        }

        void ButClearBatch_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.SelectedBatch = null;
            ViewModel.IsPopup = false;
        }

        void ButSerialOk_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            ViewModel.ProcessEnteredSerial();
        }

        void TxtSerialNo_Focused(global::System.Object sender, FocusEventArgs e)
        {
            // Saves the focused serial entry so the location picker can unfocus it later.
            ViewModel.SelectedEntry = (Entry)sender;
        }

        void PkrLocation_Focused(global::System.Object sender, FocusEventArgs e)
        {
            // SelectedEntry stays null until a serial entry has been focused.
            if (ViewModel.SelectedEntry != null)
                ViewModel.SelectedEntry.Unfocus();
        }
    }
}
