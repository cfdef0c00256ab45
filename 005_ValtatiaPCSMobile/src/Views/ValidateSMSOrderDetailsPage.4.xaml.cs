using Valtatia.Common.Entities;
using Valtatia.Common.IoT.Entities;
using Valtatia.PCS.Common.Wrappers;
using Valtatia.PCS.Mobile.Core;
using Valtatia.PCS.Mobile.Services.IoT;
using Valtatia.Xamarin.Behaviors;
using ValtatiaLib.Models;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
    }
}
