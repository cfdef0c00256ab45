/*
 * Code-behind for a page used as a modal dialog that hands results back to the page that opened it
 * through TaskCompletionSource objects. The constructor keeps the popup source in a slot chosen by
 * that source's AsyncState tag. Each confirm or cancel handler checks the bound SubOpPageModel,
 * wraps a result in TransferData, completes one or more sources and pops the page through the
 * FreshMvvm navigation service. Scanner flags on the base page follow the model's EnterPalletID
 * setting.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using FreshMvvm;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Models;
using Valtatia.Common;
using Acr.UserDialogs;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.Custom_Classes;


namespace Valtatia.PCS.Mobile.Views
{
    public partial class SubOpPage : BaseScannerPage
    {
        /// <summary>
        /// Awaited by the caller for the general cancel and OK results; TrySetResult is used so a
        /// second completion does not throw.
        /// </summary>
        TaskCompletionSource<object> tcsCallBack;
        /// <summary>
        /// Which popup slot is filled depends on the AsyncState tag seen by the constructor; the
        /// other slots stay null.
        /// </summary>
        TaskCompletionSource<Object> _popSerialNo;
        TaskCompletionSource<Object> _popWeight;
        TaskCompletionSource<Object> _popLookup;
        /// <summary>
        /// Same object as BindingContext, cast once in the constructor for the OK handler.
        /// </summary>
        SubOpPageModel subOpPageModel;

        public SubOpPage(TaskCompletionSource<object> _tcs)
        {
            InitializeComponent();

            NavigationPage.SetHasNavigationBar(this, false);

            tcsCallBack = _tcs;

        }


        /// <summary>
        /// The tag is the state object given when the caller created the TaskCompletionSource, e.g.
        /// new TaskCompletionSource&lt;object&gt;("pSerialNo") fills _popSerialNo and clears the
        /// serial entry; any tag other than the two cases fills no slot.
        /// </summary>
        public SubOpPage(SubOpPageModel model, TaskCompletionSource<object> _tcs, TaskCompletionSource<Object> _popup)
            : this(_tcs)
        {
            switch (_popup.Task.AsyncState.ToString())
            {
                case "pSerialNo":
                    _popSerialNo = _popup;
                    entSerialNo.Text = "";
                    break;

                case "pLookup":
                    _popLookup = _popup;
                    break;
            }


            // Set after the switch so the cached model below is the same instance the bindings
            // use.
            BindingContext = model;

            subOpPageModel = BindingContext as SubOpPageModel;
        }

        void ButCancel_Clicked(object sender, EventArgs e)
        {
            // cancel normal clicked

            //transfer data back to the calling page
            var transferData = new TransferData()
            {
            };

            // Cancel completes the main callback with a TransferData whose DataString is never
            // set.
            tcsCallBack.TrySetResult(transferData);

            // _popSerialNo is preferred over _popLookup; when both are null the switch value is
            // null and no case matches, so only the main callback is completed.
            switch ((_popSerialNo ?? _popLookup)?.Task.AsyncState)
            {
                case "pSerialNo":
                    _popSerialNo.TrySetResult(transferData);
                    break;

                case "pLookup":
                    _popLookup.TrySetResult(transferData);
                    break;
            }

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();


        }

        /// <summary>
        /// Completes only the main callback, not any popup slot, with the text form of
        /// LookupIsSelected.
        /// </summary>
        void ButOk_Clicked(object sender, EventArgs e)
        {
            //transfer data back to the calling page
            var transferData = new TransferData()
            {
                DataString = subOpPageModel.LookupIsSelected.ToString()
            };

            tcsCallBack.TrySetResult(transferData);

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();
        }

        void LblSelectedDate_Unfocused(object sender, FocusEventArgs e)
        {
        }

        void TxtSerialNo_Focused(object sender, FocusEventArgs e)
        {

        }

        void TxtSerialNo_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Manual pallet ID entry stops the page waiting for a scan; otherwise it waits for
            // one. Sound is off in both branches, and the toggle handler below applies the same
            // rule.
            if ((this.BindingContext as SubOpPageModel).EnterPalletID)
            {
                this.ScannerSoundEnabled = false;
                this.IsCallbackWaitingForScan = false;
            }
            else
            {
                this.ScannerSoundEnabled = false;
                this.IsCallbackWaitingForScan = true;
            }
        }

        void SwtEnterPalletID_Toggled(object sender, ToggledEventArgs e)
        {
            if ((this.BindingContext as SubOpPageModel).EnterPalletID)
            {
                this.ScannerSoundEnabled = false;
                this.IsCallbackWaitingForScan = false;
            }
            else
            {
                this.ScannerSoundEnabled = false;
                this.IsCallbackWaitingForScan = true;
            }
        }

        void ButSerialOk_Clicked(object sender, EventArgs e)
        {
            string serialNo = (this.BindingContext as SubOpPageModel).SerialNo;
            bool isNonTrace = (this.BindingContext as SubOpPageModel).IsNonTraceable;
            // Traceable items need a serial number; an empty one returns without any message.
            if (!isNonTrace)
            {
                if (string.IsNullOrEmpty(serialNo)) { return; }
            }
            bool isEnterPalletID = (this.BindingContext as SubOpPageModel).EnterPalletID;

            // Runs before the empty-serial check, so the selected pallet is cleared even when
            // validation then fails.
            if (!isEnterPalletID) { (this.BindingContext as SubOpPageModel).SelectedPallet = null; }
            // Trace: non-traceable, serial "", EnterPalletID false gives an alert and focus back
            // on the entry; with EnterPalletID true an empty serial passes through as the result.
            if (string.IsNullOrEmpty(serialNo) && !isEnterPalletID)
            {
                // Not awaited, so the method returns while the alert is still open.
                DisplayAlert("", "Please select or enter pallet ID.", "OK");
                if (isNonTrace)
                {
                    entSerialNo.Focus();
                }
                return;
            }
            entSerialNo.Unfocus();
            //transfer data back to the calling page
            var transferData = new TransferData()
            {
                DataString = serialNo
            };

            _popSerialNo.TrySetResult(transferData);

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();

        }

        void ButWeightOk_Clicked(object sender, EventArgs e)
        {
            // Picker focus is dropped before the page is popped.
            pkrSelectedTareWeight.Unfocus();
            //transfer data back to the calling page
            var transferData = new TransferData()
            {
                DataString = ""
            };

            _popWeight.TrySetResult(transferData);

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();

        }

        void ButClearBatch_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            // Clears both the multi-select list and the single selection.
            batchNumbers.SelectedItems.Clear();
            batchNumbers.SelectedItem = null;
        }

        void ButOkBatch_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            //transfer data back to the calling page
            var transferData = new TransferData()
            {
                DataString = (this.BindingContext as SubOpPageModel).SelectedBatch
            };

            // The batch dialog reports through the serial slot, sending SelectedBatch as the
            // result.
            _popSerialNo.TrySetResult(transferData);

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();
        }

        void DatePickerBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            batchNumbers.SelectedItems.Clear();
            batchNumbers.SelectedItem = null;
        }

        void BatchNumbers_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            (this.BindingContext as SubOpPageModel).BatchNumber = e.ItemData as string;

            // One tap both records the batch number and confirms, reusing the OK handler.
            ButOkBatch_Clicked(sender, e);
        }

        void PkrLocation_Focused(object sender, FocusEventArgs e)
        {
            (sender as Picker).Unfocus();
            // Focusing the picker immediately drops focus and runs the serial OK path, so the
            // picker acts as a confirm control.
            ButSerialOk_Clicked(sender, e);
        }

        void BtnOkQtyWgt_Clicked(global::System.Object sender, global::System.EventArgs e)
        {
            // Rejects an empty quantity or the exact text "0"; "0.0" passes this check and is then
            // parsed by the next one.
            if (string.IsNullOrEmpty((this.BindingContext as SubOpPageModel).Qty)
                || !((this.BindingContext as SubOpPageModel).Qty.ToString() != "0"
                ))
            {
                UserDialogs.Instance.Alert("Please enter quantity", "");
                // The field's font is enlarged to 30 bold and focused to point the user at it.
                eQty.Font = Font.SystemFontOfSize(30, FontAttributes.Bold);
                eQty.Focus();
                return;
            }

            decimal decResult;
            // Text that is not a decimal, e.g. "abc", raises this alert and selects the whole
            // entry for retyping.
            if (!decimal.TryParse((this.BindingContext as SubOpPageModel).Qty, out decResult))
            {
                UserDialogs.Instance.Alert("Please enter a valid quantity", "");
                eQty.Font = Font.SystemFontOfSize(30, FontAttributes.Bold);
                eQty.Focus();
                eQty.SelectAll();
                return;
            }

            // Weight checks are skipped only when the hidden label's text is exactly "Y"; the same
            // empty, "0" and decimal rules then apply to the weight.
            if (string.IsNullOrEmpty(isAnonymous.Text) || isAnonymous.Text != "Y")
            {
                if (string.IsNullOrEmpty((this.BindingContext as SubOpPageModel).EnterWeight)
                    || !((this.BindingContext as SubOpPageModel).EnterWeight.ToString() != "0"
                    ))
                {
                    UserDialogs.Instance.Alert("Please enter weight.", "");
                    ProductWeight.Font = Font.SystemFontOfSize(30, FontAttributes.Bold);
                    ProductWeight.Focus();
                    return;
                }

                decimal decResult2;
                if (!decimal.TryParse((this.BindingContext as SubOpPageModel).EnterWeight, out decResult2))
                {
                    UserDialogs.Instance.Alert("Please enter a valid weight", "");
                    ProductWeight.Font = Font.SystemFontOfSize(30, FontAttributes.Bold);
                    ProductWeight.Focus();
                    ProductWeight.SelectAll();
                    return;
                }
            }

            eQty.Unfocus();
            ProductWeight.Unfocus();

            //transfer data back to the calling page
            var transferData = new TransferData()
            {
                DataString = ""
            };

            // The lookup source is completed only when its tag is "pLookup"; the page is popped
            // either way.
            if (_popLookup.Task.AsyncState.ToString() == "pLookup")
            {
                _popLookup.TrySetResult(transferData);
            }

            var _navigationService = FreshIOC.Container.Resolve<IFreshNavigationService>();
            _navigationService.PopPageModel();
        }
    }
}
