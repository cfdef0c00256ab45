/*
 * Code-behind for the license page that loads its compiled XAML layout and exposes the binding
 * context as a typed view model.
 */
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LicensePage : BasePage
    {
        public LicensePage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The cast throws InvalidCastException if BindingContext holds another type.
        /// </summary>
        public LicensePageModel ViewModel => (LicensePageModel)BindingContext;
    }
}
