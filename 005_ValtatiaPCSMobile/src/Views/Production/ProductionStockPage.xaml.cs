/*
 * Lists production stock on a scanner page, and tapping an entry in the Syncfusion list view
 * switches that entry's selection on or off.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Syncfusion.ListView.XForms;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductionStockPage : BaseScannerPage
    {
        public ProductionStockPage()
        {
            InitializeComponent();
            InitializeContent();
        }

        public ProductionStockPageModel ViewModel
        {
            // A null BindingContext yields null, but a BindingContext of another type throws
            // InvalidCastException.
            get => (ProductionStockPageModel)BindingContext;
        }

        private void slvListItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            // Taps on anything other than a ProductionListItem are ignored.
            if (e.ItemData is ProductionStockPageModel.ProductionListItem item)
            {
                // Each tap toggles the flag, so tapping the same item twice deselects it.
                item.Selected = !item.Selected;
            }
        }
    }
}
