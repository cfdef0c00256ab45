using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using Valtatia.PCS.Mobile.Modals;
using ZXing.QrCode.Internal;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StocktakePage : BaseScannerPage
    {
    }
}
