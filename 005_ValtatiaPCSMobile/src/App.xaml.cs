/*
 * Starts the app: the two-argument constructor keeps an encrypted configuration string and a
 * settings string in static fields, and OnStart reads them after recording the device identity.
 * The configuration is decrypted into connection strings and web-service values on AppSettings,
 * then copied into MyDeclaration, and the settings string goes to AppSettings.Load. OnStart then
 * subscribes to update notifications and shows the loading page.
 */
using Valtatia.PCS.Mobile.Databases.SQLite;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Views.Loading;
using Syncfusion.Licensing;
using System;
using System.Net.Http;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile
{
    public partial class App : Application
    {
        #region Fields
        /// <summary>
        /// Key handed to Security.Decrypt when LoadConfiguration unpacks the configuration string.
        /// </summary>
        public const string PASSWORD = "<CONFIGURATION_PASSWORD>";

        /// <summary>
        /// Hold the constructor arguments until OnStart runs; with the parameterless constructor
        /// they stay empty and both loading steps are skipped.
        /// </summary>
        static string __initExtra = string.Empty;
        static string __initSettings = string.Empty;
        #endregion Fields

        #region Properties

        public static PCSDatabase Database
        {
            get
            {
                return m_database;
            }
        }
        #endregion Properties

        #region Constructors
        public App()
        {
        }

        public App(string strExtra,string strSettings)
        {
            __initExtra = strExtra;
            __initSettings = strSettings;
        }
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Being async void, nothing awaits this method, so failures inside the try are written
        /// through App.Database.AddLog instead of propagating.
        /// </summary>
        protected override async void OnStart()
        {
            try
            {
                // Handle when your app starts
                SetDeviceID();

                //Syncfusion License Provider
                SyncfusionLicenseProvider.RegisterLicense("<SYNCFUSION_LICENSE_KEY>");

                InitializeComponent();

                // Configuration loads before settings, so LoadConfiguration copies into
                // MyDeclaration the AppSettings values present at that moment.
                if (!string.IsNullOrEmpty(__initExtra))
                {
                    LoadConfiguration(__initExtra);
                }

                if (!string.IsNullOrEmpty(__initSettings))
                {
                    LoadSettings(__initSettings);
                }
                // Licensing Data
                LicensingData.Init();

                // The update manager's background check reports here.
                Valtatia.AndroidUpdate.UpdateManager.UpdateAvailable += UpdateManager_UpdateAvailable;

                // The handler is attached before the main page is set; its dialog appears on
                // whichever page is MainPage when the event fires.
                App.Current.MainPage = new LoadingPage();
            }
            catch (Exception ex)
            {
                await App.Database.AddLog(ex);
            }
        }

        /// <summary>
        /// Both values are stored upper-cased, whatever casing the IDeviceInfo implementation
        /// returns.
        /// </summary>
        void SetDeviceID()
        {
            string deviceID = DependencyService.Get<IDeviceInfo>().GetDeviceID();
           string deviceModel = DependencyService.Get<IDeviceInfo>().GetDeviceModel();
            AppSettings.Instance.DeviceAndroidID = deviceID.ToUpper();
            AppSettings.Instance.DeviceModel = deviceModel.ToUpper();
        }

        /// <summary>
        /// Prompts only while HasPromptedForUpdate is false; No does nothing, Yes pushes the update
        /// page onto the current page's navigation.
        /// </summary>
        async void UpdateManager_UpdateAvailable()
        {
            if (!AppSettings.Instance.HasPromptedForUpdate)
            {
                var shouldDownload = await Application.Current.MainPage.DisplayAlert("Alert", "There is an update available! Do you wish to install?", "Yes", "No");

                if (shouldDownload)
                {
                    await Application.Current.MainPage.Navigation.PushAsync(new Valtatia.AndroidUpdate.UpdateUIPage());
                }
            }
        }

        static void LoadConfiguration(string strExtra = null)
        {
            if (strExtra != null&&strExtra.Length>0)
            {
                // Fields are read by position: PCS connection string, SMS connection string,
                // web-service URL, API key. With three fields the API key keeps its old value,
                // fields past the fourth are ignored, and a comma inside a value shifts the later
                // fields.
                string[] arr = Security.Decrypt(strExtra, PASSWORD).Split(',');
                var objDatabase = new DatabaseConnectionStringReader();
                if (arr.Length > 0)
                {
                    objDatabase.GetPCSConnectionString(arr[0]);
                }
                if (arr.Length > 1)
                {
                    objDatabase.GetSMSConnectionString(arr[1]);
                }
                if (arr.Length > 2)
                {
                    AppSettings.Instance.PCSWebServiceUrl = arr[2];
                }
                if (arr.Length > 3)
                {
                    AppSettings.Instance.PCSWebServiceApiKey = arr[3];
                }
            }
            // Runs even when strExtra is empty, copying whatever AppSettings currently holds into
            // MyDeclaration.
            MyDeclaration.DeviceName = AppSettings.Instance.DeviceName;
            MyDeclaration.SQLConnectionString = AppSettings.Instance.SQLConnectionString;
            MyDeclaration.SQLSMSConnectionString = AppSettings.Instance.SQLSMSConnectionString;
            MyDeclaration.PriceEmbeddedBarcodeFormat = AppSettings.Instance.PriceEmbeddedBarcodeFormat;
            MyDeclaration.GetLevelFromSerialNo = AppSettings.Instance.GetLevelFromSerialNo;
        }

        static void LoadSettings(string strSettings)
        {
            if (!strSettings.IsEmpty())
            {
                AppSettings.Load(strSettings);
            }
        }

        protected override void OnSleep()
        {
            // Handle when your app sleeps
        }

        protected override void OnResume()
        {
            // Handle when your app resumes
        }
        #endregion Methods
    }
}
