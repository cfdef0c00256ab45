/*
 * Code-behind for a purchase order detail page that passes user input from its XAML controls to a
 * PurchaseOrderDetailPageModel read from the BindingContext. Most handlers copy one value (entry
 * text, switch state, picked date) into a page model property, or show an information alert. Batch
 * selection runs through numbered popups: the batch button calls PopupShow(3), and the batch OK
 * button writes the chosen batch number and then calls PopupShow with 2 or 1. Completing a weight
 * entry fills the current barcode's weight and hands the barcode to ProcessBarcode. Every handler
 * reaches the page model through the ViewModel cast, so BindingContext must hold that type before
 * any event fires.
 */
using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        public PurchaseOrderDetailPage()
        {
            InitializeComponent();

            AddToolbarItem();

            // A swipe on either list stores the swiped row's index in ItemIndex and clears the
            // list's selection, so the swipe does not also leave the row selected.
            orderDetailItems.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
                orderDetailItems.SelectedItem = null;
            };

            orderDetailItems2.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
                orderDetailItems2.SelectedItem = null;
            };
        }

        private void AddToolbarItem()
        {
            var completeOrder = new ToolbarItem
            {
                Text = "Complete",
                IconImageSource = "ReportWithNumbersUpArrow64.png",
                Order = ToolbarItemOrder.Secondary,
            };
            // The binding path is the command property's name, resolved against the toolbar item's
            // binding context rather than set to a command object directly.
            completeOrder.SetBinding(MenuItem.CommandProperty, nameof(ViewModel.CompleteOrderCommand));
            ToolbarItems.Add(completeOrder);
        }

        /// <summary>
        /// The cast runs on every access, so a BindingContext of another type throws
        /// InvalidCastException in whichever handler touches it first.
        /// </summary>
        public PurchaseOrderDetailPageModel ViewModel => (PurchaseOrderDetailPageModel)BindingContext;

        private void OrderDetailItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            try
            {
                // ItemIndex is taken from the item's position in OrderDetailList, not from the
                // list view's own row index, and only when the tapped data is an OrderDetail.
                if (e.ItemData is OrderDetail oData)
                {
                    ViewModel.ItemIndex = ViewModel.OrderDetailList.IndexOf(oData);
                }
            }
            catch (Exception)
            {

            }
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void TxtReceivedQty_TextChanged(object sender, TextChangedEventArgs e)
        {
            ViewModel.ReceivedQty = e.NewTextValue;
        }

        private void TxtReceivedWeight_TextChanged(object sender, TextChangedEventArgs e)
        {
            ViewModel.ReceivedWeight = e.NewTextValue;
        }

        private void SwitchOverride_Toggled(object sender, ToggledEventArgs e)
        {
            ViewModel.IsOverride = e.Value;
        }

        private void AddCartonInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "By entering the value of Pieces(default 1), the Quantity and the Weight," +
                " carton(s) are added to the order.", "Ok");
        }

        private void TxtAddWeight_TextChanged(object sender, TextChangedEventArgs e)
        {
            ViewModel.AddReceivedWeight = e.NewTextValue;
        }

        /// <summary>
        /// The popup's body is built anew each time it opens; a view of a body built before loses
        /// the page model and falls back to its default (today, no text), which no user entered.
        /// </summary>
        private bool IsShown(object sender) => ((BindableObject)sender).BindingContext == ViewModel;

        /// <summary>
        /// Text changes from an earlier popup body are ignored; otherwise this entry becomes
        /// SelectedEntry before BatchNo takes the new text.
        /// </summary>
        private void TxtBatchNumber_TextChanged(Entry sender, TextChangedEventArgs e)
        {
            if (!IsShown(sender))
                return;
            ViewModel.SelectedEntry = sender;
            ViewModel.BatchNo = e.NewTextValue;
        }

        private void ButBatchSelect_Clicked(object sender, EventArgs e)
        {
            // ButOkBatch_Clicked later passes 2 or 1 back to PopupShow, depending on
            // SelectingIndividualBatch.
            ViewModel.PopupShow(3);
        }

        private void BatchInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "The Batch number assigned to transactions and cartons.", "Ok");
        }

        private void TempInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "The temperature of the order as it's received.", "Ok");
        }

        private void ProdDateInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "The Production/Pack date selected by the user.", "Ok");
        }

        private void ExpDateInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "The Expiry date selected by the user that compares to the entered or scanned expiry date.", "Ok");
        }

        private void ButOrderLock_Clicked(object sender, EventArgs e)
        {
            // The label follows the new state, for example false becomes true and the text becomes
            // "Lock".
            ViewModel.IsOrderLocked = !ViewModel.IsOrderLocked;
            ViewModel.IsOrderLockedText = ViewModel.IsOrderLocked ? "Lock" : "Clear";
        }

        private void DatePickerProdDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            // As with the batch entry, a date from a stale popup view is dropped so it cannot
            // overwrite the entered date.
            if (IsShown(sender))
                ViewModel.ProdDate = e.NewDate;
        }

        private void DatePickerExpiryDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            if (IsShown(sender))
                ViewModel.ExpDate = e.NewDate;
        }

        private async void DatePickerBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            try
            {
                // BatchDate is stored first because the query reads it back from the page model.
                // If the database call throws, BatchList keeps its previous contents and the error
                // goes to ManageExceptions.
                ViewModel.BatchDate = e.NewDate;
                ViewModel.BatchList = DBSQLBatch.GetBatchByDate(
                    MyDeclaration.SQLConnectionString, ViewModel.BatchDate);
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "An error has occured getting batches by date!", true);
            }
        }

        private void BatchNumbers_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            // Taps on data that is not a Batch leave the previous SelectedBatch in place.
            if (e.ItemData is Batch batch)
            {
                ViewModel.SelectedBatch = e.ItemData as Batch;
            }
        }

        private async void ButOkBatch_Clicked(object sender, EventArgs e)
        {
            try
            {
                // In individual mode the batch goes to OrderDetailBatchNo and PopupShow(2) is
                // called; otherwise it goes to BatchNo and PopupShow(1) is called. With no batch
                // selected, the target keeps its old number but the popup still switches.
                if (ViewModel.SelectingIndividualBatch)
                {
                    if (ViewModel.SelectedBatch != null)
                    {
                        ViewModel.OrderDetailBatchNo = ViewModel.SelectedBatch.BatchNo.ToString();
                    }
                    ViewModel.PopupShow(2);
                    return;
                }
                else
                {
                    if (ViewModel.SelectedBatch != null)
                    {
                        ViewModel.BatchNo = ViewModel.SelectedBatch.BatchNo.ToString();
                    }
                    ViewModel.PopupShow(1);
                }

            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "An error has occured selecting a batch!", true);
            }
        }

        private void EditOrderDetailTap_Tapped(object sender, EventArgs e)
        {

        }

        private async void TxtWeight_Completed(object sender, EventArgs e)
        {
            try
            {
                var control = (Entry)sender;
                // Only a converted value above zero is accepted; for example "0" or "-1.5" shows
                // the Invalid Weight alert and leaves the barcode untouched.
                if (Converters.ConvertToDecimal(control.Text) > 0)
                {
                    // The weight is set, focus released and the popup closed before ProcessBarcode
                    // is awaited, so the barcode is processed with the popup already hidden.
                    ViewModel.CurrentBarcode.ProductWeight = Converters.ConvertToDecimal(control.Text);
                    control.Unfocus();
                    this.ViewModel.IsPopup = false;
                    await ViewModel.ProcessBarcode(ViewModel.CurrentBarcode);
                }
                else
                {
                    await DisplayAlert("ERROR", "Invalid Weight!", "Ok");
                }
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "An error has occured processing weight!", true);
            }
        }

        private void SelectEntry_Focused(Entry sender, FocusEventArgs e)
        {
            try
            {
                // Focusing an entry marks it as the target entry on the page model, the same
                // property the batch text handler sets.
                this.ViewModel.SelectedEntry = sender;
            }
            catch (Exception ex)
            {
                DisplayAlert("Error", "Selected Entry Error: " + ex.Message, "OK");
            }
        }

        private void IsHalalInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Check's of the order is Halal or not.", "Ok");
        }

        private void PrintCartonInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Print several carton labels depending on the print quantity.", "Ok");
        }

        private void PrintOnScanInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Set Printing Labels with the quantity of copies.", "Ok");
        }

        private void ButOkLocation_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void InvoiceNumberInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Purchase Order Invoice Number.", "Ok");
        }

        private void ModeInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "NORMAL: Recieves Batch In/Out, CARCASS: Only Batch In.", "Ok");
        }

        private void btnCarcass_Clicked(object sender, EventArgs e)
        {
            // Each click flips between the two modes that the mode information alert describes.
            ViewModel.NormalMode = !ViewModel.NormalMode;
        }

        private void IsFrozenInforTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", 
                $"If checked all expiry offsets will be set to ({AppSettings.Instance.PurchaseOrderFrozenExpiryOffset}).", "Ok");
        }

        private void LockClearInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "LOCK: the expiry date and batch will " +
                "lock to what the user entered, CLEAR: Expiry date and batch resets each scan.", "Ok");
        }

        private void popupOrderDetails_Closed(object sender, EventArgs e)
        {
            // Closing the order details popup saves through SaveCommand only while IsPopupBatch is
            // set, passing a null command parameter.
            if (ViewModel.IsPopupBatch)
            {
                ViewModel.SaveCommand.Execute(null);
            }
        }

        private void ConditionTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Condition of order: ON = GOOD, OFF = REJECTED.", "Ok");
        }
    }
}
