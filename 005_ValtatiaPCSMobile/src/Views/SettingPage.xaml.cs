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

        /// <summary>
        /// A site picked on the page is saved at once (SaveSite); the first selection from the
        /// stored default is not a change.
        /// </summary>
        private void pckSite_SelectedIndexChanged(object sender, global::System.EventArgs e)
        {
            if (BindingContext is SettingPageModel spmSettings && spmSettings.Site != Helpers.AppSettings.Instance.DefaultSite)
                spmSettings.SaveSite();
        }
    }
}
