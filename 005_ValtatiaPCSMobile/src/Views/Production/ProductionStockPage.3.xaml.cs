using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;

using Syncfusion.SfDataGrid.XForms;
using Syncfusion.Data.Extensions;
using Valtatia.Barcoding;
using Valtatia.Licensing;
using Newtonsoft.Json;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
namespace Valtatia.PCS.Mobile.Views.Production
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class ProductionStockPage : BaseScannerPage
	{
		
	}
}
