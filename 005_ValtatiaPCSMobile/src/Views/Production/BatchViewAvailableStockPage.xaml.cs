/*
 * Code-behind for a XAML-compiled page derived from BaseScannerPage; it only loads its markup on
 * construction.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchViewAvailableStockPage : BaseScannerPage
    {
        public BatchViewAvailableStockPage()
        {
            // Builds the controls declared in the page's XAML, so it must run before any of them
            // are used.
            InitializeComponent();
        }
    }
}
