/*
 * A ContentView control whose content is declared in its paired XAML, which is compiled at build
 * time.
 */
using System.Xml.Serialization;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Controls
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MenuLogo : global::Xamarin.Forms.ContentView {
        
        public MenuLogo() {
            // Applies the paired XAML markup to this view.
            InitializeComponent();
        }
    }
}
