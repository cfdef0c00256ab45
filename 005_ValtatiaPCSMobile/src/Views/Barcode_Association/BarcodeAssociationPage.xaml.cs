/*
 * Code-behind for a scanner page that builds its XAML-defined controls and exposes its binding
 * context typed as the barcode association page model.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.Xamarin.HardwareBarcode;
using Syncfusion.XForms.Buttons;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Barcode_Association
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BarcodeAssociationPage : BaseScannerPage
    {
        public BarcodeAssociationPage()
        {
            // Loads the compiled XAML, so the declared controls exist only after this call.
            InitializeComponent();
        }

        public BarcodeAssociationPageModel ViewModel
        {
            // Throws InvalidCastException if BindingContext holds another type; a null
            // BindingContext yields null.
            get { return (BarcodeAssociationPageModel)BindingContext; }
        }
        private void sacProduct_SelectionChanged(object sender, Syncfusion.SfAutoComplete.XForms.SelectionChangedEventArgs e)
        {
           
        }

        private void sacSupplier_SelectionChanged(object sender, Syncfusion.SfAutoComplete.XForms.SelectionChangedEventArgs e)
        {
           
        }
    }
}
