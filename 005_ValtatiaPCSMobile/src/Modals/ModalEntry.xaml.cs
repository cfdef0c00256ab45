/*
 * Entry subclass whose constructor loads its compiled XAML markup before use.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ModalEntry : Entry
    {
        public ModalEntry() => InitializeComponent();
    }
}
