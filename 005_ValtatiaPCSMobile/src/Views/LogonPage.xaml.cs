/*
 * Code-behind for the logon page: sets keyboard types for the code and password entries, and takes
 * focus off the password entry when the page disappears.
 */
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LogonPage : BaseInitialPage
    {
        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            txtPassword.Unfocus();
        }

        public LogonPage()
        {
            InitializeComponent();

            // Must follow InitializeComponent, which creates the named entries from the XAML.
            txtCode.Keyboard = Keyboard.Numeric;
            txtPassword.Keyboard = Keyboard.Text;
        }
    }
}
