using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using FreshMvvm;
using Valtatia.PCS.Mobile.ViewModels;
using SQLite;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.Buttons;
using Valtatia.PCS.Mobile.Utils;
using static Valtatia.PCS.Mobile.Utils.Settings.Configuration.MobileSettings.WebServicePath;
using Valtatia.PCS.Mobile.Controls;
using Syncfusion.ListView.XForms.Control;
using Valtatia.PCS.Mobile.Data;
using System.Data.Common;
using Valtatia.PCS.Apis;
using Valtatia.Xamarin.Barcode;
using static Valtatia.PCS.Mobile.DependencyServices.AppStorageDependency;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingPage : BaseScannerPage
    {
       
    }
}
