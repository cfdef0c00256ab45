/*
 * Forwards page events to the bound ProductionPageModel: tapping a pallet opens a popup, OK
 * creates a transaction for the selected pallet and then closes it, Cancel just closes it, and
 * leaving the date field reloads pallets.
 */
using Syncfusion.ListView.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductionPage : BaseScannerPage
    {
        public ProductionPage()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Casts BindingContext on every access, so a context of another type throws
        /// InvalidCastException.
        /// </summary>
        public ViewModels.ProductionPageModel ViewModel => (ViewModels.ProductionPageModel)BindingContext;

        private async void ButOk_Clicked(object sender, EventArgs e)
        {
            // Awaited first, so the popup stays open until the transaction call finishes.
            await ViewModel.CreateTransaction(ViewModel.SelectedPallet);
            ViewModel.IsPopup = false;
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void LstPallets_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            ViewModel.IsPopup = true;
        }

        private async void LblSelectedDate_Unfocused(object sender, FocusEventArgs e)
        {
            await ViewModel.GetPallets();
        }

        private void PkrSelectedTareWeight_Focused(object sender, FocusEventArgs e)
        {

        }
    }
}
