/*
 * Code-behind for a pallet menu page whose handlers mostly set flags and values on the page's view
 * model. The title comes from the customer customization setting. The new-pallet and
 * continue-pallet buttons open the same popup in different modes, and cancel clears the selection
 * and closes it. Tapping a pallet in the list or typing in an entry both fill the selected pallet
 * number. Focus handlers remember the last focused entry so that focusing the location picker can
 * unfocus it.
 */
using System;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        public PalletBuildMenuPage()
        {
            InitializeComponent();

            // Only an exact, case-sensitive match uses the title from MyDeclaration; any other
            // value gets the fixed title.
            if (AppSettings.Instance.DefaultCustomerCustomization.Equals("BMT"))
            {
                this.Title = MyDeclaration.BMTContainerTitle;
            }
            else
            {
                this.Title = "Palleting";
            }
        }

        private void ButNewPallet_Clicked(object sender, EventArgs e)
        {
            // A new pallet opens the popup without full screen and records the time of the click.
            this.ViewModel.IsFullScreen = false;
            this.ViewModel.IsPopupNewPallet = true;
            this.ViewModel.IsPopupContinuePallet = false;
            this.ViewModel.IsPopup = true;
            this.ViewModel.PalletTimestamp = DateTime.Now;
        }

        private void ButContinuePallet_Clicked(object sender, EventArgs e)
        {
            // Continuing opens the popup full screen and leaves the stored timestamp unchanged.
            this.ViewModel.IsFullScreen = true;
            this.ViewModel.IsPopupNewPallet = false;
            this.ViewModel.IsPopupContinuePallet = true;
            this.ViewModel.IsPopup = true;
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            // The location, note and pallet number are cleared before the popup closes, so the
            // next popup starts empty.
            this.ViewModel.SelectedLocation = null;
            this.ViewModel.PalletNote = null;
            this.ViewModel.SelectedPalletNo = null;
            this.ViewModel.IsPopup = false;
        }

        private void PalletItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            if (e.ItemData != null)
            {
                // Tapped items that are not a Pallet are ignored.
                if (e.ItemData is Pallet pallet)
                {
                    this.ViewModel.SelectedPalletBuild = pallet;
                    // The ID is stored as text, the same form the entry handler writes, so either
                    // input fills the same value.
                    this.ViewModel.SelectedPalletNo = pallet.PalletID.ToString();
                }
            }
        }

        private void Entry_TextChanged(object sender, TextChangedEventArgs e)
        {
            this.ViewModel.SelectedPalletNo = e.NewTextValue;
        }

        private void PkrLocation_Focused(object sender, FocusEventArgs e)
        {
            if (this.ViewModel.SelectedEntry != null)
            {
                this.ViewModel.SelectedEntry.Unfocus();
            }
        }

        private void Entry_Focused(object sender, FocusEventArgs e)
        {
            this.ViewModel.SelectedEntry = (Entry)sender;
        }

        /// <summary>
        /// BindingContext must be a PalletBuildMenuPageModel before any handler runs, or this cast
        /// throws.
        /// </summary>
        public PalletBuildMenuPageModel ViewModel => (PalletBuildMenuPageModel)this.BindingContext;
    }
}
