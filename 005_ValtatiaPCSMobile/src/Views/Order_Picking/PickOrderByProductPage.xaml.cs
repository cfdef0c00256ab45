/*
 * Code-behind that forwards page events to the view model held in BindingContext. Confirming the
 * popup or leaving either date picker reloads order products and then reruns the product search.
 * Search-bar events rerun only the product or order search, and tapping a product or pressing the
 * select button both call SelectOrderAsync.
 */
using System;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ItemTappedEventArgs = Syncfusion.ListView.XForms.ItemTappedEventArgs;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PickOrderByProductPage : BasePage
    {
        public PickOrderByProductPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts BindingContext on each access, so the context must already be a
        /// PickOrderByProductPageModel before any handler fires.
        /// </summary>
        public PickOrderByProductPageModel ViewModel => (PickOrderByProductPageModel)BindingContext;

        private void butAdditionalSearch_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupShow(PickOrderByProductPageModel.Popup.AdditionalInfo);
        }

        private async void butDone_Clicked(object sender, EventArgs e)
        {
            // The popup closes first, and the reload below only runs after the user confirms;
            // Cancel closes it without reloading.
            ViewModel.PopupClose();
            // GetOrderProducts is awaited before SearchProducts, so the search only starts once
            // the reload has finished.
            await ViewModel.GetOrderProducts();
            await ViewModel.SearchProducts();
        }

        private void butCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupClose();
        }

        private void lvOrders_ItemTapped(object sender, ItemTappedEventArgs e)
        {

        }

        private async void datePickerPurchaseOrderStartDate_Unfocused(object sender, FocusEventArgs e)
        {
            await ViewModel.GetOrderProducts();
            await ViewModel.SearchProducts();
        }

        private async void datePickerPurchaseOrderEndDate_Unfocused(object sender, FocusEventArgs e)
        {
            await ViewModel.GetOrderProducts();
            await ViewModel.SearchProducts();
        }

        private async void lvProducts_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            await ViewModel.SelectOrderAsync();
        }

        private async void btnSelectOrder_Clicked(object sender, EventArgs e)
        {
            await ViewModel.SelectOrderAsync();
        }

        private async void searchBar_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Fires on every text change, so each keystroke starts a new product search.
            await ViewModel.SearchProducts();
        }

        private async void searchBar_Completed(object sender, EventArgs e)
        {
            await ViewModel.SearchProducts();
        }

        private async void searchBarOrders_TextChanged(object sender, TextChangedEventArgs e)
        {
            await ViewModel.SearchOrders();
        }

        private async void searchBarOrders_Completed(object sender, EventArgs e)
        {
            await ViewModel.SearchOrders();
        }
    }
}
