/*
 * Builds a page whose content comes from its XAML markup, compiled at build time.
 */
using FreshMvvm;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DownloadPage : BaseDownloadPage
    {
        public DownloadPage()
        {
            // Creates the controls declared in XAML; they don't exist before this call.
            InitializeComponent();
        }
    }
}
