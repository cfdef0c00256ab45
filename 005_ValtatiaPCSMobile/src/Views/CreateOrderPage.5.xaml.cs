using Xamarin.Forms.Xaml;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.Barcode;
using Valtatia.Common;
using FreshMvvm;
using Acr.UserDialogs;
using Syncfusion.SfComboBox.XForms;
using Valtatia.PCS.Mobile.Collections;
using Valtatia.Common.Collections;
using Xamarin.Forms;
using Valtatia.Barcoding.Models;
using ZXing.Net.Mobile.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CreateOrderPage : BaseScannerPage
	{
	}
}
