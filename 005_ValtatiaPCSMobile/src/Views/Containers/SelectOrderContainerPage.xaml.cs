/*
 * Code-behind for the order-container selection page; it only loads its compiled XAML layout.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Containers
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SelectOrderContainerPage : BasePage
    {
        public SelectOrderContainerPage()
        {
            InitializeComponent();
        }
    }
}
