/*
 * Code-behind for a scanner page that hands the DataRow tapped in its product grid to the page
 * model as the selected row.
 */
using System.Data;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Products
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductConversionPage : BaseScannerPage
    {
        public ProductConversionPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts the binding context on each read, so a binding context of another type throws.
        /// </summary>
        public ProductConversionPageModel ViewModel => (ProductConversionPageModel)BindingContext;

        void dgProducts_GridTapped(object sender, Syncfusion.SfDataGrid.XForms.GridTappedEventArgs e)
        {
            // Taps whose row data is not a DataRow leave the current selection unchanged.
            var selectedRow = e.RowData as DataRow;
            if (selectedRow != null)
            {
                this.ViewModel.SelectedRow = selectedRow;
            }
        }
    }
}
