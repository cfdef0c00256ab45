/*
 * Code-behind for an order-picking screen that turns list swipes, taps, button clicks, entry
 * completions and picker events into calls on an OrderPickingPageModel taken from the page's
 * BindingContext. Two order-detail lists share one selection routine: the row index is checked
 * with PromptLocked, stored in ItemIndex, and that row alone is selected. Most other handlers open
 * or close numbered popups, or set a view-model field and then call the method that reads it. The
 * Complete toolbar item is built in code and bound by command name, so it works only once the
 * binding context supplies that command.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.Xamarin.HardwareBarcode;
using Syncfusion.ListView.XForms;
using System;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ItemTappedEventArgs = Syncfusion.ListView.XForms.ItemTappedEventArgs;
using SwipeEndedEventArgs = Syncfusion.ListView.XForms.SwipeEndedEventArgs;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        /// <summary>
        /// Built once in the constructor and added in OnAppearing, so repeated appearances reuse
        /// the same item.
        /// </summary>
        ToolbarItem tBarComplete;

        public OrderPickingPage()
        {
            InitializeComponent();

            // PromptLocked runs before ItemIndex is set, so when it throws, the stored index and
            // the current selection stay as they were.
            lvOrderDetailItems.SwipeEnded += (s, e) =>
            {
                try
                {
                    ViewModel.PromptLocked(e.ItemIndex);

                    ViewModel.ItemIndex = e.ItemIndex;

                    ViewModel.UnselectAll();
                    ViewModel.OrderDetailList[ViewModel.ItemIndex].Select();

                    if (ViewModel.IsMultipleOrders)
                    {
                        ViewModel.SelectMultipleOrder();
                    }

                    // The selection is kept on the model items through Select, so the list's own
                    // selected item is cleared.
                    lvOrderDetailItems.SelectedItem = null;
                }
                catch (Exception ex)
                {
                    DisplayAlert("Alert", ex.Message, "Ok");
                    // After a failure the swiped row is put back, so it does not stay open for a
                    // rejected item.
                    lvOrderDetailItems.ResetSwipe(false);
                }
            };
            
            // Same routine as the first list, with its own reset on failure.
            lvOrderDetailItems2.SwipeEnded += (s, e) =>
            {
                try
                {
                    ViewModel.PromptLocked(e.ItemIndex);
                    
                    ViewModel.ItemIndex = e.ItemIndex;

                    ViewModel.UnselectAll();
                    ViewModel.OrderDetailList[ViewModel.ItemIndex].Select();

                    if (ViewModel.IsMultipleOrders)
                    {
                        ViewModel.SelectMultipleOrder();
                    }

                    lvOrderDetailItems2.SelectedItem = null;
                }
                catch (Exception ex)
                {
                    DisplayAlert("Alert", ex.Message, "Ok");
                    lvOrderDetailItems2.ResetSwipe(false);
                }
            };

            tBarComplete = new ToolbarItem
            {
                Text = "Complete",
                IconImageSource = "ReportWithNumbersUpArrow64.png",
                Order = ToolbarItemOrder.Primary
            };
            // The command path resolves against the page's binding context, which the toolbar item
            // inherits once it is in ToolbarItems.
            tBarComplete.SetBinding(MenuItem.CommandProperty, "OrderCompleteCommand");
        }

        
        /// <summary>
        /// Each access casts BindingContext again, so an object of another type throws
        /// InvalidCastException on any handler that uses ViewModel.
        /// </summary>
        public OrderPickingPageModel ViewModel => (OrderPickingPageModel)BindingContext;

        /// <summary>
        /// Returning true consumes the back press, so with a popup open, back closes the popup and
        /// the page stays.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            if (ViewModel.IsPopup)
            {
                ViewModel.PopupClose();

                return true;
            }

            return base.OnBackButtonPressed();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (!ViewModel.IsVisionCustom)
            {
                // OnAppearing runs every time the page is shown, so the check stops the item being
                // added twice.
                if (!ToolbarItems.Contains(tBarComplete))
                {
                    ToolbarItems.Add(tBarComplete);
                }
            }
        }

        async void LvOrderDetailItems_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            try
            {
                if (e.ItemData is SMSOrderDetail orderDetail)
                {
                    // IndexOf returns -1 for an item not in OrderDetailList; then selection is
                    // skipped, but SelectMultipleOrder can still run.
                    int orderDetailIndex = ViewModel.OrderDetailList.IndexOf(orderDetail);

                    if (orderDetailIndex != -1)
                    {
                        ViewModel.PromptLocked(orderDetailIndex);

                        ViewModel.ItemIndex = orderDetailIndex;

                        ViewModel.UnselectAll();
                        ViewModel.OrderDetailList[ViewModel.ItemIndex].Select();
                    }

                    if (ViewModel.IsMultipleOrders)
                    {
                        ViewModel.SelectMultipleOrder();
                    }

                }
            }
            catch (Exception ex)
            {
                // Errors here go to ManageExceptions rather than a plain alert.
                await ViewModel.ManageExceptions(ex, "", true);
            }
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupClose();
        }

        void FreshCountInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Fresh Count.", "Ok");
        }

        void FrozenCountInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Frozen Count.", "Ok");
        }

        void HookCountInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Hook Count.", "Ok");
        }

        async void ButProductBackOrderSelectDate_Clicked(object sender, EventArgs e)
        {
            // An exception thrown here is shown as an alert, and the handler stops.
            try
            {
                ViewModel.PromptLocked(ViewModel.ItemIndex);
            }
            catch (Exception ex)
            {
                await DisplayAlert("Alert", ex.Message, "Ok");
                return;
            }

            // The prompt names the product at the current ItemIndex; Yes opens popup 4 and No
            // closes any popup.
            if (await DisplayAlert("Alert", "Are you sure you wish to delay this product (" + ViewModel.OrderDetailList[ViewModel.ItemIndex].ProductCode + ")?", "Yes", "No"))
            {
                ViewModel.PopupShow(4);
            }
            else
            {
                ViewModel.PopupClose();
            }
        }

        void TxtCount_Completed(object sender, EventArgs e)
        {
            ViewModel.SetCartonCounts((Entry)sender);
        }

        void TxtPickedWeight_Completed(object sender, EventArgs e)
        {
        }

        void TxtPickedQty_Completed(object sender, EventArgs e)
        {
        }

        void SelectEntry_Focused(object sender, FocusEventArgs e)
        {
            ViewModel.SelectedEntry = (Entry)sender;
        }

        async void TxtWeight_Completed(object sender, EventArgs e)
        {
            var entry = (Entry)sender;
            // Only a weight above zero is accepted. For example, "2.5" becomes the barcode weight,
            // while "0" or "-1" gives the error alert.
            if (Converters.ConvertToDecimal(entry.Text) > Decimal.Zero)
            {
                // The weight is set before FixBarcodeAsync, so that call works on the edited
                // barcode.
                ViewModel.CurrentBarcode.ProductWeight = Converters.ConvertToDecimal(entry.Text);

                entry.Unfocus();

                ViewModel.IsPopup = false;

                await ViewModel.FixBarcodeAsync(ViewModel.CurrentBarcode);
            }
            else
            {
                await DisplayAlert("ERROR", "Invalid Weight!", "Ok");
            }
        }

        void TxtNote_Completed(object sender, EventArgs e)
        {
            var entry = (Entry)sender;

            // The popup flag is cleared directly instead of through PopupClose.
            ViewModel.AddItemNote();

            ViewModel.IsPopup = false;
        }

        void LvOrderDetailItems_Loaded(object sender, ListViewLoadedEventArgs e)
        {
            // Only the first list is handed to the view model.
            ViewModel.ListView = lvOrderDetailItems;
        }

        void ButOkPrintQty_Clicked(object sender, EventArgs e)
        {
            ViewModel.PrintCustomerOnly();

            ViewModel.PopupClose();
        }

        private void ButRemove_Clicked(object sender, EventArgs e)
        {
            try
            {
                // The entered serial goes into both the serial and the external serial fields.
                ProductBarcodeEntity barcode = new ProductBarcodeEntity
                {
                    ProductSerialNo = ViewModel.RemoveSerialNo,
                    ProductExternalSerialNo = ViewModel.RemoveSerialNo,
                };

                ViewModel.RemoveCartonAsync(barcode);

            }
            catch (Exception ex)
            {
                DisplayAlert("ERROR", ex.Message, "Ok");
            }
        }

        private void ButRemoveCancel_Clicked(object sender, EventArgs e)
        {
            // Removal state is cleared before the popup closes, so the next removal starts empty.
            ViewModel.RemoveSerialNo = "";
            ViewModel.IsRemoving = false;

            ViewModel.PopupClose();
        }

        private void ButRemovePallet_Clicked(object sender, EventArgs e)
        {
            ViewModel.RemovePalletAsync(ViewModel.RemovePalletNo);
        }

        private void ButRemovePalletCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.RemovePalletNo = "";
            ViewModel.IsRemovingPallets = false;

            ViewModel.PopupClose();
        }

        private void BtnPrintProduction_Clicked(object sender, EventArgs e)
        {
            ViewModel.PrintProductionRequestLabel();
        }

        private void ButCartonWhole_Clicked(object sender, EventArgs e)
        {
            // ScanLogCode is set first because SelectCustomerLabel runs right after and sees the
            // new code.
            ViewModel.ScanLogCode = "CARTONWHOLE";
            ViewModel.SelectCustomerLabel();
        }

        private void ButCartonMixed_Clicked(object sender, EventArgs e)
        {
            ViewModel.ScanLogCode = "CARTONMIXED";
            ViewModel.SelectCustomerLabel();
        }

        private void PkrLocation_Focused(object sender, FocusEventArgs e)
        {
            // SelectedEntry is the entry last recorded by SelectEntry_Focused; when the picker
            // takes focus, that entry loses it.
            if (ViewModel.SelectedEntry != null)
            {
                ViewModel.SelectedEntry.Unfocus();
            }
        }

        private void IbtnSerial_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupShow(11);
        }

        private async void btnSelectBatch_Clicked(object sender, EventArgs e)
        {
            // The batch data is refreshed before popup 13 opens, so the popup shows current
            // results.
            await ViewModel.RefreshBatch();

            ViewModel.PopupShow(13);
        }

        private async void datePickerBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            // BatchDate is stored before the refresh, so the refresh uses the newly picked date.
            ViewModel.BatchDate = e.NewDate;

            await ViewModel.RefreshBatch();
        }

        private void butOkBatch_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupShow(3);
        }

        private void slvAttachments_SwipeEnded(object sender, SwipeEndedEventArgs e)
        {
            // The cast throws when the swiped item is not an Attachments.
            ViewModel.SelectedAttachment = (Attachments)e.ItemData;
        }

        private void ibtnPhoto_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupShow(14);
        }

        private void butCartonCountsOk_Clicked(object sender, EventArgs e)
        {
            // Applies counts to the entry last recorded by SelectEntry_Focused, which is null
            // until some entry has had focus.
            ViewModel.SetCartonCounts(ViewModel.SelectedEntry);
        }
    }
}
