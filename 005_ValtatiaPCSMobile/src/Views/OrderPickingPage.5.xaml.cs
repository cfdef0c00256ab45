using Acr.UserDialogs;
using Valtatia.AndroidUpdate;
using Valtatia.Barcoding;
using Valtatia.Xamarin.HardwareBarcode;
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Models.Services;
using Valtatia.PCS.Mobile.Resources;
using Valtatia.PCS.Mobile.ViewModels.Orders;
using FreshMvvm;
using Plugin.Settings;
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
    }
}
