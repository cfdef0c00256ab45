using Syncfusion.SfDataGrid.XForms;
using Syncfusion.Data.Extensions;
using Syncfusion.SfDataGrid;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
	{
	}
}
