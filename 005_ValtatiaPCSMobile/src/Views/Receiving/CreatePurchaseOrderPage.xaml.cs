/*
 * Page code-behind that loads its XAML and passes each edit of the supplier-name entry to the
 * bound page model's supplier search.
 */
using System;
using FreshMvvm;
using Acr.UserDialogs;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Syncfusion.ListView.XForms;

namespace Valtatia.PCS.Mobile.Views.Receiving
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CreatePurchaseOrderPage : BasePage
    {
        public CreatePurchaseOrderPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Null whenever BindingContext is unset or holds another type.
        /// </summary>
        public CreatePurchaseOrderPageModel ViewModel => BindingContext as CreatePurchaseOrderPageModel;

        private void ESupplierName_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // The null-conditional call skips the search while no page model is bound.
                ViewModel?.SearchSuppliers(e.NewTextValue);
            }
            catch (Exception)
            {
                // Ignore errors
            }
        }
    }
}
