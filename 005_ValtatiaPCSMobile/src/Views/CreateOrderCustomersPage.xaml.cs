/*
 * Code-behind for a Xamarin.Forms page that passes list taps, button clicks and search bar focus
 * to the view model held in BindingContext, which must be a CreateOrderCustomersPageModel before
 * any handler runs.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CreateOrderCustomersPage : BasePage
    {
        public CreateOrderCustomersPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The cast throws if BindingContext holds another type.
        /// </summary>
        public ViewModels.CreateOrderCustomersPageModel ViewModel => (ViewModels.CreateOrderCustomersPageModel)BindingContext;

        private void LstCustomers_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            // Taps on items that are not a Company are ignored.
            if (e.ItemData is Databases.Models.Company itemData)
                ViewModel.SelectedCustomer = itemData;
        }

        private void BtnNew_Clicked(object sender, EventArgs e)
        {
            // Clears the selected order before customer selection starts.
            ViewModel.SelectedOrder = null;
            ViewModel.SelectCustomerAsync();
        }

        private void BtnCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void SearchBar_Focused(Entry sender, FocusEventArgs e)
        {
            // Records which entry has focus.
            ViewModel.SelectedEntry = sender;
        }
    }
}
