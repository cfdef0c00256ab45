using Valtatia.PCS.Mobile.CustomControls;
using Valtatia.PCS.Mobile.Resources;
using Valtatia.PCS.Operations;
using Valtatia.PCS.Operations.Entities;
using Valtatia.PCS.Operations.Entities.Views;
using Valtatia.PCS.Operations.Enums;
using Valtatia.PCS.Operations.Helpers;
using Timer = System.Timers.Timer;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StockTransferPage : BaseStockTransferPage
    {
    }
}
