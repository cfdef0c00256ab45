/*
 * Lets the user choose one of two configured database connections, type a SQL query and run it,
 * recording when the run started and ended. The constructor fills DatabaseList from AppSettings
 * and selects the first entry. RunQueryCommand calls RunQuery, which disables the command, runs
 * the query on SelectedDatabase, reads every row, writes the timings to DebugLog and re-enables
 * the command.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views.System
{
    public class SQLTestingPageModel : BasePageModel
    {
        /// <summary>
        /// The default query returns one row, so the page can be run straight away.
        /// </summary>
        private string m_strSqlQuery = "SELECT 1;";
        public string SqlQuery
        {
            get { return m_strSqlQuery; } 
            set
            {
                m_strSqlQuery = value;
                RaisePropertyChanged(nameof(SqlQuery));
            }
        }

        private string m_strDebugLog = "";
        public string DebugLog
        {
            get { return m_strDebugLog; }
            set
            {
                m_strDebugLog = value;
                RaisePropertyChanged(nameof(DebugLog));
            }
        }

        /// <summary>
        /// Always reads the PCS setting, whichever entry SelectedDatabase holds.
        /// </summary>
        public string SQLConnectionString => AppSettings.Instance.SQLConnectionString;

        private List<Database> m_lstDatabaseList = new List<Database>(); 
        public List<Database> DatabaseList 
        { 
            get { return m_lstDatabaseList; } 
            set
            {
                m_lstDatabaseList = value;
                RaisePropertyChanged(nameof(DatabaseList));
            }
        }
        private Database m_dSelectedDatabase;
        public Database SelectedDatabase
        {
            get { return m_dSelectedDatabase; }
            set
            {
                m_dSelectedDatabase = value;
                RaisePropertyChanged(nameof(SelectedDatabase));
            }
        }

        // Commands
        public Command RunQueryCommand { get; }
        /// <summary>
        /// The command's can-execute delegate reads this flag, but the UI only sees a change after
        /// ChangeCanExecute is called.
        /// </summary>
        private bool m_blnRunQueryCommandCanExecute = true;

        //-------------------------------------------------------------------

        public SQLTestingPageModel()
        {
            // The list must be assigned before indexing it below; index 0 is the PCS entry, so
            // that is the starting selection.
            DatabaseList = new List<Database>()
            {
                new Database() { DisplayName = "PCS", ConnectionString = AppSettings.Instance.SQLConnectionString },
                new Database() { DisplayName = "SMS", ConnectionString = AppSettings.Instance.SQLSMSConnectionString }
            };
            SelectedDatabase = DatabaseList[0];

            RunQueryCommand = new Command(RunQuery, () => { return m_blnRunQueryCommandCanExecute; });
        }

        /// <summary>
        /// Because this is async void, the caller cannot await it; the inner catch hands failures
        /// to ManageExceptions instead of letting them escape.
        /// </summary>
        private async void RunQuery()
        {
            try
            {
                // Disabling before the first await stops a second tap from starting a parallel
                // run.
                m_blnRunQueryCommandCanExecute = false;
                RunQueryCommand.ChangeCanExecute();

                try
                {
                    DateTime dtStart = DateTime.Now;

                    using (SqlConnection oConnection = new SqlConnection(SelectedDatabase.ConnectionString))
                    {
                        await oConnection.OpenAsync();

                        using (SqlCommand oCommand = new SqlCommand(SqlQuery, oConnection, null))
                        {
                            using (SqlDataReader reader = await oCommand.ExecuteReaderAsync())
                            {
                                // Rows are read and thrown away, so the end time includes
                                // streaming the whole result set.
                                while (await reader.ReadAsync())
                                {

                                }
                            }
                        }
                        oConnection.Close();
                    }

                    DateTime dtEnd = DateTime.Now;
                    // Each run replaces the log rather than appending to it; both times are local
                    // clock values.
                    DebugLog = $"Start: {dtStart}\nEnd: {dtEnd}";
                }
                catch (Exception oEx)
                {
                    await ManageExceptions(oEx, "", true);
                }
            }
            finally
            {
                // Runs in finally, so the command is enabled again even if exception handling
                // itself throws.
                m_blnRunQueryCommandCanExecute = true;
                RunQueryCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// Pairs a label with the connection string used for a run.
        /// </summary>
        public class Database
        {
            public string DisplayName { get; set; }
            public string ConnectionString { get; set; }
        }
    }
}
