/*
 * A StackLayout-based control whose children and layout come from its paired XAML markup, which is
 * compiled at build time.
 */
namespace Valtatia.PCS.Mobile.Controls {
    using global::Xamarin.Forms;
    using global::Xamarin.Forms.Xaml;
    
    
    [global::Xamarin.Forms.Xaml.XamlCompilationAttribute(global::Xamarin.Forms.Xaml.XamlCompilationOptions.Compile)]
    public partial class Loading : global::Xamarin.Forms.StackLayout {
        
        public Loading() {
            // Builds the elements declared in the XAML into this layout.
            InitializeComponent();
        }
    }
}
