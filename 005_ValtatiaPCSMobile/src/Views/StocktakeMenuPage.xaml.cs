/*
 * Code-behind for the stocktake menu: both start buttons choose a counting mode on the view model
 * and then open the location popup through IsPopupLocation, while cancel clears the chosen
 * location and closes the popup directly.
 */
using System;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StocktakeMenuPage : BasePage
    {
        public StocktakeMenuPage()
        {
            InitializeComponent();

            btnStartCounting.Clicked += btnStartCounting_Clicked;
            btnSingleStocktake.Clicked += BtnSingleStocktake_Clicked;
        }

        /// <summary>
        /// The cast throws if BindingContext holds another type.
        /// </summary>
        public StocktakeMenuPageModel ViewModel => (StocktakeMenuPageModel)BindingContext;

        void btnStartCounting_Clicked(object sender, EventArgs e)
        {
            // The mode is set before the popup flag, so it is already in place when the popup
            // opens.
            ViewModel.SingleStocktake = false;
            ViewModel.IsPopupLocation = true;
        }

        private void BtnSingleStocktake_Clicked(object sender, EventArgs e)
        {
            ViewModel.SingleStocktake = true;
            ViewModel.IsPopupLocation = true;
        }

        void btnCancel_Clicked(object sender, EventArgs e)
        {
            // Clearing the selection means a later opening starts with no location chosen.
            ViewModel.SelectedLocation = null;
            popupLocation.IsOpen = false;
        }
    }
}
