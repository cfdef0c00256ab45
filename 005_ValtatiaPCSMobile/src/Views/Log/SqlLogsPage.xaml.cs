/*
 * Code-behind for a page whose data grid lists SQL log entries. Tapping a row shows that entry's
 * timestamp and message in an alert.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Syncfusion.SfDataGrid.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Log
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SqlLogsPage : BasePage
    {
        public SqlLogsPage()
        {
            InitializeComponent();
        }


        async void sdgSqlLogs_GridTapped(object sender, GridTappedEventArgs e)
        {
            // The as cast gives null for any tap whose row data is not a SqlLog, and then no alert
            // is shown.
            var selectedItem = e.RowData as SqlLog;

            if (selectedItem != null)
            {
                await DisplayAlert(selectedItem.Timestamp.ToString(), selectedItem.Message(), "Ok");
            }
        }

    }
}
