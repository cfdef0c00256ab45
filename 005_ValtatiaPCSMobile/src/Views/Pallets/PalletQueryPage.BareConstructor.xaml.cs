/*
 * Gives the XAML-compiled page a parameterless constructor that only builds its markup-defined
 * controls.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Pallets
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalletQueryPage : BasePage
    {
        public PalletQueryPage()
        {
            // Fields for named XAML controls stay null until this call assigns them.
            InitializeComponent();
        }
    }
}
