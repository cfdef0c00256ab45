using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.Mobile.Services;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Data;
using Valtatia.PCS.Mobile.Helpers;
using System.Net.NetworkInformation;
using Valtatia.PCS.Mobile.Model;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
    }
}
