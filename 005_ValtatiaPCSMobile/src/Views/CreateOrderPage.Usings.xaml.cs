using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class CreateOrderPage : BaseScannerPage
    {
    }
}
