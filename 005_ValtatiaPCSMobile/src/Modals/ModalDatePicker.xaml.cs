/*
 * Xamarin.Forms date picker whose paired XAML is compiled at build time.
 */
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ModalDatePicker : global::Xamarin.Forms.DatePicker
    {
        public ModalDatePicker()
        {
            // Applies the paired XAML markup to this control.
            InitializeComponent();
        }
    }
}
