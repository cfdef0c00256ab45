/*
 * Code-behind for a XAML page built on BaseScannerPage; its layout comes from compiled XAML.
 */
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.System
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BarcodeValidationPage : BaseScannerPage
    {
        public BarcodeValidationPage()
        {
            // Builds the XAML-declared controls before the page is shown.
            InitializeComponent();
        }
    }
}
