using Xamarin.Forms.Xaml;
using Syncfusion.ListView.XForms;
using Valtatia.Common;
using FreshMvvm;
using Acr.UserDialogs;
using Syncfusion.SfComboBox.XForms;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CreateOrderPage : BaseScannerPage
	{
	}
}
