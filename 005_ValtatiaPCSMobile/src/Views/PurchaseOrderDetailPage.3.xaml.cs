using Valtatia.Common.Extensions;
using Valtatia.Common.Mobile;
using Valtatia.Mobile.Common.ViewModels.Base;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Newtonsoft.Json;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Views.DataCollector;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
    }
}
