
/*
 * Code-behind for a Xamarin.Forms page derived from BasePage, with its layout compiled from XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.System
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class SQLTestingPage : BasePage
	{
        public SQLTestingPage()
		{
			// Builds the controls declared in the XAML markup for this page.
			InitializeComponent();
		}

    }
}
