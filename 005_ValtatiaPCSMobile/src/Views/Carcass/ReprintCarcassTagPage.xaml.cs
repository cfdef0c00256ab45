/*
 * Code-behind for a page derived from BaseScannerPage; its constructor only builds the
 * XAML-compiled layout.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Carcass
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ReprintCarcassTagPage : BaseScannerPage
    {
        public ReprintCarcassTagPage()
        {
            // Builds the controls declared in XAML, so named elements stay null until this runs.
            InitializeComponent();
        }
    }
}
