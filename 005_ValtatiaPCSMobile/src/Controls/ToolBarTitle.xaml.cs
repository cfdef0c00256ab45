/*
 * The toolbar title layout loads its XAML, then sets its label to "PCS Mobile" followed by the
 * installed app version string.
 */
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ToolBarTitle : StackLayout
    {
        public ToolBarTitle()
        {
            InitializeComponent();
            lblTitle.Text = "PCS Mobile " + AppInfo.VersionString;
        }
    }
}
