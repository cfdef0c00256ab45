/*
 * Backs a Xamarin.Forms settings page that edits three SQL Server connections, labelled PCS, SMS
 * and MP, plus the web-service options. The constructor copies saved values from AppSettings into
 * local bindable fields. The Save and TestSave commands turn those fields into a connection string
 * and write it back to AppSettings. Some properties, such as encryption, connection method,
 * web-service URL and key, and segment download, write to AppSettings at once instead of waiting
 * for a save. A hardware barcode scan can fill the PCS and SMS connections, but only those that
 * have no saved connection string yet.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.Xamarin.HardwareBarcode;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Also listens for hardware scans through IBarcodeListener. BarcodeScanned hands each scan to
    /// ProcessBarcode, and the page life-cycle overrides gate it through a shared busy flag.
    /// </summary>
    public class DatabaseSettingPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Starts true and changes only when something sets IsWebService, which the
        /// DatabaseConnectionMethod setter does. The constructor does not sync it with the saved
        /// method.
        /// </summary>
        bool m_blnIsWebService = true;
        /// <summary>
        /// Shared by BarcodeScanned and the ViewIsAppearing and ViewIsDisappearing overrides. While
        /// it is true, incoming scans are dropped instead of queued.
        /// </summary>
        bool m_blnScannerBusy = false;
        List<DataConnectionMethod> m_lstDatabaseConnectionMethods;

        #region Constructor

        /// <summary>
        /// Commands are created here, before any page can bind to them, because their properties
        /// are get-only and cannot be assigned later.
        /// </summary>
        public DatabaseSettingPageModel()
        {
            this.TestWebServiceCommand = new Command(TestWebService);

            this.TestSaveCommand = new Command(TestSavePCSConnection);
            this.TestSaveSMSCommand = new Command(TestSaveSMSConnection);
            this.TestSaveMPCommand = new Command(TestSaveMPConnection);

            this.SaveCommand = new Command(SavePCS);
            this.SaveSMSCommand = new Command(SaveSMS);
            this.SaveMPCommand = new Command(SaveMP);

            // These are the two choices the page offers. The selected one lives in AppSettings and
            // is reached through DatabaseConnectionMethod.
            this.DatabaseConnectionMethods = new List<DataConnectionMethod>() { DataConnectionMethod.SQLDirect, DataConnectionMethod.WebService };

            #region PCS
            // Loads the saved PCS values into the local fields. From here on, edits stay in the
            // view model until SavePCSConnection copies them back.
            this.DBServerName = AppSettings.Instance.SQLDBServerName;
            this.DBName = AppSettings.Instance.SQLDBName;
            this.DBLogin = AppSettings.Instance.SQLDBLogin;
            this.DBPassword = AppSettings.Instance.SQLDBPassword;
            this.DBConnectionTimeout = AppSettings.Instance.SQLDBConnectionTimeout;
            this.PCSReducePacketSize = AppSettings.Instance.PCSReducePacketSize;
            // The packet size is kept as text for the entry field. Because a constructor body runs
            // after field initializers, this value replaces the MyDeclaration default set on the
            // backing field.
            this.PCSReducePacketSizeValue = AppSettings.Instance.PCSReducePacketSizeValue.ToString();
            #endregion

            #region SMS
            this.SMSDBServerName = AppSettings.Instance.SQLSMSDBServerName;
            this.SMSDBName = AppSettings.Instance.SQLSMSDBName;
            this.SMSDBLogin = AppSettings.Instance.SQLSMSDBLogin;
            this.SMSDBPassword = AppSettings.Instance.SQLSMSDBPassword;
            this.SMSDBConnectionTimeout = AppSettings.Instance.SQLSMSDBConnectionTimeout;
            this.SMSReducePacketSize = AppSettings.Instance.SMSReducePacketSize;
            this.SMSReducePacketSizeValue = AppSettings.Instance.SMSReducePacketSizeValue.ToString();
            #endregion

            #region MP
            this.MPDBServerName = AppSettings.Instance.SQLMPDBServerName;
            this.MPDBName = AppSettings.Instance.SQLMPDBName;
            this.MPDBLogin = AppSettings.Instance.SQLMPDBLogin;
            this.MPDBPassword = AppSettings.Instance.SQLMPDBPassword;
            this.MPDBConnectionTimeout = AppSettings.Instance.SQLMPDBConnectionTimeout;
            this.MPReducePacketSize = AppSettings.Instance.MPReducePacketSize;
            this.MPReducePacketSizeValue = AppSettings.Instance.MPReducePacketSizeValue.ToString();
            #endregion
        }
        #endregion

        #region Barcode Scanner
        /// <summary>
        /// This is async void because it is an event-style callback. A second scan that arrives
        /// while the first is still being processed is ignored, not queued.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                // The flag is set before the first await, so a scan delivered during processing
                // sees it at once.
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // Clearing the flag in finally lets the next scan through even if processing
                    // throws.
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Reads an encrypted, comma-separated barcode. The first segment feeds the PCS connection
        /// and the second feeds the SMS connection. Any further segments are ignored.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // Split always returns at least one element, so the PCS branch below depends only
                // on the two emptiness checks. For example, decrypted text "a,b" gives two
                // segments and makes both branches eligible, while "a" gives one and makes only
                // PCS eligible.
                var lstConnectionStrings = Security.Decrypt(strBarcode, "").Split(',');
                var strCompleteMsg = "";

                DatabaseConnectionStringReader dbConnectionStringReader = new DatabaseConnectionStringReader();
                // A scan fills PCS only if neither AppSettings nor MyDeclaration holds a PCS
                // connection string. Once SavePCSConnection has run, which sets both, scans no
                // longer change PCS.
                if (lstConnectionStrings.Length > 0 && string.IsNullOrEmpty(AppSettings.Instance.SQLConnectionString) && string.IsNullOrEmpty(MyDeclaration.SQLConnectionString))
                {
                    dbConnectionStringReader.GetPCSConnectionString(lstConnectionStrings[0]);
                    // After the reader has handled the segment, the visible fields are reloaded
                    // from AppSettings. Only server, database, login and password are refreshed,
                    // so timeout and packet settings keep their current values.
                    this.DBServerName = AppSettings.Instance.SQLDBServerName;
                    this.DBName = AppSettings.Instance.SQLDBName;
                    this.DBLogin = AppSettings.Instance.SQLDBLogin;
                    this.DBPassword = AppSettings.Instance.SQLDBPassword;

                    strCompleteMsg += "PCS Database Connection Added Successfully! \n";
                }
                // This uses the same rule as PCS but checks the SMS strings, so each connection is
                // judged on its own. A scan can fill SMS even when PCS is already set.
                if (lstConnectionStrings.Length > 1 && string.IsNullOrEmpty(AppSettings.Instance.SQLSMSConnectionString) && string.IsNullOrEmpty(MyDeclaration.SQLSMSConnectionString))
                {
                    dbConnectionStringReader.GetSMSConnectionString(lstConnectionStrings[1]);
                    this.SMSDBServerName = AppSettings.Instance.SQLSMSDBServerName;
                    this.SMSDBName = AppSettings.Instance.SQLSMSDBName;
                    this.SMSDBLogin = AppSettings.Instance.SQLSMSDBLogin;
                    this.SMSDBPassword = AppSettings.Instance.SQLSMSDBPassword;

                    strCompleteMsg += "SMS Database Connection Added Successfully!";
                }

                // If neither branch ran, because both connections already exist or the barcode
                // held too few segments, the scan finishes with no message.
                if (strCompleteMsg != "")
                    await Alert("Information", strCompleteMsg, "OK");
            }
            catch (Exception ex)
            {
                // Decryption and reader errors end here, so a bad barcode shows an error and never
                // reaches BarcodeScanned as an exception.
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        #endregion
        #region Screen Life Cycle

        /// <summary>
        /// Re-enables scanning each time the page is shown.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Blocks scans while the page is hidden, so another screen's scans do not fill these
            // settings.
            m_blnScannerBusy = true;
        }

        #endregion

        #region Properties
        /// <summary>
        /// Passes straight through to AppSettings, so the change takes effect before any save. Each
        /// Save method reads it into the builder's Encrypt value for all three connections.
        /// </summary>
        public bool EncryptSQLConnection
        {
            get
            {
                return AppSettings.Instance.EncryptSQLConnection;
            }
            set
            {
                AppSettings.Instance.EncryptSQLConnection = value;
                RaisePropertyChanged(nameof(this.EncryptSQLConnection));
            }
        }

        public bool IsWebService
        {
            get
            {
                return m_blnIsWebService;
            }
            set
            {
                m_blnIsWebService = value;
                RaisePropertyChanged(nameof(this.IsWebService));
            }
        }

        public List<DataConnectionMethod> DatabaseConnectionMethods
        {
            get
            {
                return m_lstDatabaseConnectionMethods;
            }
            set
            {
                m_lstDatabaseConnectionMethods = value;
                RaisePropertyChanged(nameof(this.DatabaseConnectionMethods));
            }
        }

        /// <summary>
        /// Writes the choice to AppSettings and then derives IsWebService from it. SQLDirect gives
        /// false, and any other value gives true. PropertyChanged for IsWebService is raised before
        /// the one for this property.
        /// </summary>
        public DataConnectionMethod DatabaseConnectionMethod
        {
            get
            {
                return AppSettings.Instance.DatabaseConnectionMethod;
            }
            set
            {
                AppSettings.Instance.DatabaseConnectionMethod = value;
                if (AppSettings.Instance.DatabaseConnectionMethod == DataConnectionMethod.SQLDirect)
                {
                    this.IsWebService = false;
                }
                else
                {
                    this.IsWebService = true;
                }

                RaisePropertyChanged(nameof(this.DatabaseConnectionMethod));
            }
        }

        /// <summary>
        /// Like the other pass-through properties, this saves immediately, with no Save command and
        /// no validation.
        /// </summary>
        public string SQLWebServiceUrl
        {
            get
            {
                return AppSettings.Instance.SQLWebServiceUrl;
            }
            set
            {
                AppSettings.Instance.SQLWebServiceUrl = value;
                RaisePropertyChanged(nameof(this.SQLWebServiceUrl));
            }
        }

        public string SQLWebServiceKey
        {
            get
            {
                return AppSettings.Instance.SQLWebServiceKey;
            }
            set
            {
                AppSettings.Instance.SQLWebServiceKey = value;
                RaisePropertyChanged(nameof(this.SQLWebServiceKey));
            }
        }

        public bool DownloadDataBySegment
        {
            get
            {
                return AppSettings.Instance.DownloadDataBySegment;
            }
            set
            {
                AppSettings.Instance.DownloadDataBySegment = value;
                RaisePropertyChanged(nameof(this.DownloadDataBySegment));
            }
        }

        #region PCS
        /// <summary>
        /// This initial text only matters until the constructor overwrites it with the saved
        /// AppSettings value.
        /// </summary>
        string m_strPCSReducePacketSizeValue = MyDeclaration.ReducedPacketSizeValue.ToString();
        /// <summary>
        /// Kept as a string so the entry can hold any text. It is converted with ConvertToInteger
        /// only when saving.
        /// </summary>
        public string PCSReducePacketSizeValue
        {
            get
            {
                return m_strPCSReducePacketSizeValue;
            }
            set
            {
                m_strPCSReducePacketSizeValue = value;
                RaisePropertyChanged(nameof(this.PCSReducePacketSizeValue));
            }
        }

        #endregion

        #region SMS

        string m_strSMSReducePacketSizeValue = MyDeclaration.ReducedPacketSizeValue.ToString();
        public string SMSReducePacketSizeValue
        {
            get
            {
                return m_strSMSReducePacketSizeValue;
            }
            set
            {
                m_strSMSReducePacketSizeValue = value;
                RaisePropertyChanged(nameof(this.SMSReducePacketSizeValue));
            }
        }
        #endregion

        #region MP

        string m_strMPReducePacketSizeValue = MyDeclaration.ReducedPacketSizeValue.ToString();
        public string MPReducePacketSizeValue
        {
            get
            {
                return m_strMPReducePacketSizeValue;
            }
            set
            {
                m_strMPReducePacketSizeValue = value;
                RaisePropertyChanged(nameof(this.MPReducePacketSizeValue));
            }
        }
        #endregion

        #endregion

        #region General

        /// <summary>
        /// Controls whether SavePCSConnection applies PCSReducePacketSizeValue to the connection
        /// string. The value itself is saved whether or not this is on.
        /// </summary>
        bool m_blnPCSReducePacketSize = false;
        public bool PCSReducePacketSize
        {
            get
            {
                return m_blnPCSReducePacketSize;
            }
            set
            {
                m_blnPCSReducePacketSize = value;
                RaisePropertyChanged(nameof(this.PCSReducePacketSize));
            }
        }

        bool m_blnSMSReducePacketSize = false;
        public bool SMSReducePacketSize
        {
            get
            {
                return m_blnSMSReducePacketSize;
            }
            set
            {
                m_blnSMSReducePacketSize = value;
                RaisePropertyChanged(nameof(this.SMSReducePacketSize));
            }
        }

        bool m_blnMPReducePacketSize = false;
        public bool MPReducePacketSize
        {
            get
            {
                return m_blnMPReducePacketSize;
            }
            set
            {
                m_blnMPReducePacketSize = value;
                RaisePropertyChanged(nameof(this.MPReducePacketSize));
            }
        }

        #region PCS
        /// <summary>
        /// The PCS connection fields below are held only in the view model. SavePCSConnection reads
        /// them, and ProcessBarcode or the constructor fills them from AppSettings.
        /// </summary>
        string m_strDBServerName;
        public string DBServerName
        {
            get
            {
                return m_strDBServerName;
            }
            set
            {
                m_strDBServerName = value;
                RaisePropertyChanged(nameof(this.DBServerName));
            }
        }
        string m_strDBName;
        public string DBName
        {
            get
            {
                return m_strDBName;
            }
            set
            {
                m_strDBName = value;
                RaisePropertyChanged(nameof(this.DBName));
            }
        }
        string m_strDBLogin;
        public string DBLogin
        {
            get
            {
                return m_strDBLogin;
            }
            set
            {
                m_strDBLogin = value;
                RaisePropertyChanged(nameof(this.DBLogin));
            }
        }
        string m_strDBPassword;
        public string DBPassword
        {
            get
            {
                return m_strDBPassword;
            }
            set
            {
                m_strDBPassword = value;
                RaisePropertyChanged(nameof(this.DBPassword));
            }
        }

        /// <summary>
        /// Stored as text but parsed with int.Parse on save. Empty or non-numeric text makes the
        /// save throw before anything is written to AppSettings.
        /// </summary>
        string m_strDBConnectionTimeout;
        public string DBConnectionTimeout
        {
            get
            {
                return m_strDBConnectionTimeout;
            }
            set
            {
                m_strDBConnectionTimeout = value;
                RaisePropertyChanged(nameof(this.DBConnectionTimeout));
            }
        }
        #endregion
        #region SMS
        /// <summary>
        /// The SMS fields follow the same pattern as PCS. ProcessBarcode can fill them from the
        /// second barcode segment, and the SMS clone copies into them from the PCS fields.
        /// </summary>
        string m_strSMSDBServerName;
        public string SMSDBServerName
        {
            get
            {
                return m_strSMSDBServerName;
            }
            set
            {
                m_strSMSDBServerName = value;
                RaisePropertyChanged(nameof(this.SMSDBServerName));
            }
        }
        string m_strSMSDBName;
        public string SMSDBName
        {
            get
            {
                return m_strSMSDBName;
            }
            set
            {
                m_strSMSDBName = value;
                RaisePropertyChanged(nameof(this.SMSDBName));
            }
        }
        string m_strSMSDBLogin;
        public string SMSDBLogin
        {
            get
            {
                return m_strSMSDBLogin;
            }
            set
            {
                m_strSMSDBLogin = value;
                RaisePropertyChanged(nameof(this.SMSDBLogin));
            }
        }
        string m_strSMSDBPassword;
        public string SMSDBPassword
        {
            get
            {
                return m_strSMSDBPassword;
            }
            set
            {
                m_strSMSDBPassword = value;
                RaisePropertyChanged(nameof(this.SMSDBPassword));
            }
        }

        string m_strSMSDBConnectionTimeout;
        public string SMSDBConnectionTimeout
        {
            get
            {
                return m_strSMSDBConnectionTimeout;
            }
            set
            {
                m_strSMSDBConnectionTimeout = value;
                RaisePropertyChanged(nameof(this.SMSDBConnectionTimeout));
            }
        }
        #endregion
        #region MP
        /// <summary>
        /// The MP fields follow the same pattern but have no barcode path. They are filled only by
        /// the constructor, by the user, or by the MP clone.
        /// </summary>
        string m_strMPDBServerName;
        public string MPDBServerName
        {
            get
            {
                return m_strMPDBServerName;
            }
            set
            {
                m_strMPDBServerName = value;
                RaisePropertyChanged(nameof(this.MPDBServerName));
            }
        }
        string m_strMPDBName;
        public string MPDBName
        {
            get
            {
                return m_strMPDBName;
            }
            set
            {
                m_strMPDBName = value;
                RaisePropertyChanged(nameof(this.MPDBName));
            }
        }
        string m_strMPDBLogin;
        public string MPDBLogin
        {
            get
            {
                return m_strMPDBLogin;
            }
            set
            {
                m_strMPDBLogin = value;
                RaisePropertyChanged(nameof(this.MPDBLogin));
            }
        }
        string m_strMPDBPassword;
        public string MPDBPassword
        {
            get
            {
                return m_strMPDBPassword;
            }
            set
            {
                m_strMPDBPassword = value;
                RaisePropertyChanged(nameof(this.MPDBPassword));
            }
        }

        string m_strMPDBConnectionTimeout;
        public string MPDBConnectionTimeout
        {
            get
            {
                return m_strMPDBConnectionTimeout;
            }
            set
            {
                m_strMPDBConnectionTimeout = value;
                RaisePropertyChanged(nameof(this.MPDBConnectionTimeout));
            }
        }
        #endregion

        #endregion

        #region Button Actions Commands
        bool m_blIsPCS = true;

        public bool IsPCS
        {
            get
            {
                return m_blIsPCS;
            }
            set
            {
                m_blIsPCS = value;
                RaisePropertyChanged(nameof(IsPCS));
            }
        }

        bool m_blIsSMS = false;

        public bool IsSMS
        {
            get
            {
                return m_blIsSMS;
            }
            set
            {
                m_blIsSMS = value;
                RaisePropertyChanged(nameof(IsSMS));
            }
        }

        public Command TestWebServiceCommand
        {
            get;
        }
        /// <summary>
        /// Tests the PCS connection string already held in AppSettings, not the fields on screen.
        /// Unsaved edits are therefore not part of this test.
        /// </summary>
        private async void TestWebService()
        {
            try
            {
                // ScreenLoading is awaited before the test starts, and the finally block always
                // closes it, whether the test passes or fails.
                await ScreenLoading("Please wait...");
                await DBSQLGeneral.TestConnectionAsync(AppSettings.Instance.SQLConnectionString, true);
                await Alert("Information", "Tested Successfully!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Test Failed!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command TestSaveCommand
        {
            get;
        }
        /// <summary>
        /// Saves first and tests second. The new PCS settings therefore stay in AppSettings and
        /// MyDeclaration even when the test then fails.
        /// </summary>
        private async void TestSavePCSConnection()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SavePCSConnection();

                // Passes the string SavePCSConnection has just stored. If it throws, the catch
                // shows "Test Failed!" followed by the exception message.
                DBSQLGeneral.TestConnection(AppSettings.Instance.SQLConnectionString, true);
                await Alert("Information", "Tested Successfully!", "OK");

                ScreenFinished();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Test Failed!\n\nReason:\n" + ex.Message, true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SaveCommand
        {
            get;
        }
        /// <summary>
        /// Saves without testing. Any exception from SavePCSConnection, such as a timeout that
        /// cannot be parsed, is passed to ManageExceptions with an empty message.
        /// </summary>
        private async void SavePCS()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SavePCSConnection();

                await Alert("Information", "Saved!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Builds the PCS connection string from the on-screen fields, then writes both the fields
        /// and the finished string to AppSettings. It also writes the string to MyDeclaration,
        /// which ProcessBarcode checks.
        /// </summary>
        private void SavePCSConnection()
        {
            var sqlConnectionBuilder = new Databases.SQLServer.WebService.SqlConnectionStringBuilder();
            sqlConnectionBuilder.DataSource = this.DBServerName;
            sqlConnectionBuilder.InitialCatalog = this.DBName;
            sqlConnectionBuilder.UserID = this.DBLogin;
            sqlConnectionBuilder.Password = this.DBPassword;
            // This is the first line that can throw. Because it runs before any AppSettings write,
            // a bad timeout leaves every saved PCS setting unchanged.
            sqlConnectionBuilder.ConnectTimeout = int.Parse(this.DBConnectionTimeout);
            sqlConnectionBuilder.Encrypt = this.EncryptSQLConnection;
            sqlConnectionBuilder.TrustServerCertificate = false;

            // The packet size goes into the string only when the flag is on. For example, with the
            // flag off and the value "4096", the string keeps the builder's default packet size,
            // but AppSettings still records 4096.
            if (PCSReducePacketSize)
                sqlConnectionBuilder.PacketSize = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.PCSReducePacketSizeValue);

            AppSettings.Instance.SQLDBServerName = this.DBServerName;
            AppSettings.Instance.SQLDBName = this.DBName;
            AppSettings.Instance.SQLDBLogin = this.DBLogin;
            AppSettings.Instance.SQLDBPassword = this.DBPassword;
            AppSettings.Instance.SQLDBConnectionTimeout = this.DBConnectionTimeout;
            AppSettings.Instance.PCSReducePacketSize = PCSReducePacketSize;
            AppSettings.Instance.PCSReducePacketSizeValue = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.PCSReducePacketSizeValue);
            // ConnectionString is read after every builder property above has been set, so the
            // saved string reflects all of them.
            AppSettings.Instance.SQLConnectionString = sqlConnectionBuilder.ConnectionString;

            MyDeclaration.SQLConnectionString = sqlConnectionBuilder.ConnectionString;

            sqlConnectionBuilder.ConnectTimeout = 5;
        }

        public Command TestSaveSMSCommand
        {
            get;
        }
        /// <summary>
        /// Uses the same save-then-test order as the PCS version, but on the SMS fields and
        /// AppSettings.Instance.SQLSMSConnectionString.
        /// </summary>
        private async void TestSaveSMSConnection()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SaveSMSConnection();

                DBSQLGeneral.TestConnection(AppSettings.Instance.SQLSMSConnectionString, true);
                await Alert("Information", "Tested Successfully!", "OK");

                ScreenFinished();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Test Failed!\n\nReason:\n" + ex.Message, true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SaveSMSCommand
        {
            get;
        }
        /// <summary>
        /// Saves the SMS connection without testing it. Errors are passed to ManageExceptions with
        /// an empty message.
        /// </summary>
        private async void SaveSMS()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SaveSMSConnection();

                await Alert("Information", "Saved!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Mirrors SavePCSConnection for SMS, using the SMS fields and the shared
        /// EncryptSQLConnection flag. The resulting string is stored in both AppSettings and
        /// MyDeclaration.
        /// </summary>
        private void SaveSMSConnection()
        {
            var sqlConnectionBuilder = new Databases.SQLServer.WebService.SqlConnectionStringBuilder();
            sqlConnectionBuilder.DataSource = this.SMSDBServerName;
            sqlConnectionBuilder.InitialCatalog = this.SMSDBName;
            sqlConnectionBuilder.UserID = this.SMSDBLogin;
            sqlConnectionBuilder.Password = this.SMSDBPassword;
            // As with PCS, a timeout that cannot be parsed throws here, before any SMS setting is
            // written.
            sqlConnectionBuilder.ConnectTimeout = int.Parse(this.SMSDBConnectionTimeout);
            sqlConnectionBuilder.Encrypt = this.EncryptSQLConnection;
            sqlConnectionBuilder.TrustServerCertificate = false;

            if (SMSReducePacketSize)
                sqlConnectionBuilder.PacketSize = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.SMSReducePacketSizeValue);

            AppSettings.Instance.SQLSMSDBServerName = this.SMSDBServerName;
            AppSettings.Instance.SQLSMSDBName = this.SMSDBName;
            AppSettings.Instance.SQLSMSDBLogin = this.SMSDBLogin;
            AppSettings.Instance.SQLSMSDBPassword = this.SMSDBPassword;
            AppSettings.Instance.SQLSMSDBConnectionTimeout = this.SMSDBConnectionTimeout;
            AppSettings.Instance.SMSReducePacketSize = SMSReducePacketSize;
            AppSettings.Instance.SMSReducePacketSizeValue = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.SMSReducePacketSizeValue);
            AppSettings.Instance.SQLSMSConnectionString = sqlConnectionBuilder.ConnectionString;

            MyDeclaration.SQLSMSConnectionString = sqlConnectionBuilder.ConnectionString;

            sqlConnectionBuilder.ConnectTimeout = 5;
        }

        public Command TestSaveMPCommand
        {
            get;
        }
        /// <summary>
        /// Saves, then tests, the MP connection. Unlike the PCS and SMS versions, a failure clears
        /// the saved MP connection string, while the other saved MP fields stay as entered.
        /// </summary>
        private async void TestSaveMPConnection()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SaveMPConnection();

                DBSQLGeneral.TestConnection(AppSettings.Instance.SQLMPConnectionString, true);
                await Alert("Information", "Tested Successfully!", "OK");

                ScreenFinished();
            }
            catch (Exception ex)
            {
				// Runs before the error is shown, so the MP connection string is already empty by
				// the time the user sees "Test Failed!".
				AppSettings.Instance.SQLMPConnectionString = string.Empty;

				await ManageExceptions(ex, "Test Failed!\n\nReason:\n" + ex.Message, true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SaveMPCommand
        {
            get;
        }
        /// <summary>
        /// Saves the MP connection without testing it. Errors are passed to ManageExceptions with
        /// an empty message.
        /// </summary>
        private async void SaveMP()
        {
            try
            {
                await ScreenLoading("Please wait...");

                SaveMPConnection();

                await Alert("Information", "Saved!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Builds the MP connection string the same way as PCS and SMS, but stores the result only
        /// in AppSettings.
        /// </summary>
        private void SaveMPConnection()
        {
            var sqlConnectionBuilder = new Databases.SQLServer.WebService.SqlConnectionStringBuilder();
            sqlConnectionBuilder.DataSource = this.MPDBServerName;
            sqlConnectionBuilder.InitialCatalog = this.MPDBName;
            sqlConnectionBuilder.UserID = this.MPDBLogin;
            sqlConnectionBuilder.Password = this.MPDBPassword;
            sqlConnectionBuilder.ConnectTimeout = int.Parse(this.MPDBConnectionTimeout);
            sqlConnectionBuilder.Encrypt = this.EncryptSQLConnection;
            sqlConnectionBuilder.TrustServerCertificate = false;


            if (MPReducePacketSize)
                sqlConnectionBuilder.PacketSize = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.MPReducePacketSizeValue);


            AppSettings.Instance.SQLMPDBServerName = this.MPDBServerName;
            AppSettings.Instance.SQLMPDBName = this.MPDBName;
            AppSettings.Instance.SQLMPDBLogin = this.MPDBLogin;
            AppSettings.Instance.SQLMPDBPassword = this.MPDBPassword;
            AppSettings.Instance.SQLMPDBConnectionTimeout = this.MPDBConnectionTimeout;
            AppSettings.Instance.MPReducePacketSize = MPReducePacketSize;
            // The connection string is saved before the packet-size value. Both come from the same
            // builder and text, so the order does not change what is stored.
            AppSettings.Instance.SQLMPConnectionString = sqlConnectionBuilder.ConnectionString;
            AppSettings.Instance.MPReducePacketSizeValue = Valtatia.PCS.Mobile.Helpers.Converters.ConvertToInteger(this.MPReducePacketSizeValue);

            sqlConnectionBuilder.ConnectTimeout = 5;
        }

        /// <summary>
        /// Each read of this property builds a new Command. The parameter picks the target
        /// connection. "SMS" and "MP" copy PCS fields, and any other value does nothing after the
        /// confirmation.
        /// </summary>
        public Command<string> ClonePCSDBSettingCommand
        {
            get
            {
                return new Command<string>(async (strObj) =>
                {
                    try
                    {
                        try
                        {
                            #region Ask Confirmation
                            // Nothing is copied unless the user answers YES. The copied values
                            // only fill the on-screen fields, so the target connection still has
                            // to be saved to take effect.
                            if (await Alert("Information", "Cloning PCS Database Settings\r\nAre you sure you want to continue?", "YES", "NO"))
                            {
                                #region Clone Function
                                switch (strObj)
                                {
                                    case "SMS":
                                        this.SMSDBServerName = this.DBServerName;
                                        // Replaces "PCS" first, then "PlantControlSystem",
                                        // case-sensitively. For example, "PCS_Live" becomes
                                        // "SMS_Live" and "PlantControlSystemDB" becomes "SMSDB". A
                                        // null DBName throws here and is reported as "Clone
                                        // Failed!".
                                        this.SMSDBName = this.DBName.Replace("PCS", "SMS").Replace("PlantControlSystem", "SMS");
                                        this.SMSDBLogin = this.DBLogin;
                                        this.SMSDBPassword = this.DBPassword;
                                        this.SMSDBConnectionTimeout = this.DBConnectionTimeout;
                                        // Only the packet-size flag is copied.
                                        // SMSReducePacketSizeValue keeps its own text.
                                        this.SMSReducePacketSize = this.PCSReducePacketSize;
                                        break;
                                    case "MP":
                                        this.MPDBServerName = this.DBServerName;
                                        // The MP clone keeps the PCS database name unchanged,
                                        // unlike the SMS clone, which renames it.
                                        this.MPDBName = this.DBName;
                                        this.MPDBLogin = this.DBLogin;
                                        this.MPDBPassword = this.DBPassword;
                                        this.MPDBConnectionTimeout = this.DBConnectionTimeout;
                                        this.MPReducePacketSize = this.PCSReducePacketSize;
                                        break;
                                }
                                #endregion
                            }
                            #endregion
                        }
                        catch (Exception ex)
                        {
                            await ManageExceptions(ex, "Clone Failed!", true);
                        }
                    }
                    finally
                    {
                        // Runs whether the user confirmed, declined, or the clone threw, so the
                        // page always leaves its loading state.
                        ScreenFinished();
                    }
                });
            }
        }
        #endregion
    }
}
