/*
 * Code-behind for a XAML-defined StackLayout; its constructor loads the compiled markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class InternalModal : StackLayout
    {
        public InternalModal()
        {
            InitializeComponent();
        }
    }
}
