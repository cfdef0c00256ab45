/*
 * Product-location scanner page that adds a "Clear All" toolbar button bound to the view model's
 * ClearCommand and hands the index of each swiped list row to that view model.
 */
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Products
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductLocationPage : BaseScannerPage
    {
        public ProductLocationPage()
        {
            InitializeComponent();
            AddToolbarItem();
        }

        private void AddToolbarItem()
        {
            ToolbarItem tblItem = new ToolbarItem();
            tblItem.Text = "Clear All";
            tblItem.IconImageSource = "Delete.png";
            tblItem.Order = ToolbarItemOrder.Primary;
            // The path is resolved against the page's BindingContext, so the view model must
            // expose a command named ClearCommand.
            tblItem.SetBinding(ToolbarItem.CommandProperty, "ClearCommand");

            this.ToolbarItems.Add(tblItem);
        }

        /// <summary>
        /// Casts on every access, so a BindingContext of another type throws here.
        /// </summary>
        public ProductLocationPageModel ViewModel => ((ProductLocationPageModel)this.BindingContext);

        private void lvItems_SwipeEnded(object sender, Syncfusion.ListView.XForms.SwipeEndedEventArgs e)
        {
            ViewModel.ItemIndex = e.ItemIndex;
        }
    }
}
