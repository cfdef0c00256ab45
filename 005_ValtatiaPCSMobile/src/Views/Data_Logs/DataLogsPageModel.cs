/*
 * Page model for a diagnostic screen that shows rows from the local SQLite tables or from the
 * in-memory event log, and can export what is shown to CSV. Init loads the table mappings, and
 * choosing a Table rebuilds the Columns list from that mapping. FillCommand queries the chosen
 * table and column into DataList. EventLogsCommand replaces DataList with the event log objects
 * instead. ExportCommand serializes whatever DataList holds at that moment. Each command clears
 * its own flag and calls ChangeCanExecute before it starts, then restores both in finally, so its
 * button stays disabled while the command runs.
 */
using System;
using System.Collections.Generic;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Data_Logs
{
    public class DataLogsPageModel : ViewModels.BasePageModel
    {
        #region "Fields"
        private string m_strSQLQuery = string.Empty;
        private List<SQLite.TableMapping> m_lstTables = new List<SQLite.TableMapping>();
        private SQLite.TableMapping m_tmTable;
        private List<string> m_lstColumns = new List<string>();
        private string m_strColumn = string.Empty;
        private List<object> m_lstDataList = new List<object>();
        private bool m_blnFillCommandCanExecute = true;
        private bool m_blnEventLogsCommandCanExecute = true;
        private bool m_blnExportCommandCanExecute = true;
        #endregion

        #region "Properties"
        public string SQLQuery
        {
            get { return m_strSQLQuery; }
            set
            {
                m_strSQLQuery = value;
                RaisePropertyChanged("SQLQuery");
            }
        }

        public string Column
        {
            get
            {
                // A blank or whitespace-only selection means all columns, so Fill passes "*" to
                // GetAllData rather than an empty name.
                if (string.IsNullOrWhiteSpace(m_strColumn))
                {
                    return "*";
                }
                return m_strColumn;
            }
            set
            {
                m_strColumn = value;
                RaisePropertyChanged("Column");
            }
        }
        #region "Lists"
        public List<SQLite.TableMapping> Tables
        {
            get { return m_lstTables; }
            set
            {
                m_lstTables = value;
                RaisePropertyChanged("Tables");
            }
        }

        public SQLite.TableMapping Table
        {
            get { return m_tmTable; }
            set
            {
                m_tmTable = value;
                // A null Table leaves the previous Columns list as it was. Only a non-null mapping
                // replaces it, with one name for each mapped column in mapping order.
                if (m_tmTable != null)
                {
                    Columns = new List<string>();
                    foreach (SQLite.TableMapping.Column c in m_tmTable.Columns)
                    {
                        Columns.Add(c.Name);
                    }
                }
                RaisePropertyChanged("Table");
            }
        }

        public List<string> Columns
        {
            get { return m_lstColumns; }
            set
            {
                m_lstColumns = value;
                RaisePropertyChanged("Columns");
            }
        }

        public List<object> DataList
        {
            get { return m_lstDataList; }
            set
            {
                m_lstDataList = value;
                RaisePropertyChanged("DataList");
            }
        }
        #endregion
        #endregion

        #region "Constructors"
        public DataLogsPageModel()
        {
            // The CanExecute of each command reads its own flag, and the command body switches
            // that flag off and on around its work.
            FillCommand = new Command(Fill, () => m_blnFillCommandCanExecute);
            ExportCommand = new Command(Export, () => m_blnExportCommandCanExecute);
            EventLogsCommand = new Command(EventLogs, () => m_blnEventLogsCommandCanExecute);
        }
        #endregion

        #region "Commands"
        public Command FillCommand { get; }

        private async void Fill()
        {
            m_blnFillCommandCanExecute = false;
            FillCommand.ChangeCanExecute();
            try
            {
                // With no table selected, Fill does nothing and DataList keeps its previous
                // contents.
                if (Table != null)
                {
                    DataList = await App.Database.GetAllData(Table, Column);
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                // Restored in finally so the button is enabled again even after GetAllData throws.
                m_blnFillCommandCanExecute = true;
                FillCommand.ChangeCanExecute();
            }
        }

        public Command EventLogsCommand { get; }

        private async void EventLogs()
        {
            m_blnEventLogsCommandCanExecute = false;
            EventLogsCommand.ChangeCanExecute();
            try
            {
                // Assigns the shared event log list itself rather than a copy of it, so a later
                // Export serializes those objects.
                DataList = AppSettings.Instance.EventLogObjects;
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                m_blnEventLogsCommandCanExecute = true;
                EventLogsCommand.ChangeCanExecute();
            }
        }

        public Command ExportCommand { get; }

        /// <summary>
        /// The file name uses Table even when DataList came from the event log, and falls back to
        /// "EventLog" when no table is selected.
        /// </summary>
        private async void Export()
        {
            m_blnExportCommandCanExecute = false;
            ExportCommand.ChangeCanExecute();
            try
            {
                // The hh specifier gives a 12-hour clock, so a time of 14:05:09 ends the name with
                // 020509 before ".csv".
                string strFileName = string.Format("{0} - {1:yyyyMMddhhmmss}.csv", Table?.TableName ?? "EventLog", DateTime.Now);
                string strCSV = Converters.ToCSVString(DataList);
                // The CSV is written through the platform IAndroidMethods service, and the path it
                // returns is shown to the user in the alert.
                string strPath = DependencyService.Get<Interfaces.IAndroidMethods>().WriteToFile(strFileName, strCSV);
                await Alert("Exported", strPath);
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                m_blnExportCommandCanExecute = true;
                ExportCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region "Public Functions"
        public override void Init(object initData)
        {
            // Only the table list is loaded here and initData is not used. Table stays null until
            // the user picks one, so Fill does nothing before that.
            Tables = App.Database.GetTables();
        }
        #endregion
    }
}
