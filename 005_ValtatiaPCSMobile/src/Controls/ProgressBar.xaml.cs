/*
 * A StackLayout control whose contents come from its XAML, compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProgressBar : StackLayout
    {
        public ProgressBar()
        {
            // Loads the XAML-defined children; named elements stay null until this call.
            InitializeComponent();
        }
    }
}
