using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Helpers;
using System.Net.NetworkInformation;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
    }
}
