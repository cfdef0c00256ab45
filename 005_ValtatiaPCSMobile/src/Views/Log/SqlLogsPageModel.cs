/*
 * View model behind the SQL log page. Init reads the SqlLog entries from App.Database and puts
 * them in a new SqlLogs collection. ClearCommand deletes the stored entries and then empties the
 * bound list.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Log
{
    public class SqlLogsPageModel : ViewModels.BasePageModel
    {
        ObservableRangeCollection<SqlLog> m_lstSqlLogs = new ObservableRangeCollection<SqlLog>();
        public ObservableRangeCollection<SqlLog> SqlLogs
        {
            get => m_lstSqlLogs;
            set
            {
                m_lstSqlLogs = value;
                RaisePropertyChanged(nameof(SqlLogs));
            }
        }

        public Command ClearCommand { get; }

        public SqlLogsPageModel()
        {
            ClearCommand = new Command(Clear);
        }

        async void Clear()
        {
            await App.Database.DeleteAllSqlLogs();
            // The list is cleared only after the database delete completes, so the grid empties
            // only once the store has been emptied.
            SqlLogs.Clear();
        }

        public async override void Init(object initData)
        {
            base.Init(initData);

            try
            {
                List<SqlLog> result = await App.Database.GetSqlLogs();

                // Assigning through the setter raises change notification for the new instance. A
                // failed read goes to ManageExceptions instead.
                SqlLogs = new ObservableRangeCollection<SqlLog>(result);
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured!", true);
            }
        }
    }
}
