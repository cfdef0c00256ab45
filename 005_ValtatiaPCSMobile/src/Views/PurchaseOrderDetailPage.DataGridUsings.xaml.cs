using Syncfusion.SfDataGrid.XForms;
using Syncfusion.SfDataGrid;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
	{
	}
}
