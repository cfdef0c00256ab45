/*
 * Code-behind for a log list page that passes a tapped Logs row to the bound page model's
 * PromptLog.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Syncfusion.ListView.XForms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Log
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LogPage : BasePage
    {
        public LogPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The cast assumes BindingContext is a LogPageModel, so any other type throws.
        /// </summary>
        public LogPageModel ViewModel => (LogPageModel)BindingContext;

        private void SlvLogs_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            // Taps on rows that hold no Logs item are ignored.
            if (e.ItemData != null && e.ItemData is Logs value)
                ViewModel.PromptLog(value);
        }
    }
}
