using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Syncfusion.SfAutoComplete.XForms;
using ZXing.Net.Mobile.Forms;
using Valtatia.Xamarin.HardwareBarcode;

using Xamarin.Essentials;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Custom_Classes;
using Syncfusion.ListView.XForms;
using Plugin.SimpleAudioPlayer;
using FreshMvvm;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StocktakePage : BaseScannerPage
    {
    }
}
