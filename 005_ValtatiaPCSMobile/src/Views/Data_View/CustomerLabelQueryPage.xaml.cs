/*
 * Code-behind for a XAML page deriving from BaseScannerPage; it only loads its compiled layout.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CustomerLabelQueryPage : BaseScannerPage
    {
        public CustomerLabelQueryPage()
        {
            // Builds the controls declared in the XAML; they can't be used before this runs.
            InitializeComponent();
        }
    }
}
