/*
 * Label subclass whose constructor only loads its compiled XAML markup definition.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ModalLabel : Label
    {
        public ModalLabel() => InitializeComponent();
    }
}
