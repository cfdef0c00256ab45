using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Newtonsoft.Json;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
    }
}
