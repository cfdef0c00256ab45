using Acr.UserDialogs;
using Valtatia.Barcoding;
using Valtatia.Common;
using Valtatia.Common.PCS.Mobile.Interface;
using Valtatia.PCS.Mobile.Common;
using Valtatia.PCS.Mobile.Common.PCS.Mobile.Common;
using Valtatia.PCS.Mobile.Common.PCS.Mobile.Common.Modules;
using Valtatia.PCS.Mobile.Controls.ESLButtons;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Interface;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.Xamarin.HardwareBarcode;
using FreshMvvm;
using Plugin.Settings;
using Plugin.SimpleAudioPlayer;
using Syncfusion.DataSource.Extensions;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using static Valtatia.PCS.Mobile.ViewModels.StocktakeViewModel;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StocktakePage : BaseScannerPage
    {
    }
}
