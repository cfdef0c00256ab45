/*
 * Defines a XAML-backed page derived from BaseScannerPage, adding nothing beyond loading its
 * compiled markup.
 */
using Valtatia.PCS.Mobile.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    [XamlCompilation(XamlCompilationOptions.Compile)]

    public partial class CartonQueryPage : BaseScannerPage
    {
        public CartonQueryPage()
        {
            // Builds the controls declared in the page's XAML; without this call the page shows no
            // content.
            InitializeComponent();
        }
    }
}
