using Xamarin.Forms.Xaml;
using Syncfusion.ListView.XForms;
using Valtatia.Common;
using FreshMvvm;
using Acr.UserDialogs;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class CreateOrderPage : BaseScannerPage
	{
	}
}
