/*
 * Code-behind for a Xamarin.Forms page, derived from BasePage, whose constructor just builds its
 * compiled XAML layout.
 */
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductBatchSelectPage : BasePage
    {

        public ProductBatchSelectPage()
        {
            // Creates the controls declared in the XAML; without this call the page shows nothing.
            InitializeComponent();
        }
    }
}
