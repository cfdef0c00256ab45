/*
 * Code-behind for a XAML-defined Button; its constructor loads the compiled markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ModalButton : Button
    {
        public ModalButton()
        {
			InitializeComponent();
        }
    }
}
