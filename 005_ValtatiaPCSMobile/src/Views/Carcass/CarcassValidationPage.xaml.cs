/*
 * Code-behind for a XAML page deriving from BaseScannerPage, adding nothing beyond loading its
 * markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;
using Valtatia.PCS.Mobile.Controls;
using FreshMvvm;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;


namespace Valtatia.PCS.Mobile.Views.Carcass 
{
	[XamlCompilation(XamlCompilationOptions.Compile)]	
	public partial class CarcassValidationPage : BaseScannerPage
	{
        public CarcassValidationPage()
        {            
            // Builds the compiled XAML; named elements stay null until this runs.
            InitializeComponent ();
        }
    }
}
