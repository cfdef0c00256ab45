/*
 * Code-behind for a BaseScannerPage subclass whose constructor only builds the controls from its
 * compiled XAML.
 */
using FreshMvvm;


using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StockAddEditPage
        : BaseScannerPage
    {
        public StockAddEditPage()
        {
            InitializeComponent();
        }
    }
}
