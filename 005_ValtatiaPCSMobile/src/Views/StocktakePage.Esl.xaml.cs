using Acr.UserDialogs;
using Valtatia.Barcoding;
using Valtatia.Common;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.Xamarin.HardwareBarcode;
using FreshMvvm;
using Plugin.Settings;
using Plugin.SimpleAudioPlayer;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StocktakePage : BaseScannerPage
    {
    }
}
