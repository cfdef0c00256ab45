using Acr.UserDialogs;
using Valtatia.AndroidUpdate;
using Valtatia.Barcoding;
using Valtatia.Xamarin.HardwareBarcode;
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Models;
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
