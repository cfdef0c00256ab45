using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using FreshMvvm;
using Valtatia.PCS.Mobile.ViewModels;
using SQLite;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.Buttons;
using Valtatia.PCS.Mobile.Controls;
using System.Data.Common;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SettingPage : BaseScannerPage
    {
        public SettingPage()
        {
            InitializeComponent();
        }
    }
}
