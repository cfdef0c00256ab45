/*
 * Code-behind that hands its data grid to the bound ProductFamilySelectionPageModel whenever the
 * page appears, so the view model can open grid cells for editing.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Products
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductFamilySelectionPage : BaseScannerPage
    {
        public ProductFamilySelectionPage()
        {
            InitializeComponent();
        }

        public ProductFamilySelectionPageModel ViewModel
        {
            get
            {
                // The cast throws if BindingContext is set to any other type.
                return (ProductFamilySelectionPageModel)this.BindingContext;
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // FocusAndEditCell uses DataGrid with no null check, so the grid has to be set before
            // that method runs.
            ViewModel.DataGrid = dgProductFamily;
        }
    }
}
