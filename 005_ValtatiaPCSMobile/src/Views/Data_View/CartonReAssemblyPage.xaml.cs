/*
 * Code-behind for a build-time compiled XAML page that only loads its markup.
 */
using Valtatia.PCS.Mobile.Enums;
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CartonReAssemblyPage : BaseScannerPage
    {
        public CartonReAssemblyPage()
        {
            // Builds the controls declared in the XAML before anything uses them.
            InitializeComponent();
        }
    }
}
