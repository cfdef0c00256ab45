/*
 * Code-behind for a XAML page derived from BaseScannerPage, with its XAML compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CartonTallyPage : BaseScannerPage
    {
        public CartonTallyPage()
        {
            // Builds the XAML-defined layout; named elements are unset until this runs.
            InitializeComponent();
        }
    }
}
