/*
 * Code-behind that passes page events to the bound SupplierBarcodeAssociationPageModel. List taps,
 * swipes, barcode text and supplier searches become view-model calls or property sets. The
 * hardware back button closes an open popup before it lets the page leave. The manual and camera
 * variants of the barcode and search entries are handled the same way, and the handlers wrapped in
 * try discard any exception.
 */
using System;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{

    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
        /// <summary>
        /// Casts BindingContext on every access, so a context of another type throws
        /// InvalidCastException, and a missing context makes each member access below throw.
        /// </summary>
        public SupplierBarcodeAssociationPageModel ViewModel => (SupplierBarcodeAssociationPageModel)BindingContext;

        protected override bool OnBackButtonPressed()
        {
            // Returning true marks the back press as handled. The first press only closes the
            // popup and the page stays; a later press reaches the base handler.
            if (ViewModel.IsPopup)
            {
                ViewModel.IsPopup = false;
                return true;
            }

            return base.OnBackButtonPressed();
        }

        private void LvItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
             // ItemData is the tapped row's bound object and is passed as the command parameter.
             ViewModel.ItemTappedCommand.Execute(e.ItemData);
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.IsPopup = false;
            }
            catch (Exception ex)
            {
            }
        }

        private void TxtBarcode_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Both barcode entries write this same property, so the entry edited last sets the
                // value.
                ViewModel.Barcode = e.NewTextValue;
            }
            catch (Exception ex)
            {
            }
        }

        private void TxtBarcodeCamera_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                ViewModel.Barcode = e.NewTextValue;
            }
            catch (Exception ex)
            {
            }
        }

        private void PkrSupplierNames_Focused(object sender, FocusEventArgs e)
        {

        }

        private void PkrSupplierCodes_Focused(object sender, FocusEventArgs e)
        {

        }

        private void ESearchSupplier_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // The supplier list is filtered on each search keystroke only when IsCyreBex is
                // false; in that setup the typed text does not filter here.
                if (!ViewModel.IsCyreBex)
                {
                    ViewModel.FilterSuppliers();
                }
            }
            catch (Exception ex)
            {
            }
        }

        private void ESearchSupplierCamera_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                if (!ViewModel.IsCyreBex)
                {
                    ViewModel.FilterSuppliers();
                }
            }
            catch (Exception ex)
            {
            }
        }

        private void productBarcodeList_SwipeEnded(object sender, Syncfusion.ListView.XForms.SwipeEndedEventArgs e)
        {
            try
            {
                // Stores the index of the row whose swipe ended on the view model.
                ViewModel.ItemIndex = e.ItemIndex;
            }
            catch (Exception ex)
            {
            }

        }
    }
}
