/*
 * Provides the shared base for the app's FreshMvvm page models. It holds bindable state for a
 * loading overlay, two progress bars, titles and licence text, plus helpers that derived pages use
 * for dialogs, input prompts, barcode handling, printing and error reporting. Commands built in
 * the constructor or in property getters route menu actions to private handlers, many of which
 * wrap their work in ScreenLoading and ScreenFinished so the page is disabled and the hardware
 * scanner paused until the work ends. Errors generally flow into ManageExceptions, which plays a
 * failure sound, picks a dialog by exception type and writes the exception to the local SQLite
 * log. Data comes from the local database through App.Database and from SQL Server through
 * connections the methods open or receive from callers, while shared settings live in
 * AppSettings.Instance.
 */
using Acr.UserDialogs;
using Valtatia.AndroidUpdate;
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using static Valtatia.PCS.Mobile.Helpers.LicensingData;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views.Log;
using Valtatia.PCS.Mobile.Views.Products;
using Valtatia.PCS.Mobile.Views.System;
using FreshMvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;
using Syncfusion.XForms.Buttons;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Derived page models inherit the bindable properties below, so pages bind to IsBusy,
    /// LoadingText, the progress values and the same-named commands without declaring them again.
    /// Every property setter raises change notification using the property's own name as a string.
    /// </summary>
    public class BasePageModel : FreshBasePageModel
    {
        #region | Variables |

        private string m_strTitle = string.Empty;
        private string m_strHeading = string.Empty;
        /// <summary>
        /// Initial overlay text; ScreenLoading replaces it with its message argument each time it
        /// runs, and ScreenFinished leaves the last message in place.
        /// </summary>
        private string m_loadingText = "Loading ...";
        private bool m_isBusy;
        private bool m_isProgressBarBusy; 
        /// <summary>
        /// Starts at 0, so the overlay is fully transparent until ScreenLoading sets it to 0.7.
        /// </summary>
        private double m_dblLoadingOpacity;
        public bool AllowOverNonTraceable { get; set; } = true;
        private bool m_blnIsCameraScanner;
        public bool ScanFailed { get; set; }
        private bool m_isPageEnabled;
        private string m_strLicenseState;
        private bool m_blnIsLicense;
        /// <summary>
        /// State for the first progress bar. Its range defaults to 0 to 100, and HideProgressBar
        /// clears its abort flag.
        /// </summary>
        private string m_strProgressTitle = "";
        private bool m_blnAbortProgressBar;
        private int m_intProgressMaximum = 100;
        private int m_intProgressMinimum;
        private bool m_blnShowProgressBar = true;
        private string m_strProgressStatus = "";
        private string m_strProgressResult;
        private bool m_blnProgressFinished;
        private double m_dblProgressProcess = 0.0;
        /// <summary>
        /// The second progress bar mirrors the first with its own range, status, result and abort
        /// flag, so two independent progress values can be bound side by side.
        /// </summary>
        private bool m_blnAbortSecondProgressBar;
        private int m_intSecondProgressMaximum = 100;
        private int m_intSecondProgressMinimum;
        private bool m_blnShowSecondProgressBar = true;
        private string m_strSecondProgressStatus = "";
        private string m_strSecondProgressResult;
        private bool m_blnSecondProgressFinished;
        private double m_dblSecondProgressProcess = 0.0;
        #endregion
        /// <summary>
        /// File name passed to the platform file helpers by the checkpoint logging methods.
        /// StartCheckPoint writes to it and the other two methods append.
        /// </summary>
        private string m_strDebugLogFilename = "DebugLog.txt";
        #region | Constructor |

        /// <summary>
        /// Commands backed by the private handlers are created once here, so a binding always sees
        /// the same instance. DownloadDataCommand, PrintersCommand and the other getter-based
        /// commands further down instead build a new Command on each read.
        /// </summary>
        public BasePageModel()
        {
            // The page starts enabled and not busy, which is the same state ScreenFinished
            // restores.
            m_isPageEnabled = true;
            m_isBusy = false;
            m_isProgressBarBusy = false;

            CheckForUpdateCommand = new Command(DoCheckForUpdate);
            DeleteOldStocktakeCommand = new Command(DoDeleteOldStocktake);
            LicenseCommand = new Command(License);
            LogOutCommand = new Command(LogOut);
            LogsCommand = new Command(Logs);
            SqliteLogsCommand = new Command(SqliteLogs);
            ClearCacheCommand = new Command(ClearCache);
            PingTestingCommand = new Command(PingTesting);
            SQLTestingCommand = new Command(SQLTesting);
            // Opens the update version list in the device browser. OpenBrowser reports any launch
            // failure through ManageExceptions.
            OpenUpdatePageCommand = new Command(async () =>
            {
                await OpenBrowser("https://updates.example/AndroidUpdate/VersionList.aspx?package=com.valtatia.pcs.mobile");
            });
            CameraScannerCommand = new Command(CameraScanner);
            RePrintPalletCommand = new Command(RePrintPallet);
            TestScannerCommand = new Command(TestScanner);
            ClearPalletCacheCommand = new Command(ClearPalletCache);
            RePrintLabelCommand = new Command(Reprint);
            RePrintReportLabelCommand = new Command(ReprintReports);
            SqliteDataCommand = new Command(SqliteData);
            BackupSqliteCommand = new Command(BackupSqlite);
            DowngradeCommand = new Command(Downgrade);
            BackupSettingsCommand = new Command(BackupSettings);
            TestNoProductEmailCommand = new Command(SendNoProductEmail);
            BarcodeValidationCommand = new Command(BarcodeValidation);
            RePrintReportLabelCommand = new Command(ReprintReports);
        }

        #endregion


        #region | Commands | 

        /// <summary>
        /// Deletes Old stocktakes
        /// </summary>
        private async void DoDeleteOldStocktake()
        {
            // Shows the overlay, removes old stocktakes from the local database, then pops this
            // page model off the navigation stack non-modally. A failure shows the raw exception
            // message rather than going through ManageExceptions. The finally block clears the
            // overlay whether or not the pop happened.
            try
            {
                await ScreenLoading("Removing ...");
                await Task.Delay(50);

                await App.Database.DeleteOldStocktakes();
                await CoreMethods.PopPageModel(false, true);

            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Checks for an update
        /// </summary>
        private async void DoCheckForUpdate()
        {
            // HasPromptedForUpdate is set for the whole check and reset in finally, even when an
            // exception is thrown. When UpdateManager reports an update and the user answers Yes,
            // RequiredDownloadData is set before the update page is pushed on the main page's
            // navigation. A No answer changes nothing apart from the flag reset.
            try
            {
                AppSettings.Instance.HasPromptedForUpdate = true;
                // On platforms where UpdateManager reports no update capability, the user gets a
                // notice instead of a check.
                if (UpdateManager.UpdateCapable)
                {
                    if (await UpdateManager.CheckForUpdates())
                    {
                        if(await Alert("Update", "There is an update available! Do you wish to install?", "Yes", "No"))
                        {
                            AppSettings.Instance.RequiredDownloadData = true;
                            await Application.Current.MainPage.Navigation.PushAsync(new UpdateUIPage());
                        }
                    }
                    else
                    {
                        await Alert("Update", "You are already using the latest version.", "Ok");
                    }
                }
                else
                {
                    await Alert("Update", "Checking for updates is not supported on this platform.", "Ok");
                }

            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                AppSettings.Instance.HasPromptedForUpdate = false;
            }
        }

        /// <summary>
        /// Loads the licensing page model
        /// </summary>
        private async void License()
        {
            // Shows the overlay, pushes LicensePageModel, and clears the overlay in finally on
            // both success and failure.
            try
            {
                await ScreenLoading("Please Wait ...");
                await Task.Delay(50);
                await CoreMethods.PushPageModel<LicensePageModel>(true);
                ScreenFinished();

            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Logs out
        /// </summary>
        private async void LogOut()
        {
            // Asks for confirmation first. Only a YES pops to the root and then swaps the root
            // navigation for the container named LoginContainer; a NO leaves the page as it is and
            // only the finally block runs.
            try
            {
                if (await Alert("Confirmation", "Are you sure you want to log out?", "YES", "NO"))
                {
            		await ScreenLoading("Loading...");

                    await CoreMethods.PopToRoot(true);
                    CoreMethods.SwitchOutRootNavigation("LoginContainer");
                }
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }

        }

        /// <summary>
        /// Creates a Floating Action Button
        /// </summary>
        /// <param name="btnButton">Existing SfButton to configure</param>
        /// <param name="strText">Text to add to the FAB</param>
        /// <param name="strImage">Image to add to the FAB</param>
        /// <param name="cBack">Colour of the FAB</param>
        private async void CreateFAB(SfButton btnButton, string strText, string strImage, Color cBack)
        {
            // Configures an existing SfButton as a round floating button. The proportional
            // position 0.95, 0.95 places it near the bottom-right of an AbsoluteLayout, while
            // width and height stay at 80 units. A corner radius of half the width (80 / 2 = 40)
            // makes it a circle. The icon is set and shown only when strImage differs from the
            // empty string.
            try
            {
                AbsoluteLayout.SetLayoutBounds(btnButton, new Rectangle(.95, .95, 80, 80));
                AbsoluteLayout.SetLayoutFlags(btnButton, AbsoluteLayoutFlags.PositionProportional);
                btnButton.BackgroundColor = cBack;
                btnButton.FontAttributes = FontAttributes.Bold;
                btnButton.FontSize = 40;
                btnButton.Text = strText;
                if (strImage != string.Empty)
                {
                    btnButton.ImageSource = ImageSource.FromFile(strImage);
                    btnButton.ShowIcon = true;
                }

                btnButton.WidthRequest = 80;
                btnButton.HeightRequest = 80;
                btnButton.CornerRadius = btnButton.WidthRequest / 2;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        /// <summary>
        /// Hands a camera scan to whatever page is on top of the main navigation stack, provided
        /// its binding context implements IBarcodeListener; other pages ignore the scan. The work
        /// is marshalled to the main thread because it reads navigation state and the listener may
        /// update bound UI. The symbology is passed as the ZXing format's enum name, for example
        /// QR_CODE.
        /// </summary>
        private void CameraScannerEvent(ZXing.Result zxResult)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {
                        if (Application.Current.MainPage.Navigation.NavigationStack.Count >= 1)
                        {
                            var bPageModel = Application.Current.MainPage.Navigation.NavigationStack[Application.Current.MainPage.Navigation.NavigationStack.Count - 1].BindingContext as IBarcodeListener;
                            if (bPageModel != null)
                            {
                                bPageModel.BarcodeScanned(zxResult.Text, zxResult.BarcodeFormat.ToString());
                            }
                        }
            });
        }
        #endregion

        #region | Properties | 


        /// <summary>
        /// Null-safe: with no operator logged in, this is false rather than throwing.
        /// </summary>
        public bool IsMaster => AppSettings.Instance.Operator != null && AppSettings.Instance.Operator.OperatorMaster;

        public bool ShowCameraScanner => AppSettings.Instance.ShowCameraScanner;

        /// <summary>
        /// True for either of the two customization codes that IsMelrelin and IsCyreBex test. Every
        /// other value, including null, gives false.
        /// </summary>
        public bool IsVisionCustom
        {
            get
            {
                if(AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex")
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Each flag compares DefaultCustomerCustomization with one exact, case-sensitive code, so
        /// a setting with different casing matches none of them.
        /// </summary>
        public bool IsMelrelin => AppSettings.Instance.DefaultCustomerCustomization == "Melrelin";

        public bool IsCyreBex => AppSettings.Instance.DefaultCustomerCustomization == "CyreBex";

        public bool IsHomestyle => AppSettings.Instance.DefaultCustomerCustomization == "HMST";

        public bool IsElvilix => AppSettings.Instance.DefaultCustomerCustomization == "FLT";

        /// <summary>
        /// Detects the Universal Windows Platform by its runtime platform string.
        /// </summary>
        public bool IsWindowsPhone => Device.RuntimePlatform == "UWP";

        public bool IsDrasaLor => AppSettings.Instance.DefaultCustomerCustomization == "RCS";

        /// <summary>
        /// iOS gets a deeper top padding (25 instead of 10). Every other platform gets 10 on all
        /// four sides.
        /// </summary>
        public Thickness MyPadding
        {
            get
            {
                if (Device.RuntimePlatform == "iOS")
                {
                    return new Thickness(10, 25, 10, 10);
                }

                return new Thickness(10, 10, 10, 10);
            }
        }

        /// <summary>
        /// Both the printing feature flag and an available printer must be true.
        /// </summary>
        public bool CanPrint
        {
            get
            {
                return AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable;
            }
        }

        public string AppVersion
        {
            get
            {
                return AppInfo.VersionString;
            }
        }

        /// <summary>
        /// Title of the page
        /// </summary>
        public new string Title
        {
            // Declared with new, so it hides the inherited Title. Bindings to Title see this
            // backing field and its change notification.
            get
            {
                return m_strTitle;
            }
            set
            {
                m_strTitle = value;
                RaisePropertyChanged("Title");
            }
        }

        public string Heading
        {
            get
            {
                return m_strHeading;
            }
            set
            {
                m_strHeading = value;
                RaisePropertyChanged("Heading");
            }
        }

        #region | Screen loading / block | 

        /// <summary>
        /// Bound to the loading overlay. ScreenLoading and ScreenFinished set it together with
        /// IsPageEnabled and LoadingOpacity rather than on its own.
        /// </summary>
        public bool IsBusy
        {
            get
            {
                return m_isBusy;
            }
            set
            {
                m_isBusy = value;
                RaisePropertyChanged("IsBusy");
            }
        }

        /// <summary>
        /// Kept separate from IsBusy. LoadProgressBar and HideProgressBar toggle it, and
        /// ScreenLoading does not.
        /// </summary>
        public bool ProgressBarBusy
        {
            get
            {
                return m_isProgressBarBusy;
            }
            set
            {
                m_isProgressBarBusy = value;
                RaisePropertyChanged("ProgressBarBusy");
            }
        }

        /// <summary>
        /// Set to 0.7 while loading and to 0 when finished, by ScreenLoading and ScreenFinished.
        /// </summary>
        public double LoadingOpacity
        {
            get
            {
                return m_dblLoadingOpacity;
            }
            set
            {
                m_dblLoadingOpacity = value;
                RaisePropertyChanged("LoadingOpacity");
            }
        }

        /// <summary>
        /// False while either overlay is up. ScreenLoading and LoadProgressBar both clear it, and
        /// ScreenFinished and HideProgressBar both set it again.
        /// </summary>
        public bool IsPageEnabled
        {
            get
            {
                return m_isPageEnabled;
            }
            set
            {
                m_isPageEnabled = value;
                RaisePropertyChanged("IsPageEnabled");
            }
        }

        public string LoadingText
        {
            get
            {
                return m_loadingText;
            }
            set
            {
                m_loadingText = value;
                RaisePropertyChanged("LoadingText");
            }
        }

        #endregion

        public bool IsCameraScanner
        {
            get { return m_blnIsCameraScanner; }
            set { m_blnIsCameraScanner = value; RaisePropertyChanged("IsCameraScanner"); }
        }

        public string LicenseState
        {
            get { return m_strLicenseState; }
            set { m_strLicenseState = value; RaisePropertyChanged("LicenseState"); }
        }

        /// <summary>
        /// A null or whitespace-only DefaultSite is reported as an empty string, so bindings never
        /// receive null.
        /// </summary>
        public string DeviceSite
        {
            get
            {
                if (string.IsNullOrWhiteSpace(AppSettings.Instance.DefaultSite))
                    return "";
                else
                    return AppSettings.Instance.DefaultSite;
            }
        }

        /// <summary>
        /// Mirrors AppSettings.Instance.LicenseActive once UpdateLicenseState has run.
        /// </summary>
        public bool IsLicense
        {
            get { return m_blnIsLicense; }
            set { m_blnIsLicense = value; RaisePropertyChanged("IsLicense"); }
        }

        public string ProgressTitle
        {
            get { return m_strProgressTitle; }
            set { m_strProgressTitle = value; RaisePropertyChanged("ProgressTitle"); }
        }

        /// <summary>
        /// In this class the abort flags are only cleared, in HideProgressBar; what setting one
        /// does is up to the code that reads it.
        /// </summary>
        public bool AbortProgressBar
        {
            get { return m_blnAbortProgressBar; }
            set { m_blnAbortProgressBar = value; RaisePropertyChanged("AbortProgressBar"); }
        }

        public int ProgressMinimum
        {
            get { return m_intProgressMinimum; }
            set { m_intProgressMinimum = value; RaisePropertyChanged("ProgressMinimum"); }
        }

        public int ProgressMaximum
        {
            get { return m_intProgressMaximum; }
            set { m_intProgressMaximum = value; RaisePropertyChanged("ProgressMaximum"); }
        }

        public bool ShowProgressBar
        {
            get { return m_blnShowProgressBar; }
            set { m_blnShowProgressBar = value; RaisePropertyChanged("ShowProgressBar"); }
        }

        public string ProgressStatus
        {
            get { return m_strProgressStatus; }
            set { m_strProgressStatus = value; RaisePropertyChanged("ProgressStatus"); }
        }

        public string ProgressResult
        {
            get { return m_strProgressResult; }
            set { m_strProgressResult = value; RaisePropertyChanged("ProgressResult"); }
        }

        public bool ProgressFinished
        {
            get { return m_blnProgressFinished; }
            set { m_blnProgressFinished = value; RaisePropertyChanged("ProgressFinished"); }
        }

        public double ProgressProcess
        {
            get { return m_dblProgressProcess; }
            set { m_dblProgressProcess = value; RaisePropertyChanged("ProgressProcess"); }
        }

        public bool AbortSecondProgressBar
        {
            get { return m_blnAbortSecondProgressBar; }
            set { m_blnAbortSecondProgressBar = value; RaisePropertyChanged("AbortSecondProgressBar"); }
        }

        public int SecondProgressMinimum
        {
            get { return m_intSecondProgressMinimum; }
            set { m_intSecondProgressMinimum = value; RaisePropertyChanged("SecondProgressMinimum"); }
        }

        public int SecondProgressMaximum
        {
            get { return m_intSecondProgressMaximum; }
            set { m_intSecondProgressMaximum = value; RaisePropertyChanged("SecondProgressMaximum"); }
        }

        public bool ShowSecondProgressBar
        {
            get { return m_blnShowSecondProgressBar; }
            set { m_blnShowSecondProgressBar = value; RaisePropertyChanged("ShowSecondProgressBar"); }
        }

        public string SecondProgressStatus
        {
            get { return m_strSecondProgressStatus; }
            set { m_strSecondProgressStatus = value; RaisePropertyChanged("SecondProgressStatus"); }
        }

        public string SecondProgressResult
        {
            get { return m_strSecondProgressResult; }
            set { m_strSecondProgressResult = value; RaisePropertyChanged("SecondProgressResult"); }
        }

        public bool SecondProgressFinished
        {
            get { return m_blnSecondProgressFinished; }
            set { m_blnSecondProgressFinished = value; RaisePropertyChanged("SecondProgressFinished"); }
        }

        public double SecondProgressProcess
        {
            get { return m_dblSecondProgressProcess; }
            set { m_dblSecondProgressProcess = value; RaisePropertyChanged("SecondProgressProcess"); }
        }

        #endregion

        #region | Methods | 

        /// <summary>
        /// Reminds the user to refresh data once the last download is two or more days old. A
        /// dismissal snoozes the reminder for two days: a dismissal at day 0 09:00 means no prompt
        /// until day 2 09:00. DateTime.MinValue in either setting means never set, and a never-set
        /// download date produces no prompt at all. Yes pushes DownloadPageModel; No records the
        /// dismissal time.
        /// </summary>
        public async Task CheckDownloadedData()
        {
            try
            {
                var dismissedDate = AppSettings.Instance.DismissedDownloadedDatePrompt;
                var downloadDate = AppSettings.Instance.DownloadedDate;

                if (dismissedDate != DateTime.MinValue)
                {
                    if (DateTime.Now < dismissedDate.AddDays(2))
                        return;
                }

                if (downloadDate != DateTime.MinValue)
                {
                    if (DateTime.Now >= downloadDate.AddDays(2))
                    {
                        if (await YesNoMessage("Alert", $"Data was downloaded at {downloadDate.ToString("dd-MM-yyyy HH:mm:ss")}, Please download data. Do you wish to download?"))
                        {
                            await CoreMethods.PushPageModel<DownloadPageModel>(true);
                        }
                        else
                        {
                            AppSettings.Instance.DismissedDownloadedDatePrompt = DateTime.Now;
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
        }

        #region | Messages | 

        /// <summary>
        /// Central error path. A failure sound plays first whatever the outcome. AlertException
        /// shows its own message and OperationAbortedException a fixed abort notice, and both
        /// return before logging, so neither reaches the SQLite log. Any other exception is logged
        /// to the local database. A dialog appears only when blnShowError is true. If showing or
        /// logging throws, the secondary error and its stack trace appear in a "Sqlite Error"
        /// dialog.
        /// </summary>
        public async Task ManageExceptions(Exception ex, string strError = "", bool blnShowError = true)
        {
            try
            {
                EmitFailure();
                if (ex is AlertException)
                {
                    await Alert("Alert", ex.Message, "Ok");
                    return;
                }
                else if(ex is OperationAbortedException)
                {
                    await Alert("Abort", "Operation Aborted!", "Ok");
                    return;
                }                
                else
                { 
                    if (blnShowError)
                    {
                        // With no custom text, the exception's own message is shown. With custom
                        // text such as "An error has occured!", Wi-Fi decides the dialog. When
                        // connected, the web service SqlException gets a generic SQL message and
                        // everything else shows the custom text under "Error". When disconnected,
                        // the custom text appears under "Network Error".
                        if (string.IsNullOrWhiteSpace(strError))
                        {
                            await Error("Error", ex.Message, "Ok");
                        }
                        else
                        {
                            if (NetworkConnection.CheckWifi())
                            {
                                if (ex is Databases.SQLServer.WebService.SqlException)
                                    await Alert("SQL Database Error", GenericErrorResponses.SqlError(ex), "Ok");
                                else
                                    await Error("Error", strError, "Ok");
                            }
                            else
                            {
                                await Error("Network Error", strError, "Ok");
                            }
                        }
                    }
                }
                // Reached only for exceptions other than the two alert types; a call with
                // blnShowError false still logs.
                await App.Database.AddLog(ex);
            }
            catch (Exception exLog)
            {
                var strErrors = "Error: " + exLog.Message + "\n\nStackTrace: " + exLog.StackTrace + ".";
                await Error("Sqlite Error", strErrors, "Ok");
            }
        }

        /// <summary>
        /// Follows the same decision tree as ManageExceptions, but is declared async void so it can
        /// be called where awaiting is not possible. The caller continues without waiting for the
        /// dialog or the log write, and the method's own catch block is its only error handling.
        /// </summary>
        public async void ManageExceptionsNonAsync(Exception ex, string strError = "", bool blnShowError = true)
        {
            try
            {
                EmitFailure();
                if (ex is AlertException)
                {
                    await Alert("Alert", ex.Message, "Ok");
                    return;
                }
                else if (ex is OperationAbortedException)
                {
                    await Alert("Abort", "Operation Aborted!", "Ok");
                    return;
                }
                else
                {
                    if (blnShowError)
                    {
                        if (string.IsNullOrWhiteSpace(strError))
                        {
                            await Error("Error", ex.Message, "Ok");
                        }
                        else
                        {
                            if (NetworkConnection.CheckWifi())
                            {
                                if (ex is Databases.SQLServer.WebService.SqlException)
                                    await Alert("SQL Database Error", GenericErrorResponses.SqlError(ex), "Ok");
                                else
                                    await Error("Error", strError, "Ok");
                            }
                            else
                            {
                                await Error("Network Error", strError, "Ok");
                            }
                        }
                    }
                }
                await App.Database.AddLog(ex);

            }
            catch (Exception exLog)
            {
                var strErrors = "Error: " + exLog.Message + "\n\nStackTrace: " + exLog.StackTrace + ".";
                await Error("Sqlite Error", strErrors, "Ok");
            }
        }

        /// <summary>
        /// Records the current call stack in the local database with no exception attached. It is
        /// async void, so callers do not wait for the write.
        /// </summary>
        public async void LogStackTrace()
        {
            await App.Database.LogStackTrace(System.Environment.StackTrace);
        }

        /// <summary>
        /// Each dialog helper below plays a sound before showing its alert. The Yes/No and Alert
        /// variants use the alert sound, Error and YesNoError use the failure sound, and
        /// SuccessAlert uses the success sound. Two-button forms return true when the first
        /// (accept) button is pressed.
        /// </summary>
        public async Task<bool> YesNoMessage(string strTitle, string strMsg)
        {
            EmitAlert();
            return await CoreMethods.DisplayAlert(strTitle, strMsg, "Yes", "No");
        }

        public async Task<bool> YesNoMessage(string strTitle, string strMsg, string strYes, string strNo)
        {
            EmitAlert();
            return await CoreMethods.DisplayAlert(strTitle, strMsg, strYes, strNo);
        }

        public async Task<bool> YesNoError(string strTitle, string strMsg, string strYes, string strNo)
        {
            EmitFailure();
            return await CoreMethods.DisplayAlert(strTitle, strMsg, strYes, strNo);
        }

        public async Task Error(string strMsg)
        {
            EmitFailure();
            await CoreMethods.DisplayAlert("Error", strMsg, "Ok");
        }

        public async Task Error(string strTitle, string strMsg, string strOk = "OK")
        {
            EmitFailure();
            await CoreMethods.DisplayAlert(strTitle, strMsg, strOk);
        }

        public async Task<bool> Error(string strTitle, string strMsg, string strOption1, string strOption2)
        {

            EmitFailure();
            return await CoreMethods.DisplayAlert(strTitle, strMsg, strOption1, strOption2);
        }


        public async Task<bool> Alert(string strTitle, string strMsg, string strOption1, string strOption2)
        {
            EmitAlert();
            return await CoreMethods.DisplayAlert(strTitle, strMsg, strOption1, strOption2);
        }

        public async Task Alert(string strTitle, string strMsg, string strOk)
        {
            EmitAlert();
            await CoreMethods.DisplayAlert(strTitle, strMsg, strOk);
        }

        public async Task Alert(string strTitle, string strMsg)
        {
            EmitAlert();
            await CoreMethods.DisplayAlert(strTitle, strMsg, "Ok");
        }

        public async Task SuccessAlert(string strTitle, string strMsg)
        {
            EmitSuccess();
            await CoreMethods.DisplayAlert(strTitle, strMsg, "Ok");
        }

        public async Task Alert(string strMsg)
        {
            EmitAlert();
            await CoreMethods.DisplayAlert("Alert", strMsg, "Ok");
        }

        public async Task SuccessAlert(string strTitle, string strMsg, string strOk)
        {
            EmitSuccess();
            await CoreMethods.DisplayAlert(strTitle, strMsg, strOk);
        }

        /// <summary>
        /// A sound plays only when its AppSettings flag is on, so success, alert and failure sounds
        /// can be muted separately.
        /// </summary>
        public void EmitSuccess()
        {
            if (AppSettings.Instance.EmitSoundSuccess)
            {
                AudioPlayer.EmitSuccess();
            }
        }

        public void EmitAlert()
        {
            if (AppSettings.Instance.EmitSoundAlert)
            {
                AudioPlayer.EmitAlert();
            }
        }

        public void EmitFailure()
        {
            if (AppSettings.Instance.EmitSoundFailure)
            {
                AudioPlayer.EmitFailure();
            }
        }

        /// <summary>
        /// Camera Scanner
        /// </summary>
        /// <returns></returns>
        public async Task<ZXing.Result> ScanBarcodeAsync()
        {
            // Pushes a camera scanner page over the current page, then stays suspended on that
            // page's Completion task until the page completes it. Only then is the page popped and
            // the result returned. The scanner page must complete that task; otherwise this method
            // never resumes and the page stays on the stack.
            var cbsScanner = new CameraBarcodeScanner();
            await PushAsync(cbsScanner);
            ZXing.Result rResult = await cbsScanner.Completion.Task;
            await PopAsync();
            return rResult;
        }

        /// <summary>
        /// Pushes through the Navigation of the topmost page on the main page's stack. When the
        /// stack is empty, the call does nothing and raises no exception.
        /// </summary>
        public async Task PushAsync(Page pPage)
        {
            if (Application.Current.MainPage.Navigation.NavigationStack.Count >= 1)
            {
                await Application.Current.MainPage.Navigation.NavigationStack[Application.Current.MainPage.Navigation.NavigationStack.Count - 1].Navigation.PushAsync(pPage);
            }
        }

        /// <summary>
        /// Counterpart to PushAsync with the same empty-stack behaviour. ScanBarcodeAsync relies on
        /// the pair acting on the same navigation.
        /// </summary>
        public async Task PopAsync()
        {
            if (Application.Current.MainPage.Navigation.NavigationStack.Count >= 1)
            {
                await Application.Current.MainPage.Navigation.NavigationStack[Application.Current.MainPage.Navigation.NavigationStack.Count - 1].Navigation.PopAsync();
            }
        }

        /// <summary>
        /// Platform Specific code for mobile
        /// </summary>
        /// <param name="strUrl">URI to launch into device browser</param>
        /// <returns></returns>
        public async Task OpenBrowser(string strUrl)
        {
            // Launches the system browser through Xamarin.Essentials. A malformed URL string makes
            // the Uri constructor throw, and that exception goes to ManageExceptions like any
            // launch failure.
            try
            {
                await Browser.OpenAsync(new Uri(strUrl));
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        #endregion

        /// <summary>
        /// Grab saved license and import it for the customers
        /// </summary>
        public async Task ConfigureCustomerLicense()
        {
            // When the licensing helper is not Active, the key saved under the local config entry
            // PCSMobileLicenseKey is activated, if one is stored and not blank. The licence is
            // then checked in every case, so a trial or an already active licence is still
            // refreshed. Failures are never shown to the user: they go to the SQLite log, and if
            // that write also throws, the original exception is handed to
            // AppSettings.LogSqliteError.
            try
            {
                if (Helpers.LicensingData.Licensing.LicenseState != LicenseStatus.Active)
                {
                    var clConfig = App.Database.GetConfig("PCSMobileLicenseKey");
                    if (clConfig != null && !string.IsNullOrWhiteSpace(clConfig.ConfigValue))
                    {
                        await Helpers.LicensingData.Licensing.ActivateLicenseAsync(clConfig.ConfigValue);
                    }
                }
                await Helpers.LicensingData.Licensing.CheckLicenseAsync();

            }
            catch (Exception ex)
            {
                try
                {
                    await App.Database.AddLog(ex);
                }
                catch (Exception)
                {
                    AppSettings.Instance.LogSqliteError(ex, "");
                }
            }
        }

        /// <summary>
        /// Hosts the prompt on GetCurrentPage(), the top of the main NavigationPage stack.
        /// Prompt.PromptInputAsync takes ok and cancel before the placeholder, so the arguments are
        /// reordered here.
        /// </summary>
        public async Task<Prompt.PromptResult> PromptInputAsync(string strTitle, string strMsg, string strPlaceHolder = "", string strOk = "Ok", string strCancel = "Cancel", Keyboard kKeyboard = null, string strInitial = "")
        {
            var instance = new Prompt();

            return await instance.PromptInputAsync(GetCurrentPage(), strTitle, strMsg, strOk, strCancel, strPlaceHolder, keyboard: kKeyboard, initialValue: strInitial);
        }

        /// <summary>
        /// Returns the entered text, or an empty string on cancel, so callers cannot tell a cancel
        /// from an empty entry.
        /// </summary>
        public async Task<String> Input(string strTitle, string strMsg, string strPlaceHolder, Keyboard kKeyboard = null, string strOk = "Ok", string strCancel = "Cancel", string strInitial = "")
        {
            var strResult = await PromptInputAsync(strTitle, strMsg, strPlaceHolder, strOk, strCancel, kKeyboard, strInitial);

            if (strResult.Ok)
            {
                return strResult.Text;
            }
            return "";
        }

        /// <summary>
        /// Uses the numeric keyboard and returns -1 on cancel, so a caller cannot tell a cancel
        /// from a typed -1.
        /// </summary>
        public async Task<int> InputNumber(string strTitle, string strMsg, string strPlaceHolder = "", string strOk = "Ok", string strCancel = "Cancel")
        {
            var strResult = await PromptInputAsync(strTitle, strMsg, strPlaceHolder, strOk, strCancel, Keyboard.Numeric, "");

            if (strResult.Ok)
            {
                return strResult.Number;
            }
            return -1;
        }

        /// <summary>
        /// Returns the prompt's decimal value, or -1 on cancel. The initial value passed to the
        /// prompt is always empty.
        /// </summary>
        public async Task<decimal> InputDecimal(string strTitle, string strMsg, string strPlaceHolder, string strOk = "Ok", string strCancel = "Cancel", string strInitial = "")
        {
            var strResult = await PromptInputAsync(strTitle, strMsg, strPlaceHolder, strOk, strCancel, Keyboard.Numeric, "");

            if (strResult.Ok)
            {
                return strResult.NumberDecimal;
            }
            return -1;
        }

        /// <summary>
        /// Seeds the prompt with strDefault and returns the prompt's NumberLong value as a double,
        /// or -1 on cancel. Downgrade passes the current build minus one as the default.
        /// </summary>
        public async Task<double> InputDouble(string strTitle, string strMsg, string strPlaceHolder, string strDefault, string strOk, string strCancel)
        {
            var strResult = await PromptInputAsync(strTitle, strMsg, strPlaceHolder, strOk, strCancel, Keyboard.Numeric, strDefault);

            if (strResult.Ok)
            {
                return strResult.NumberLong;
            }
            return -1;
        }


        /// <summary>
        /// A numeric prompt that returns the long value, or -1 on cancel. ReprintReports treats -1
        /// as an invalid order ID.
        /// </summary>
        public async Task<long> InputLong(string strTitle, string strMsg, string strPlaceHolder = "", string strOk = "Ok", string strCancel = "Cancel")
        {
            var strResult = await PromptInputAsync(strTitle, strMsg, strPlaceHolder, strOk, strCancel, Keyboard.Numeric, "");

            if (strResult.Ok)
            {
                return strResult.NumberLong;
            }
            return -1;
        }

        /// <summary>
        /// Uses Acr.UserDialogs with the Password input type so the entry is masked. Returns an
        /// empty string on cancel, which the password checks treat as no attempt.
        /// </summary>
        public async Task<String> InputPassword(string strTitle, string strMsg, string strPlaceHolder, string strOk = "Ok", string strCancel = "Cancel")
        {
            var strResult = await UserDialogs.Instance.PromptAsync(strMsg, strTitle, strOk, strCancel, strPlaceHolder,
                                            Acr.UserDialogs.InputType.Password,
                                            default(System.Threading.CancellationToken?));

            if (strResult.Ok)
            {
                return strResult.Text;
            }
            return "";
        }

        /// <summary>
        /// Date picker that starts at the current date; returns null on cancel.
        /// </summary>
        public async Task<DateTime?> InputDate(string strTitle)
        {
            var strResult = await UserDialogs.Instance.DatePromptAsync(strTitle, DateTime.Now);

            if (strResult.Ok)
            {
                return strResult.SelectedDate;
            }

            return null;
        }

        /// <summary>
        /// An action sheet whose result is the tapped text: an option string, strButton1 (default
        /// "Cancel") or strButton2. Callers compare the result with those button strings, so an
        /// option whose text equals a button's text cannot be told apart from pressing that button.
        /// </summary>
        public async Task<String> Options(string strTitle, List<string> lstOptions, string strButton1 = "Cancel", string strButton2 = null)
        {
            return await CoreMethods.DisplayActionSheet(strTitle, strButton1, strButton2, lstOptions.ToArray());
        }

        /// <summary>
        /// The comparison is case-insensitive because both values are upper-cased, so "abc" matches
        /// "ABC". An empty entry, including a cancelled prompt, always fails.
        /// </summary>
        public async Task<bool> RequestPassword(string strMsg, string strTitle, string strPassword)
        {
            var password = await InputPassword(strTitle, strMsg, "", strOk: "Ok", strCancel: "Cancel");
            if (!password.IsEmpty() && strPassword.ToUpper().Equals(password.ToUpper()))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Shows the selector's text for each value and maps the tapped text back to a value by its
        /// index. Example: values A and B with labels "x" and "y"; tapping "y" gives index 1 and
        /// returns B. Duplicate labels resolve to the first match. Cancel, or text not in the list,
        /// returns default(T).
        /// </summary>
        public async Task<T> SelectFromList<T>(string strTitle, List<T> lstValues, Func<T, string> fSelector)
        {
            // display only the contextual values

            var lstOptions = lstValues.Select(fSelector).ToList();
            var strOption = await Options(strTitle, lstOptions);
            if (strOption != "Cancel")
            {
                var iIndex = lstOptions.IndexOf(strOption);
                if (iIndex > -1)
                {
                    return lstValues[iIndex];
                }
            }

            return default(T);
        }

        /// <summary>
        /// Assigns the binding context before pushing so the page's bindings resolve against the
        /// given page model. It is async void, so the caller does not wait for the modal push to
        /// finish.
        /// </summary>
        public async void ShowModal(ContentPage cpPage, BasePageModel boBindingContext)
        {
            cpPage.BindingContext = boBindingContext;
            await Application.Current.MainPage.Navigation.PushModalAsync(cpPage);
        }

        /// <summary>
        /// Pops the topmost modal from the main page's navigation.
        /// </summary>
        public async void CloseModal()
        {
            await Application.Current.MainPage.Navigation.PopModalAsync();
        }

        /// <summary>
        /// Works only when MainPage is a NavigationPage and returns null otherwise. An empty stack
        /// also gives null through LastOrDefault.
        /// </summary>
        public Page GetCurrentPage()
        {
            var current = Application.Current.MainPage as NavigationPage;
            if (current != null)
            {
                return current.Navigation.NavigationStack.LastOrDefault();
            }

            return null;
        }

        #endregion

        #region | Prompt User for Barcode | 

        /// <summary>
        /// Walks the user through linking a scanned barcode. ParseEAN normalises the raw scan, then
        /// the user chooses a product and then a supplier, and AssociateBarcode writes the link.
        /// Cancelling either search returns false without writing. A parse failure raises
        /// AlertException, which ManageExceptions shows, and the method returns false.
        /// </summary>
        public async Task<bool> PromptToAssociate(string strFullBarcode, string strSymbolName)
        {
            bool blnAssociated = false;
            try
            {
                var strBarcode = ParseEAN(strFullBarcode, strSymbolName);

                // we have to assosiate a product to this barcode
                // need to search for a product
                var pProduct = await SearchForProduct();
                if (pProduct != null)
                {
                    // need to search for supplier
                    var supplier = await SearchForSupplier();
                    if (supplier != null)
                    {
                        // The supplier's name is stored as the alternate supplier and its code
                        // drives the product-supplier link. No supplier product code is passed, so
                        // the default empty string is used.
                        blnAssociated = await AssociateBarcode(strBarcode, pProduct.ProductCode, supplier.SupplierName, supplier.SupplierCode); ;                        
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            return blnAssociated;
        }

        /// <summary>
        /// Associate the Barcode to the specified product
        /// </summary>
        /// <param name="strBarcode"></param>
        /// <param name="strProductCode"></param>
        /// <param name="strSupplier"></param>
        /// <returns></returns>
        public async Task<bool> AssociateBarcode(string strBarcode, string strProductCode, string strSupplier, string strSupplierCode, string strSupplierProductCode = "")
        {
            // Runs on its own SQL Server connection in a fixed order. It refuses a barcode that is
            // already some product's main barcode, offers to replace an existing alternate
            // barcode, inserts the new alternate barcode, and then adds the product-supplier link.
            // Returns true only when the insert succeeds.
            try
            { 
                using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // Check if barcode is associated to another product
                        var pBarcode = await Product.GetProductAsync(scConnection, strBarcode);
                        // A product whose main barcode equals strBarcode blocks the association
                        // outright. The AlertException is caught below and shows the clashing
                        // product's code, description and EAN.
                        if (pBarcode != null)
                        {
                            throw new AlertException("Product Barcode (" + strBarcode + ") already assigned to the below product:\n\nProduct Code: " + pBarcode.ProductCode + "\nDescription: " + pBarcode.ProductDescription + "\nEAN Barcode: " + pBarcode.ProductEANBarcode);

                        }

                        // Check if barcode already assigned to a different product under different alt barcode list
                        var pbBarcode = await DBSQLProductBarcode.GetProductBarcodeAsync(scConnection, strBarcode);
                        // An existing alternate barcode can be moved. No returns false, and the
                        // finally block still closes the connection. Yes deletes the old row
                        // before the new insert.
                        if (pbBarcode != null)
                        {
                            var blnContinue = await YesNoError("Alert", "The Barcode (" + pbBarcode.ProductAltEANBarcode + ") is already associated with Product: " + pbBarcode.ProductCode + ", Do you wish to replace?", "Yes", "No");

                            if (!blnContinue)
                                return false;

                            // Delete alt barcode and associate to new product / supplier below
                            await DBSQLProductBarcode.DeleteProductBarcode(scConnection, pbBarcode);
                        }

                        // Assosiate the Barcode
                        var pbProductBarcode = new ProductBarcode
                        {
                            ProductCode = strProductCode,
                            ProductAltEANBarcode = strBarcode,
                            ProductAltSupplier = strSupplier,
                            ProductAltSupplierCode = strSupplierProductCode
                        };

                        var lngResult = await DBSQLProductBarcode.InsertProductBarcode(scConnection, pbProductBarcode);
                        // A positive insert result means the row was written. Only then is the
                        // product linked to strSupplierCode with strSupplierProductCode.
                        if (lngResult > 0)
                        {
                            await DBSQLProductSuppliers.AddProductSupplier(scConnection, pbProductBarcode.ProductCode, strSupplierCode, 1, strSupplierProductCode, true);

                            return true;
                        }

                        // An insert result of zero or less is reported as an alert through the
                        // catch below, not as an unhandled error.
                        throw new AlertException("Product Barcode was not inserted into the database!");
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }

            }
            catch (Exception ex)
            {
                // Every failure ends here, including the AlertExceptions thrown above, and the
                // method returns false.
                await ManageExceptions(ex);
            }
            return false;
        }

        /// <summary>
        /// Reduces a raw scan to the numeric code used for barcode lookup, choosing a branch by
        /// length and symbology. A trimmed length of 14 or less is treated as EAN-13: it goes
        /// through EAN13Parser with the configured price-embedded format, and its product code is
        /// kept. Longer DataMatrix, GS1-128 or Code128 scans are parsed as GS1-128, keeping the
        /// value without its check digit. Anything else must itself be numeric. In every branch, a
        /// value whose ConvertToLong result is -1 counts as invalid and raises AlertException.
        /// </summary>
        public string ParseEAN(string strFullBarcode, string strSymbolName)
        {
            string strBarcode;
            // Example: a 13-digit scan takes this branch whatever its symbology. A 20-character
            // Code128 scan goes to the GS1 branch, and a 20-character scan of any other symbology
            // goes to the last branch.
            if (strFullBarcode.Trim().Length <= 14)
            {
                // Assume EAN13 Type and parse
                var epEAN = new EAN13Parser(strFullBarcode, MyDeclaration.PriceEmbeddedBarcodeFormat, strSymbolName);
                var productCode = epEAN.ProductCode;

                // Check if it's actually a number
                if (productCode.ConvertToLong() != -1)
                {
                    strBarcode = productCode;
                }
                else
                {
                    throw new AlertException("Invalid Barcode, EAN13 Barcode is invalid!");
                }

            }
            else if ((strSymbolName == "DataMatrix" || strSymbolName == "GS1-128" || strSymbolName == "Code128"))
            {
                // Parse as GS1-128 EAN

                var strParsed = BarcodeHelper.GetEAN128(strFullBarcode);
                // A missing parsed value becomes an empty string, so the numeric test below runs
                // on a string rather than null.
                string strEAN128 = strParsed.ValueBarcodeWOCheckDigit ?? "";

                if (strEAN128.ConvertToLong() != -1)
                {
                    strBarcode = strEAN128;
                }
                else
                {
                    throw new AlertException("Invalid Barcode, EAN128 barcode is invalid!");
                }

            }
            else
            {
                // Assume Product code barcode and check if the barcode is actually a number
                if (strFullBarcode.ConvertToLong() != -1)
                {
                    strBarcode = strFullBarcode;
                }
                else
                {
                    throw new AlertException("Invalid Barcode!");
                }
            }

            return strBarcode;
        }

        /// <summary>
        /// Prompt the user to Associate the barcode
        /// </summary>
        /// <param name="ex">Input Exception</param>
        /// <param name="strBarcode">Barcode to be associated</param>
        /// <param name="strSymbolName">Symbol Name (EAN13 etc)</param>
        /// <param name="strSupplier">Supplier Name</param>
        /// <returns></returns>
        public async Task ProductNotFound(Exception ex, string strBarcode, string strSymbolName, string strSupplier = "")
        {
            // Only a master operator, or any operator when AllowAllUsersToAssociate is set, is
            // offered the chance to associate the barcode, with the exception's message as the
            // Yes/No question. Yes opens SupplierBarcodeAssociationPageModel with a FullBarcode
            // carrying the raw barcode, symbology and supplier code. Other operators see a
            // not-found message naming the barcode.
            if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
            {
                if (await YesNoMessage("Alert", ex.Message))
                {
                    var fbBarcode = new FullBarcode
                    {
                        Barcode = strBarcode,
                        SymbolName = strSymbolName,
                        SupplierCode = strSupplier,
                    };

                    await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fbBarcode);
                }
            }
            else
            {
                await Alert("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor");
            }
        }

        /// <summary>
        /// Prompt user to Search for a product to be associated
        /// </summary>
        /// <returns></returns>
        public async Task<Product> SearchForProduct()
        {
            // Prompts for a search term, lists matches from the local database as "code |
            // description", and returns the full product for the chosen line. "Continue Search"
            // restarts the whole search by calling this method again, so each retry nests one more
            // call. "Cancel" returns null.
            string strCode = string.Empty;
            string strProduct = await Input("Search Product", "Search for a product to associate.", "Product Code/Description"); ;

            var lstProducts = App.Database.GetProducts(strProduct).Select(p => $"{p.ProductCode} | {p.ProductDescription}").ToList();
            var strResult = await Options("", lstProducts, "Cancel", "Continue Search");

            if (strResult == "Continue Search")
                return await SearchForProduct();
            else if (strResult == "Cancel")
                return null;
            else
            {
                // Example: "ABC123 | Beef mince" splits into "ABC123 " and " Beef mince", and the
                // trimmed first part, "ABC123", is looked up.
                var strLines = strResult.Split('|');
                if (strLines != null && strLines.Length > 0)
                {
                    strCode = strLines[0].Trim();
                }
            }

            if(!string.IsNullOrWhiteSpace(strCode))
                return App.Database.GetProduct(strCode, true);

            return null;
        }

        /// <summary>
        /// Same flow as SearchForProduct, but for suppliers, with lines formatted as "code | name".
        /// </summary>
        public async Task<Supplier> SearchForSupplier()
        {
            string strCode = string.Empty;
            string strSupplier = await Input("Search Supplier", "Search for a supplier.", "Supplier Code/Description");

            var lstSuppliers = App.Database.GetSuppliers(strSupplier).Select(p => $"{p.SupplierCode} | {p.SupplierName}").ToList();
            var strResult = await Options("", lstSuppliers, "Cancel", "Continue Search");

            if (strResult == "Continue Search")
                return await SearchForSupplier();
            else if (strResult == "Cancel")
                return null;
            else
            {
                var strLines = strResult.Split('|');
                if (strLines != null && strLines.Length > 0)
                {
                    strCode = strLines[0].Trim();
                }
            }

            if (!string.IsNullOrWhiteSpace(strCode))
                return App.Database.GetSupplier(strCode);

            return null;
        }

        /// <summary>
        /// Lists printer names from the local database, then looks the chosen name up again to get
        /// the full MobileLabelPrinter. Cancel returns null.
        /// </summary>
        public async Task<MobileLabelPrinter> SelectPrinters()
        {
            var lstPrinters = App.Database.GetPrinterNames();
            var strSelection = await Options("Select Printer", lstPrinters, "Cancel");

            if (strSelection == "Cancel")
                return null;

            return App.Database.GetMobileLabelPrinter(strSelection);
        }

        /// <summary>
        /// Same pattern for label types, returning the MobileLabelTypes entry for the chosen name.
        /// </summary>
        public async Task<MobileLabelTypes> SelectLabels()
        {
            var lstPrinters = App.Database.GetMobileLabelNames();
            var strLabels = await Options("Select Label Type", lstPrinters, "Cancel");

            if (strLabels == "Cancel")
                return null;

            return App.Database.GetMobileLabelType(strLabels);
        }

        /// <summary>
        /// Offers other locations when strLocation lacks stock. It queries the pallet locations in
        /// the default site that hold the product for intQty, on the caller's connection and
        /// optional transaction. The result is one of three things: the sentinel "Create Stock", a
        /// pallet location description, or null for a cancel or a declined prompt.
        /// </summary>
        public async Task<string> SearchForNonTraceableInStock(SqlConnection scConnection, string strProductCode, string strLocation, int intQty, int intNeeded, SqlTransaction stTransaction = null)
        {
            string strDesc = string.Empty;
            // Example: intNeeded 5 with strLocation "A1" gives "Create Needed Stock (5) in A1".
            // The same text becomes the action sheet's second button and is compared with the
            // result below.
            string strCreateStock = $"Create Needed Stock ({intNeeded}) in {strLocation}";
            var lstPallets = await PalletLocation.GetPalletLocationInStockAsync(scConnection, stTransaction, strProductCode, intQty, AppSettings.Instance.DefaultSite);
            // When no location has stock, Yes gives the "Create Stock" sentinel and No gives null.
            if(lstPallets.Count == 0)
            {
                if (await YesNoMessage("No Stock", $"Product ({strProductCode}) is out of stock in all locations! " + strCreateStock + "?"))
                    return "Create Stock";
                else
                    return null;
            }

            // Lines read "description | in-stock"; only the description part is returned, trimmed.
            var lstPalletLocations = lstPallets.Select(p => $"{p.PalletLocationDescription} | {p.InStock}").ToList();

            var strResult = await Options("Not enough stock in " + strLocation + ", Select Location.", lstPalletLocations, "Cancel", strCreateStock);
       
            if (strResult == "Cancel")
                return null;
            else
            {
                if (strResult == strCreateStock)
                {
                    strDesc = "Create Stock";
                }
                else
                {
                    var strLines = strResult.Split('|');
                    if (strLines != null && strLines.Length > 0)
                    {
                        strDesc = strLines[0].Trim();
                    }
                }

            }

            if (!string.IsNullOrWhiteSpace(strDesc))
                return strDesc;

            return null;
        }

        /// <summary>
        /// Lines are sorted by package code. Returns only the package code of the chosen line, or
        /// null when there are no packages or the user cancels.
        /// </summary>
        public async Task<string> SelectPackage()
        {
            var lstPackages = App.Database.GetPackages();

            if (lstPackages.Count == 0)
                return null;

            var lstPackageCodes = lstPackages.OrderBy(i => i.fldPackageCode).Select(i => $"{i.fldPackageCode} | {i.fldPackageDescription}").ToList();

            var strResult = await Options("Select Package", lstPackageCodes, "Cancel");

            if (strResult == "Cancel")
                return null;
            return strResult.Split('|')[0].Trim();
        }

        /// <summary>
        /// Lines are ordered fresh before frozen, then by package code descending, and shaped as
        /// "code | FRESH or FROZEN | best-before offset". The chosen line is split back apart: "P1
        /// | FROZEN | 30" gives code "P1" and fresh false, and those two values together with
        /// strProductCode select the ProductExpiry. The offset part is for display only.
        /// </summary>
        public async Task<ProductExpiry> SelectProductExpiry(string strProductCode)
        {
            var lstProductExpiries = App.Database.GetProductExpiries(strProductCode);

            if (lstProductExpiries.Count == 0)
                return null;

            var lstOptions = lstProductExpiries
                .OrderByDescending(i => i.fldProductFresh)
                .ThenByDescending(i => i.fldPackageCode)
                .Select(i => $"{i.fldPackageCode} | {BooleanToYesNo(i.fldProductFresh, "FRESH", "FROZEN")} | {i.fldProductBestBeforeOffset}").ToList();

            var strResult = await Options("Select Package", lstOptions, "Cancel");

            if (strResult == "Cancel")
                return null;
            var strSplit = strResult.Split('|');
            var strPackageCode = strSplit[0].Trim();
            var blnFresh = YesNoToBoolean(strSplit[1].Trim(), "FRESH", "FROZEN");

            return App.Database.GetProductExpiry(strProductCode, blnFresh, strPackageCode);
      
        }

        /// <summary>
        /// Lists the products sharing the barcode's family, sorted by code, and returns the chosen
        /// product code, or null when there are none or the user cancels.
        /// </summary>
        public async Task<string> SelectProductFamily(string strBarcode)
        {
            var lstProducts = App.Database.GetProductsByFamily(strBarcode);

            if (lstProducts.Count == 0)
                return null;

            var lstProductCodes = lstProducts.OrderBy(i => i.ProductCode).Select(i => $"{i.ProductCode} | {i.ProductDescription}").ToList();

            var strResult = await Options("Select Product", lstProductCodes, "Cancel");

            if (strResult == "Cancel")
                return null;
            return strResult.Split('|')[0].Trim();
        }

        /// <summary>
        /// Lets a caller test for family members without showing any UI.
        /// </summary>
        public bool CheckProductFamily(string strBarcode)
        {
            return App.Database.HasProductsByFamily(strBarcode);
        }

        /// <summary>
        /// Passes the EAN as init data to the family selection page model.
        /// </summary>
        public async Task SelectProductFamilyWithQty(string strEAN)
        {
            await CoreMethods.PushPageModel<Views.Products.ProductFamilySelectionPageModel>(strEAN);
        }

        #endregion
       

        #region | Helper Functions |

        /// <summary>
        /// True gives strYes and false gives strNo; SelectProductExpiry uses "FRESH" and "FROZEN".
        /// </summary>
        public string BooleanToYesNo(bool blnValue, string strYes = "Yes", string strNo = "No")
        {
            if (blnValue == false)
                return strNo;

            return strYes;

        }

        /// <summary>
        /// True only on an exact, case-sensitive match with strYes. strNo is not consulted, so
        /// "fresh" or any other text yields false.
        /// </summary>
        public bool YesNoToBoolean(string strValue, string strYes = "Yes", string strNo = "No")
        {
            return strValue == strYes;
        }

        /// <summary>
        /// Chooses a label type, then a printer, then asks for the ID and copy count, and sends the
        /// job through the SQL Server print routine. The ID prompt's wording follows the label:
        /// CartonLabel asks for a Serial No, PalletLabel for a Pallet ID, CustomerLabel for an
        /// Order ID, and any other label for a plain ID. The overlay is shown before the first
        /// prompt and cleared in finally.
        /// </summary>
        public async void Reprint()
        {
            await ScreenLoading("Loading...");
            try
            {

                var mltLabel = await SelectLabels();
                if (mltLabel != null)
                {
                    var mlpPrinter = await SelectPrinters();
                    if (mlpPrinter != null)
                    {
                        var strIDType = "ID";
                        if (mltLabel.LabelName.Equals("CartonLabel"))
                            strIDType = "Serial No";
                        else if (mltLabel.LabelName.Equals("PalletLabel"))
                            strIDType = "Pallet ID";
                        else if (mltLabel.LabelName.Equals("CustomerLabel"))
                            strIDType = "Order ID";

                        var strID = await Input("Print " + strIDType, "Enter " + strIDType + " to print", "Enter " + strIDType, null, "Ok", "Cancel");
                        if (strID != null)
                        {
                            var strPrintQty = await Input("Print Qty", "Enter print qty", "Enter Qty", Keyboard.Numeric, "Ok", "Cancel");
                            if (strPrintQty != null)
                            {
                                // Check to see if qty is valid number
                                var intPrintQty = strPrintQty.ConvertToInteger();
                                // Any negative parsed quantity falls back to one copy; for
                                // example, -1 prints 1.
                                if (intPrintQty < 0)
                                    intPrintQty = 1;

                                var result = await DBSQLMobileLabelPrinter.PrintLabelAsync(AppSettings.Instance.SQLConnectionString, mlpPrinter.MobileLabelPrinterID, strID, mltLabel.LabelName, intPrintQty);
                                // A positive result from the print call counts as success. Zero or
                                // less becomes an AlertException, which ManageExceptions shows as
                                // an alert.
                                if (result > 0)
                                {
                                    await Alert("Printed Label", $"Label sent to printer.\n\nLabel: {mltLabel.LabelName}\n{strIDType}: {strID}\nPrinter: {mlpPrinter.Name}\nPrint Qty: {intPrintQty}");
                                }
                                else
                                {
                                    throw new AlertException("Printing has failed!");
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }

        }

        /// <summary>
        /// Fetches the invoice PDF for lngOrderID from the web service and opens it in the device's
        /// viewer. The service URL and API key must both be set; otherwise an alert is shown and
        /// nothing is fetched. The file name comes from the order ID, so order 42 gives
        /// Invoice_42.pdf. With blnSaveToDownloads, the platform service writes the file and
        /// returns its path. Otherwise the file goes to the app cache directory, where
        /// File.WriteAllBytes replaces any earlier file of the same name. A null response shows an
        /// alert. Exceptions are not caught and reach the caller.
        /// </summary>
        public async Task PrintInvoice(long lngOrderID, bool blnSaveToDownloads = false)
        {            
            string strFileName = string.Format("Invoice_{0}.pdf", lngOrderID);

            if (AppSettings.Instance.PCSWebServiceUrl.IsEmpty() || AppSettings.Instance.PCSWebServiceApiKey.IsEmpty())
            {
                await Alert("Error", "Web Service URL or API Key not configured!");
                return;
            }

            byte[] ReportData = await ReportServiceRequest.GetInvoiceCrystalReportPDF(AppSettings.Instance.PCSWebServiceUrl, AppSettings.Instance.PCSWebServiceApiKey, lngOrderID);

            if (ReportData != null)
            {
                string filePath;
                if (blnSaveToDownloads)
                {
                    filePath = DependencyService.Get<IAndroidMethods>().WriteBytesToFile(strFileName, ReportData);
                    await Launcher.OpenAsync(new OpenFileRequest
                    {
                        File = new ReadOnlyFile(filePath)
                    });
                }
                else
                {
                    // now write the pdf to an external location and open the pdf viewer on the device
                    filePath = Path.Combine(FileSystem.CacheDirectory, strFileName);

                    File.WriteAllBytes(filePath, ReportData);
                    await Launcher.OpenAsync(new OpenFileRequest
                    {
                        File = new ReadOnlyFile(filePath)
                    });
                }
            }
            else
            {
                await Alert("Error", "No report returned from web service!");
               
            }
        }

        /// <summary>
        /// Prompt user for OrderID to reprint
        /// </summary>
        public async void ReprintReports()
        {
            // Asks for an order ID and opens its invoice PDF from the cache directory, in the same
            // way as PrintInvoice's non-downloads path. A cancelled prompt returns -1 and lands in
            // the "Invalid OrderID!" alert; 0 and above are sent to the service. Exceptions go to
            // ManageExceptions, and the overlay is cleared in finally.
            try
            {
                await ScreenLoading("Loading...");

                // Prompt for OrderID
                long lngOrderID = await InputLong("Print Report", "Enter OrderID to print", "Enter OrderID");

                if (lngOrderID > -1)
                {
                    byte[] ReportData = await ReportServiceRequest.GetInvoiceCrystalReportPDF(AppSettings.Instance.PCSWebServiceUrl, AppSettings.Instance.PCSWebServiceApiKey, lngOrderID);

                    if (ReportData != null)
                    {
                        string strFileName = string.Format("Invoice_{0}.pdf", lngOrderID);

                        // now write the pdf to an external location and open the pdf viewer on the device
                        string strCacheFolder = FileSystem.CacheDirectory;
                        string filePath = Path.Combine(strCacheFolder, strFileName);

                        File.WriteAllBytes(filePath, ReportData);
                        await Launcher.OpenAsync(new OpenFileRequest
                        {
                            File = new ReadOnlyFile(filePath)
                        });
                    }
                    else
                    {
                        await Alert("Error", "No report returned from web service!");

                    }

                }
                else
                {
                    await Alert("Error", "Invalid OrderID!");

                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Email Serivce
        /// </summary>
        /// <param name="lngOrderID"></param>
        /// <returns></returns>
        public async Task EmailInvoice(long lngOrderID, byte[] abtSignature, string strAcceptedBy, long lngCreditID)
        {
            // Requires the service URL and API key, as PrintInvoice does, then passes the order,
            // signature bytes, acceptor name and credit ID to the email service. No result is
            // checked, and exceptions reach the caller.
            if (AppSettings.Instance.PCSWebServiceUrl.IsEmpty() || AppSettings.Instance.PCSWebServiceApiKey.IsEmpty())
            {
                await Alert("Error", "Web Service URL or API Key not configured!");
                return;
            }

            await EmailServiceRequest.SendEmailInvoiceReport(AppSettings.Instance.PCSWebServiceUrl, AppSettings.Instance.PCSWebServiceApiKey, lngOrderID,
                                                                        abtSignature, strAcceptedBy, lngCreditID);

        }


        /// <summary>
        /// Replaces the local Transaction table with rows read from SQL Server. The table is
        /// dropped and recreated before any row is converted, and the converted rows are inserted
        /// in one call after the loop. A row that fails conversion therefore leaves the local table
        /// empty, and the error goes to ManageExceptions.
        /// </summary>
        public async Task DownloadUnSoldTransactions()
        {
            await ScreenLoading("Downloading");
            try
            {

                var lstTransactions = new List<Transaction>() { };

                using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    var dtTransactions = await Transaction.GetDataTable(scConnection);
                    int intTotalRecords = dtTransactions.Rows.Count;
                    await App.Database.DropCreateTable(typeof(Transaction));

                    for (int i = 0; i < intTotalRecords; i++)
                    {

                        DataRow drCurrent = dtTransactions.Rows[i];

                        // Columns are mapped by name. TransactionID goes through ConvertToLong,
                        // and the two dates go through Convert.ToDateTime, which throws for DBNull
                        // or unparsable values.
                        var tNew = new Transaction
                        {
                            TransactionID = drCurrent["fldTransactionID"].ToString().ConvertToLong(),
                            ProductCode = drCurrent["fldProductCode"].ToString(),
                            ExternalSerial = drCurrent["fldExternalSerial"].ToString(),
                            TransactionExpiryDate = Convert.ToDateTime(drCurrent["fldTransactionExpiryDate"]),
                            TransactionDateTime = Convert.ToDateTime(drCurrent["fldTransactionDateTime"])
                        };

                        lstTransactions.Add(tNew);
                    }

                    await App.Database.InsertTransactions(lstTransactions);

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reverses a sub-operation sale inside the caller's connection and transaction; the caller
        /// commits or rolls back, and nothing here does either. The steps run in this order: recall
        /// sub-ops by serial, remove any kill and its batch details, restock the product, mark the
        /// carton unsold, recall the transaction, then refresh the pallet.
        /// </summary>
        public async Task RecallSubOp(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngTransactionID, decimal decQty, decimal decWgt)
        {
            await DBSQLSubOperationDeleted.RecallSubOpsBySerial(scConnection, stTransaction, lngTransactionID);
            // The transaction ID is used as the RFID text to find the latest kill. A result above
            // -1 means one exists, and its batch details are deleted before the kill row itself.
            long lngKillNumber = await DBSQLKill.GetLatestKillNumberByRFIDAsync(scConnection, stTransaction, lngTransactionID.ToString());
            if (lngKillNumber > -1)
            {
                await DBSQLBatchDetails.DeleteByKillAsync(scConnection, stTransaction, lngKillNumber);
                await DBSQLKill.DeleteAsync(scConnection, stTransaction, lngKillNumber);
            }

            // Restock the Product for the deleted transaction
            decimal decLevel = await DBSQLProduct.GetCurrentLevelAsync(scConnection, stTransaction, strProductCode);
            // Restocking adds the recalled amounts to the current levels: a level of 10 and weight
            // of 25.5, with decQty 2 and decWgt 4.5, become 12 and 30.
            decimal decLevelWeight = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, stTransaction, strProductCode);
            await DBSQLProduct.UpdateProductLevelAsync(scConnection, stTransaction, strProductCode, decLevel + decQty, decLevelWeight + decWgt);

            // Unsell the Carton
            await DBSQLPalletDetail.MarkCartonAsUnSoldAsync(scConnection, stTransaction, lngTransactionID);

            // Recall the transaction
            await DBSQLTransaction.RecallTransactionAsSubOpAsync(scConnection, stTransaction, lngTransactionID);

            // Update the Pallet Details  
            await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, lngTransactionID);
        }

        /// <summary>
        /// Reads the numeric build version through the Android platform service. Downgrade
        /// subtracts one from it to get its default.
        /// </summary>
        public double GetAppVersion()
        {
            return DependencyService.Get<IAndroidMethods>().GetAppVersion();
        }

        #endregion


        #region | Debuging |

        /// <summary>
        /// Sends a test of the no-product email. It reads seven SMTP settings from the local config
        /// table, leaving any missing key as an empty string, and shows them in an alert. It then
        /// asks the web service to send a message whose subject and body are both "TEST". A
        /// non-empty "Error" entry in the returned dictionary becomes an AlertException, shown by
        /// ManageExceptions.
        /// </summary>
        public async void SendNoProductEmail()
        {
            var strSmtpUser = "";
            var strSmtpPassword = "";
            var strSmtpPort = "";
            var strSmtpServer = "";
            var strSmtpFrom = "";
            var strSmtpSSL = "";
            var strSmtpTo = "";
            var strSubject = "TEST";

            try
            {
                var cConfig = App.Database.GetConfig("SMTPUserNoProduct");

                if (cConfig != null)
                {
                    strSmtpUser = cConfig.ConfigValue;
                }

                cConfig = App.Database.GetConfig("SMTPPasswordNoProduct");
                if (cConfig != null)
                {
                    strSmtpPassword = cConfig.ConfigValue;

                }

                cConfig = App.Database.GetConfig("SMTPPort");
                if (cConfig != null)
                {
                    strSmtpPort = cConfig.ConfigValue;
                }

                cConfig = App.Database.GetConfig("SMTPServer");
                if (cConfig != null)
                {
                    strSmtpServer = cConfig.ConfigValue;
                }

                cConfig = App.Database.GetConfig("SMTPEmailFROMNoProduct");
                if (cConfig != null)
                {
                    strSmtpFrom = cConfig.ConfigValue;
                }

                cConfig = App.Database.GetConfig("SMTPEnableSSL");
                if (cConfig != null)
                {
                    strSmtpSSL = cConfig.ConfigValue;
                }

                cConfig = App.Database.GetConfig("SMTPEmailToNoProduct");
                if (cConfig != null)
                {
                    strSmtpTo = cConfig.ConfigValue;
                }


                // Tabs in the subject become spaces and CRLF pairs become tabs. "TEST" contains
                // neither, so it is sent unchanged.
                var nvcQuery = new System.Collections.Specialized.NameValueCollection
                {
                    { "SmtpUser", strSmtpUser },
                    { "SmtpPassword", strSmtpPassword },
                    { "SmtpPort", strSmtpPort },
                    { "SmtpServer", strSmtpServer },
                    { "SmtpSSL", strSmtpSSL },
                    { "To", strSmtpTo },
                    { "SmtpFrom", strSmtpFrom },
                    { "Subject", strSubject.Replace("\t", " ").Replace("\r\n", "\t") },
                    { "Message", strSubject }
                };


                await Alert("Sending Email: " +
                            "\nUser:" + strSmtpUser + "" +
                            "\nPass:" + strSmtpPassword + "" +
                            "\nPort:" + strSmtpPort + "" +
                            "\nServer:" + strSmtpServer + "" +
                            "\nSSL:" + strSmtpSSL + "" +
                            "\nTo:" + strSmtpTo + "" +
                            "\nFrom:" + strSmtpFrom
                      );

                // Called synchronously; the alert above has already been dismissed before the
                // request starts.
                var dicReturn = PCSApi.SendEmailNoProduct(AppSettings.Instance.PCSWebServiceUrl, AppSettings.Instance.PCSWebServiceApiKey, nvcQuery);

                if (dicReturn.ContainsKey("Error") && dicReturn["Error"].ToString() != "")
                {
                    throw new AlertException(dicReturn["Error"].ToString());
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        #endregion

        #region | ENUM | 

        public enum CreateOrder
        {
            Pick,
            Adjust,
            Create
        }
        #endregion


        /// <summary>
        /// Parses without regard to case, so "zebraring" gives ZebraRing. Enum.Parse throws
        /// ArgumentException for a name that matches no member.
        /// </summary>
        public static T ParseEnum<T>(string value)
        {
            return (T)Enum.Parse(typeof(T), value, true);
        }

        public class EmailOrderCredit
        {
            public long OrderID { get; set; }
            public long CreditID { get; set; }
            public bool Email { get; set; }
            public bool ReturnToRootAfterSubmission { get; set; }
            public bool QuickSubmission { get; set; }
            public bool Reprint { get; set; }
        }

        private delegate void UpdateLicenseStateDelegate();

        /// <summary>
        /// Declared new, hiding an inherited GetConfig. The key is looked up in the local SQLite
        /// config first, and a found entry is returned as it is. When the key is missing, a Config
        /// holding strDefault and strDesc is inserted into the SQL Server config table on
        /// scConnection and returned. An insert result below 1 throws AlertException. The default
        /// is not written to the local table here.
        /// </summary>
        public async new Task<Config> GetConfig(SqlConnection scConnection, string strKey, string strDefault, string strDesc)
        {
            // Get local SQLite Config table
            Config cConfig = App.Database.GetConfig(strKey);

            // If null, check cloud Database
            if (cConfig == null)
            {
                cConfig = new Config
                {
                    ConfigKey = strKey,
                    ConfigValue = strDefault,
                    ConfigDescription = strDesc
                };

                // Insert default value for cloud database
                var lngSuccess = await DBSQLConfig.InsertConfigAsync(scConnection, cConfig);

                if (lngSuccess < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            return cConfig;
        }

        /// <summary>
        /// Returns false unless a config entry is found and its value converts to true with
        /// ConvertToBoolean. Errors from GetConfig, including a failed default insert, reach the
        /// caller.
        /// </summary>
        public async Task<bool> GetConfigBoolean(SqlConnection scConnection, string strKey, string strDefault, string strDesc)
        {
            bool blnValue = false;

            var cConfig = await GetConfig(scConnection, strKey, strDefault, strDesc);

            if (cConfig != null)
            {
                blnValue = cConfig.ConfigValue.ConvertToBoolean();
            }


            return blnValue;
        }

        #region | Checkpoint Logging | 


        /// <summary>
        /// Logging a specific checkpoint
        /// </summary>
        public async void StartCheckPoint()
        {
            // Writes the start marker to the debug log through the platform file service, but only
            // while CheckpointLoggingActive is on. Failures are logged without a dialog, though
            // ManageExceptions still plays the failure sound.
            try
            {
                if (AppSettings.Instance.CheckpointLoggingActive)
                {
                    DependencyService.Get<IAndroidMethods>().WriteToFile(m_strDebugLogFilename, "---LOG START---\n");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }

        /// <summary>
        /// Logging a specific checkpoint
        /// </summary>
        public async void EndCheckPoint()
        {
            // Appends the end marker under the same switch and error handling as StartCheckPoint.
            try
            {
                if (AppSettings.Instance.CheckpointLoggingActive)
                {
                    DependencyService.Get<IAndroidMethods>().AppendToFile(m_strDebugLogFilename, "---LOG END---\n");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }

        /// <summary>
        /// Logging a specific checkpoint
        /// </summary>
        /// <param name="strLog"></param>
        public async void LogCheckpoint(string strLog)
        {
            // Appends strLog followed by a newline. It is async void, so callers never wait on the
            // write or see errors from it.
            try
            {
                if (AppSettings.Instance.CheckpointLoggingActive)
                {
                    DependencyService.Get<IAndroidMethods>().AppendToFile(m_strDebugLogFilename, strLog + "\n");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }


        #endregion

        /// <summary>
        /// Initialise the Hardware Scanner
        /// </summary>
        /// <returns></returns>
        public async Task InitialiseScannerAsync()
        {
            // Returns at once when the user has chosen to have no hardware scanner. Otherwise, the
            // QR and UPC-A translation settings are copied to the scanner helper before the first
            // InitAsync call, which passes no device type. Only when that leaves no scanner
            // available and the helper says a manual choice is needed does the user pick a type. A
            // pick retries InitAsync with that type and reports success or failure; a cancel
            // leaves the scanner uninitialised.
            if (AppSettings.Instance.NoHardwareScanner == true)
                return;

            Helpers.HardwareScanner.HardwareScannerEnableQRCode = AppSettings.Instance.QRCodeEnabled;
            Helpers.HardwareScanner.HardwareScannerTranslateUPCAToEAN13 = AppSettings.Instance.TranslateUPCAToEAN13;
            await Helpers.HardwareScanner.InitAsync(null);
            
            if (!Helpers.HardwareScanner.HardwareScannerAvailable && Helpers.HardwareScanner.HardwareScannerRequireManual)
            {
                var dtType = await ChooseDeviceType();
                if (dtType != null)
                {
                    await Helpers.HardwareScanner.InitAsync(dtType);

                    if (Helpers.HardwareScanner.HardwareScannerAvailable)
                    {
                        await Alert($"Scanner Connected ({dtType})");
                    }
                    else
                    {
                        await Alert($"Unable to connect to scanner ({dtType}), Please contact your supervisor!");
                    }

                }

            }
        }

        /// <summary>
        /// Selection of device life
        /// </summary>
        /// <returns></returns>
        public async Task<Valtatia.Xamarin.HardwareBarcode.DeviceType?> ChooseDeviceType()
        {
            // Offers four device types by their enum names, so the chosen text parses straight
            // back into the enum. "None" sets NoHardwareScanner, which makes later
            // InitialiseScannerAsync calls return early, and returns null. "Cancel", or any text
            // outside the list, also returns null without changing settings.
            Valtatia.Xamarin.HardwareBarcode.DeviceType? dtType = null;
            List<string> lstTypes = new List<string>
            {
                Valtatia.Xamarin.HardwareBarcode.DeviceType.DolphinDevKit.ToString(),
                Valtatia.Xamarin.HardwareBarcode.DeviceType.HoneywellRFD.ToString(),
                Valtatia.Xamarin.HardwareBarcode.DeviceType.ZebraIT40XXX.ToString(),
                Valtatia.Xamarin.HardwareBarcode.DeviceType.ZebraRing.ToString()
            };
            var dtSelection = await CoreMethods.DisplayActionSheet("Choose Device Type, if cancel scanner will not function, none will disable scanner!", "Cancel", "None", lstTypes.ToArray());
            
            if (dtSelection == "None")
            {
                AppSettings.Instance.NoHardwareScanner = true;
                return null;
            }

            if (lstTypes.Contains(dtSelection))
                dtType = ParseEnum<Valtatia.Xamarin.HardwareBarcode.DeviceType>(dtSelection);
            else
                dtType = null;

            return dtType;
        }

        #region | ProgressDialogs | 

        /// <summary>
        /// Standard screen loading for a single simple async operation. 
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        protected async Task ScreenLoading(string message = "Loading...")
        {
            // Raises the loading overlay at 0.7 opacity with the given message, disables the page,
            // and pauses the hardware scanner so scans are not delivered mid-operation. Pair each
            // call with ScreenFinished, normally in a finally block, or the page stays disabled
            // and the scanner off. The 50 ms delay yields so the overlay can render before the
            // caller's work begins.
            LoadingOpacity = 0.7;
            LoadingText = message;
            IsPageEnabled = false;
            IsBusy = true;
            Helpers.HardwareScanner.Disable();
            await Task.Delay(50);
        }

        /// <summary>
        /// Screen Finished
        /// </summary>
        protected void ScreenFinished()
        {
            // make screen available again
            LoadingOpacity = 0;
            // Reverses ScreenLoading: opacity goes to 0, the page is enabled, busy is turned off,
            // and the hardware scanner is re-enabled. LoadingText keeps its last message.
            IsPageEnabled = true;
            IsBusy = false;
            Helpers.HardwareScanner.Enable();
        }

        /// <summary>
        /// Load Progress bar
        /// </summary>
        /// <returns></returns>
        protected async Task LoadProgressBar()
        {
            // Loading progress Bar
            IsPageEnabled = false;
            // Disables the page and shows the progress-bar overlay, leaving IsBusy and the scanner
            // untouched; pair it with HideProgressBar.
            ProgressBarBusy = true;
            await Task.Delay(50);
        }

        /// <summary>
        /// Hide the Progress Bar
        /// </summary>
        protected void HideProgressBar()
        {
            // Also clears both abort flags, so the next progress run starts without a pending
            // abort.
            IsPageEnabled = true;
            ProgressBarBusy = false;
            AbortProgressBar = false;
            AbortSecondProgressBar = false;
        }
        #endregion

        /// <summary>
        /// The event-handler form of logging out: it does the same pop-then-switch as LogOut, but
        /// with no confirmation and no overlay.
        /// </summary>
        public async void AutoLogout(object sender, EventArgs e)
        {
            await CoreMethods.PopToRoot(true);
            CoreMethods.SwitchOutRootNavigation("LoginContainer");

        }

        /// <summary>
        /// Event handler that recomputes the licence display through UpdateLicenseState.
        /// </summary>
        public void m_lLicensing_LicenseUpdated(object sender, EventArgs e)
        {
            UpdateLicenseState();
        }

        /// <summary>
        /// Maps the licensing helper's status onto AppSettings.LicenseActive, the LicenseState text
        /// and IsLicense. Trial and Active count as licensed; Inactive and any other status count
        /// as unlicensed. MyDeclaration.RefreshMenu is set only when the licensed flag changes:
        /// going from unlicensed to InTrial sets it, while Active after Active leaves it alone.
        /// Expiry times are converted from UTC to local time and shown as yyyy/MM/dd HH:mm:ss.
        /// </summary>
        public void UpdateLicenseState()
        {
            // Cache the previous state
            var blnPreviousState = AppSettings.Instance.LicenseActive;

            switch (Helpers.LicensingData.Licensing.LicenseState)
            {
                case LicenseStatus.InTrial:
                    AppSettings.Instance.LicenseActive = true;
                    if (!blnPreviousState)
                        MyDeclaration.RefreshMenu = true;
                    LicenseState = "Trial, expires " + Helpers.LicensingData.Licensing.ExpiryUTC.ToLocalTime().ToString("yyyy/MM/dd HH:mm:ss");
                    break;
                case LicenseStatus.Active:
                    AppSettings.Instance.LicenseActive = true;
                    if (!blnPreviousState)
                        MyDeclaration.RefreshMenu = true;

                    if (Helpers.LicensingData.Licensing.ExpiryUnlimited)
                        LicenseState = "License is valid, no expiry";
                    else
                        LicenseState = "License is valid, expires " + Helpers.LicensingData.Licensing.ExpiryUTC.ToLocalTime().ToString("yyyy/MM/dd HH:mm:ss");
                    break;
                case LicenseStatus.Inactive:
                    AppSettings.Instance.LicenseActive = false;
                    if (blnPreviousState)
                        MyDeclaration.RefreshMenu = true;
                    LicenseState = "Your license has expired, new license key required.";
                    break;
                default:
                    AppSettings.Instance.LicenseActive = false;
                    if (blnPreviousState)
                        MyDeclaration.RefreshMenu = true;
                    LicenseState = "Error invalid License state!";
                    break;
            }
            IsLicense = AppSettings.Instance.LicenseActive;
        }

        public void Backup()
        {
            AppSettings.AutoBackup();
        }

        #region | Commands | 

        /// <summary>
        /// A new Command is built on every read of this property. It shows the overlay, pushes
        /// DownloadPageModel, and clears the overlay in finally once the push has completed, so
        /// this page is usable again when the user navigates back.
        /// </summary>
        public Command DownloadDataCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {

                        await ScreenLoading("Please Wait ...");
                        await Task.Delay(50);
                        await CoreMethods.PushPageModel<DownloadPageModel>(true);

                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Same pattern as DownloadDataCommand, but it pushes PrintersPageModel.
        /// </summary>
        public Command PrintersCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        await ScreenLoading("Please Wait ...");
                        await CoreMethods.PushPageModel<PrintersPageModel>(true);

                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Gated by the settings password, using the same case-insensitive comparison as
        /// RequestPassword. An empty or cancelled entry does nothing, and a wrong one shows
        /// "Password invalid!". The overlay appears only after a correct password.
        /// </summary>
        public Command SettingCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {

                        var password = await InputPassword("Settings Password", "Please enter the settings password...", "", strOk: "Ok", strCancel: "Cancel");
                        if (!password.IsEmpty())
                        {
                            if (AppSettings.Instance.SettingsPassword.ToUpper().Equals(password.ToUpper()))
                            {
                                await ScreenLoading("Please Wait ...");
                                await Task.Delay(50);
                                await CoreMethods.PushPageModel<SettingPageModel>(true);
                            }
                            else
                            {
                                await Alert("Alert", "Password invalid!", "Ok");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Same password gate as SettingCommand, but it opens DatabaseSettingPageModel.
        /// </summary>
        public Command DatabaseSettingCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {

                        var password = await InputPassword("Settings Password", "Please enter the settings password...", "", strOk: "Ok", strCancel: "Cancel");
                        if (!password.IsEmpty())
                        {
                            if (AppSettings.Instance.SettingsPassword.ToUpper().Equals(password.ToUpper()))
                            {
                                await ScreenLoading("Please Wait ...");
                                await CoreMethods.PushPageModel<DatabaseSettingPageModel>(true);
                            }
                            else
                            {
                                await Alert("Alert", "Password invalid!", "Ok");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Deletes Old Stocktakes
        /// </summary>
        public Command DeleteOldStocktakeCommand { get; }

        /// <summary>
        /// Check for an update
        /// </summary>
        public Command CheckForUpdateCommand { get; }

        /// <summary>
        /// Load licensing page model
        /// </summary>
        public Command LicenseCommand { get; }

        /// <summary>
        /// After confirmation, closes the app through the platform service, but only on Android; on
        /// other platforms a Yes has no effect.
        /// </summary>
        public Command CloseAppCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        if (await Alert("Alert", "Are you sure you wish to exit the app.", "Yes", "No"))
                        {
                            if (Device.RuntimePlatform == Device.Android)
                                DependencyService.Get<IAndroidMethods>().CloseApp();
                        }
                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Logs out of the system
        /// </summary>
        public Command LogOutCommand { get; }

        /// <summary>
        /// Views the Logs
        /// </summary>
        public Command LogsCommand { get; }

        /// <summary>
        /// Shows the overlay, pushes LogPageModel, and clears the overlay in finally.
        /// </summary>
        private async void Logs()
        {
            try
            {
                await ScreenLoading("Please Wait ...");
                await CoreMethods.PushPageModel<LogPageModel>(true);

            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SqliteLogsCommand { get; }

        /// <summary>
        /// Shows the text held in AppSettings.Instance.SqliteErrors in a plain alert.
        /// </summary>
        private async void SqliteLogs()
        {
            try
            {
                await Alert("Sqlite Logs", AppSettings.Instance.SqliteErrors, "OK");
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ClearCacheCommand { get; }

        /// <summary>
        /// After confirmation, clears cached transactions, order details and pallets from the local
        /// database, in that order. A failure in one step skips the rest and goes to
        /// ManageExceptions.
        /// </summary>
        private async void ClearCache()
        {
            try
            {
                if (await YesNoMessage("Clear Cache", "Are you sure you wish to clear cache?", "Yes", "No"))
                {
                    await ScreenLoading("Clearing ...");

                    await App.Database.DeleteCacheTransactions();
                    await App.Database.DeleteCacheOrderDetails();
                    await App.Database.DeleteCachePallets();
                    await Alert("Cleared", "Cache Cleared!", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ClearPalletCacheCommand { get; }

        /// <summary>
        /// Narrower than ClearCache: only cached pallet details are removed.
        /// </summary>
        private async void ClearPalletCache()
        {
            try
            {
                if (await YesNoMessage("Clear Cache", "Are you sure you wish to clear cache?", "Yes", "No"))
                {
                    await ScreenLoading("Clearing ...");
                    await App.Database.DeleteCachePalletDetails();
                    await Alert("Cleared", "Cache Cleared!", "OK");
                }

            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SQLTestingCommand { get; }

        /// <summary>
        /// Same settings-password gate as SettingCommand, but without an overlay. Errors use the
        /// custom-text path of ManageExceptions.
        /// </summary>
        private async void SQLTesting()
        {
            try
            {
                var password = await InputPassword("Settings Password", "Please enter the settings password...", "", strOk: "Ok", strCancel: "Cancel");
                if (!password.IsEmpty())
                {
                    if (AppSettings.Instance.SettingsPassword.ToUpper().Equals(password.ToUpper()))
                    {
                        await CoreMethods.PushPageModel<SQLTestingPageModel>(true);
                    }
                    else
                    {
                        await Alert("Alert", "Password invalid!", "Ok");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        public Command PingTestingCommand { get; }

        /// <summary>
        /// Opens the ping test page; no password is required.
        /// </summary>
        private async void PingTesting()
        {
            try
            {
                await CoreMethods.PushPageModel<PingTestingPageModel>(true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        public Command OpenUpdatePageCommand { get; }

        /// <summary>
        /// Camera Scanner
        /// </summary>
        public Command CameraScannerCommand { get; }

        /// <summary>
        /// A null result is ignored; otherwise the scan goes to the top page's listener. The
        /// scanner page has already been popped by then, so the listener is the page that opened
        /// the scanner.
        /// </summary>
        private async void CameraScanner()
        {
            ZXing.Result result = await ScanBarcodeAsync();
            if (result != null)
            {
                CameraScannerEvent(result);                
            }
        }
      
        /// <summary>
        /// Reprint pallet label
        /// </summary>
        public Command RePrintPalletCommand { get; }

        /// <summary>
        /// Prompt the user for a PalletID to re-print
        /// </summary>
        private async void RePrintPallet()
        {
            // Runs its checks in order: an ID was entered, the pallet exists on SQL Server, mobile
            // printing is enabled with a printer available, and then the pallet label is printed.
            // Each failed check throws an AlertException, which ManageExceptions shows as a plain
            // alert.
            await ScreenLoading("Loading...");
            try
            {

                var strResult = await Input("Re-Print Pallet", "Please enter the Pallet ID...", "");

                if (!strResult.IsEmpty())
                {
                    string strPalletID = strResult;

                    if (!string.IsNullOrWhiteSpace(strPalletID))
                    {
                        if (!(await DBSQLPallet.Exists(MyDeclaration.SQLConnectionString, strPalletID)))
                        {
                            throw new AlertException("Pallet ID (" + strPalletID + ") does not exist!");
                        }

                        // is mobile printing available and activated
                        if (AppSettings.Instance.MobilePrintingAvailable == false || !AppSettings.Instance.MobilePrinterAvailable)
                        {
                            throw new AlertException("Mobile Printing not available!");
                        }

                        if ((await DBSQLMobileLabelPrinter.PrintPalletAsync(MyDeclaration.SQLConnectionString, strPalletID, "PalletLabel")) > 0)
                            await Alert("Alert", "Pallet: (" + strPalletID + ") has been sent to the printer!", "OK");
                        else
                            throw new AlertException("Print unsuccessful!");


                    }
                    else
                    {
                        throw new AlertException("Pallet ID is empty!");
                    }
                }


            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command TestScannerCommand { get; }

        /// <summary>
        /// Feeds typed text to the top page's IBarcodeListener as if it had been scanned, with an
        /// empty symbology name. An empty entry is skipped.
        /// </summary>
        public async void TestScanner()
        {
            var strResult = await Input("Enter Barcode", "Enter a test barcode.", "");

            if (!strResult.IsEmpty())
            {
                var bPageModel = Application.Current.MainPage.Navigation.NavigationStack[Application.Current.MainPage.Navigation.NavigationStack.Count - 1].BindingContext as IBarcodeListener;
                if (bPageModel != null)
                {
                    bPageModel.BarcodeScanned(strResult, "");
                }
            }
        }

        /// <summary>
        /// Command for the menui
        /// </summary>
        public Command RePrintLabelCommand { get; }

        public Command RePrintReportLabelCommand { get; }

        public Command SqliteDataCommand { get; }

        /// <summary>
        /// Opens the data log page; navigation errors use the custom-text path of ManageExceptions.
        /// </summary>
        private async void SqliteData()
        {
            try
            {
                await CoreMethods.PushPageModel<Views.Data_Logs.DataLogsPageModel>();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        public Command BackupSqliteCommand { get; }

        /// <summary>
        /// Write permission must be granted first; otherwise an AlertException is shown. The
        /// platform backup service copies the SQLite file to PCSMobileDB_Backup.db3, and the text
        /// it returns is shown as it is.
        /// </summary>
        private async void BackupSqlite()
        {
            try
            {
                if (await Utility.CheckAndRequestWritePermission() != PermissionStatus.Granted)
                    throw new AlertException("Write Permissions not granted!");

                var strResult = DependencyService.Get<IBackUpSQLite>().BackUp(App.Database.DatabaseFilePath, "PCSMobileDB_Backup.db3");
                
                await Alert("Backup", strResult);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        public Command BarcodeValidationCommand { get; }

        private async void BarcodeValidation()
        {
            try
            {
                await CoreMethods.PushPageModel<BarcodeValidationPageModel>();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
        }

        public Command DowngradeCommand { get; }

        /// <summary>
        /// Requires the settings password, then asks for a build number that defaults to the
        /// current build minus one, so 57 gives 56. DowngradeManager supplies the package bytes for
        /// that build and UpdateManager installs them. A null package ends the flow without a
        /// message.
        /// </summary>
        private async void Downgrade()
        {
            await ScreenLoading("Downgrading...");
            try
            {
                var blnContinue = await RequestPassword("Are you sure you wish to downgrade? Please enter the password.", "Downgrade", AppSettings.Instance.SettingsPassword);

                if (blnContinue)
                {
                    double dblCurrent = GetAppVersion() - 1;
                    var dblVersion = await InputDouble("Build Number", "Build number you wish to downgrade to...", "Build Number", dblCurrent.ToString(), "Ok", "Cancel");
                    var btContent = DowngradeManager.GetDowngrade(dblVersion);
                    if (btContent != null)
                    {
                        await UpdateManager.InstallUpdate(btContent);
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error occured trying to downgrade, check the logs!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command BackupSettingsCommand { get; }

        /// <summary>
        /// Requires the settings password, then offers backing up to a file or loading from one. A
        /// backup shows the path returned by AppSettings.BackupToFile. A load shows "Settings
        /// Loaded!" only when LoadFromFile reports true. Any other action sheet result, such as
        /// Cancel, does nothing.
        /// </summary>
        private async void BackupSettings()
        {
            await ScreenLoading("Loading...");
            try
            {
                var blnContinue = await RequestPassword("Are you sure you wish to backup settings? Please enter the password.", "Backup Settings", AppSettings.Instance.SettingsPassword);

                if (blnContinue)
                {
                    var strOption = await Options("BACK UP | LOAD SETTINGS", new List<string>() { "BACK UP TO FILE", "LOAD FROM FILE" });

                    if (strOption == "BACK UP TO FILE")
                    {
                        var strPath = AppSettings.BackupToFile();
                        await Alert("Backup Succeeded! (" + strPath + ")");
                    }
                    else if (strOption == "LOAD FROM FILE")
                    {
                        if (await AppSettings.LoadFromFile())
                        {
                            await Alert("Settings Loaded!");
                        }
                    }
                }
                else
                    await Alert("Password is invalid!");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured trying to back up settings, check the logs!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command TestNoProductEmailCommand { get; }

        #endregion
    }
}
