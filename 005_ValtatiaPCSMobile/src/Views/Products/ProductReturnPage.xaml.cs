/*
 * Code-behind for a product return page: it loads its XAML, adds a toolbar button bound by name to
 * the view model's SelectProductCommand, and passes the cancel click to the view model.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using FreshMvvm;
using Syncfusion.ListView.XForms;

namespace Valtatia.PCS.Mobile.Views.Products
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductReturnPage : BaseScannerPage
    {
        public ProductReturnPage()
        {
            InitializeComponent();
            AddToolbarItem();
        }

        private void AddToolbarItem()
        {
            ToolbarItem tbSelectProduct = new ToolbarItem
            {
                Text = "Select Product",
                IconImageSource = "Find64.png",
                Order = ToolbarItemOrder.Primary,
            };
            // The path is resolved against BindingContext, so the button has no command until a
            // context exposing SelectProductCommand is set.
            tbSelectProduct.SetBinding(ToolbarItem.CommandProperty, "SelectProductCommand");
            ToolbarItems.Add(tbSelectProduct);
        }

        #region ViewModel
        public ProductReturnPageModel ViewModel
        {
            // A BindingContext of another type makes this cast throw.
            get { return (ProductReturnPageModel)BindingContext; }
        }
        #endregion

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.PopupClose();
        }
    }
}
