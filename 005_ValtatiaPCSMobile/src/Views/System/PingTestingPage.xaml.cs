/*
 * Code-behind for a XAML page derived from BasePage; its constructor only loads the compiled
 * markup.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.System
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PingTestingPage: BasePage
    {
        public PingTestingPage()
        {
            InitializeComponent();
        }
    }
}
