/*
 * Drives a pallet menu page with three ways to reach PalletBuildPageModel. The operator can start
 * a new pallet at a chosen location, reopen an existing pallet by its scanned or typed number, or,
 * under the GALNETRA customization, open or prepare a pallet keyed by container number and date.
 * Init reads configuration once and picks the mode and container lists. ViewIsAppearing reloads
 * locations and pallet lists each time the page is shown. Scanner input is gated by two flags that
 * BarcodeScanned, ViewIsAppearing and ViewIsDisappearing share. The New and Continue commands
 * disable themselves while they run, and every path ends by pushing the build page with a Pallet
 * as its init data.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Properties;
using FreshMvvm;
using Syncfusion.SfDataGrid.XForms;
using Syncfusion.XForms.Buttons;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>
	/// Also acts as the barcode listener, so scans arrive through BarcodeScanned while this page
	/// model is active.
	/// </summary>
	public class PalletBuildMenuPageModel : BasePageModel, IBarcodeListener
    {
        #region Properties 
        /// <summary>
        /// Set while a scan is being processed and while the page is hidden. BarcodeScanned drops
        /// any scan that arrives while it is true, and ViewIsAppearing clears it only after the
        /// lists have been reloaded.
        /// </summary>
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// BarcodeScanned restores the busy flag to this value rather than to false. If processing
        /// pushes another page, ViewIsDisappearing marks the page hidden and the scanner stays
        /// blocked until the page reappears.
        /// </summary>
        private bool m_blnPageHidden = false;
        /// <summary>
        /// Set in Init to the ID of the location found under "N/A", or 0 when no such location
        /// exists.
        /// </summary>
        private long m_lngPalletLocationID = 0;
        private bool m_blnIsFullScreen;
        public bool IsFullScreen
        {
            get { return m_blnIsFullScreen; }
            set
            {
                m_blnIsFullScreen = value;
                RaisePropertyChanged("IsFullScreen");
            }
        }
        /// <summary>
        /// Prefix for the note of a pallet created in SelectContainer. In GALNETRA mode it holds
        /// MyDeclaration.GALNETRAContainerID; otherwise it stays empty.
        /// </summary>
        private string m_strCustomPalletNote = "";
        /// <summary>
        /// Read from the DefaultCustomerCustomization config row in Init. It stays empty when that
        /// row is missing, which selects the normal pallet build mode.
        /// </summary>
        private string m_strDefaultCustomerCustomization = ""; 

        /// <summary>
        /// Its yyMMdd text forms the first six digits of the pallet ID built in SelectContainer.
        /// </summary>
        private DateTime m_dtSelectedBucketDate = DateTime.Now;
        public DateTime SelectedBucketDate
        {
            get { return m_dtSelectedBucketDate; }
            set
            {
                m_dtSelectedBucketDate = value;
                RaisePropertyChanged("SelectedBucketDate");
            }
        }
        /// <summary>
        /// Chooses between buckets and skip bins, both when Init loads the lists and when
        /// SelectContainer reads the selected container number.
        /// </summary>
        private bool m_blnGALNETRAContainer = true;
        public bool GALNETRAContainer
        {
            get { return m_blnGALNETRAContainer; }
            set
            {
                m_blnGALNETRAContainer = value;
                RaisePropertyChanged("GALNETRAContainer");
            }
        }
        private Bucket m_objSelectedBucket;
        public Bucket SelectedBucket
        {
            get { return m_objSelectedBucket; }
            set
            {
                m_objSelectedBucket = value;
                RaisePropertyChanged("SelectedBucket");
            }
        }
        private List<Bucket> m_lstBucketList = new List<Bucket>();
        public List<Bucket> BucketList
        {
            get { return m_lstBucketList; }
            set
            {
                m_lstBucketList = value;
                RaisePropertyChanged("BucketList");
            }
        }
        private SkipBin m_objSelectedSkipBin;
        public SkipBin SelectedSkipBin
        {
            get { return m_objSelectedSkipBin; }
            set
            {
                m_objSelectedSkipBin = value;
                RaisePropertyChanged("SelectedSkipBin");
            }
        }
        private List<SkipBin> m_lstSkipBinList = new List<SkipBin>();
        public List<SkipBin> SkipBinList
        {
            get { return m_lstSkipBinList; }
            set
            {
                m_lstSkipBinList = value;
                RaisePropertyChanged("SkipBinList");
            }
        }
        private string m_strTitleLabel = "Palleting";
        public string TitleLabel
        {
            get { return m_strTitleLabel; }
            set
            {
                m_strTitleLabel = value;
                RaisePropertyChanged("TitleLabel");
            }
        }
        /// <summary>
        /// Default label; Init replaces it with MyDeclaration.GALNETRAContainerID in GALNETRA mode.
        /// </summary>
        private string m_strContainerIDLabel = "Bucket No:";
        public string ContainerIDLabel
        {
            get { return m_strContainerIDLabel; }
            set
            {
                m_strContainerIDLabel = value;
                RaisePropertyChanged("ContainerIDLabel");
            }
        }
        /// <summary>
        /// Init always sets this and IsProductionPrep as an opposite pair, so exactly one of the
        /// two page modes is shown.
        /// </summary>
        private bool m_blnIsPalletBuild;
        public bool IsPalletBuild
        {
            get { return m_blnIsPalletBuild; }
            set
            {
                m_blnIsPalletBuild = value;
                RaisePropertyChanged("IsPalletBuild");
            }
        }
        private bool m_blnIsProductionPrep;
        public bool IsProductionPrep
        {
            get { return m_blnIsProductionPrep; }
            set
            {
                m_blnIsProductionPrep = value;
                RaisePropertyChanged("IsProductionPrep");
            }
        }
        private string m_strContainerID;
        public string ContainerID
        {
            get { return m_strContainerID; }
            set
            {
                m_strContainerID = value;
                RaisePropertyChanged("ContainerID");
            }
        }
        private Entry m_SelectedEntry;
        public Entry SelectedEntry
        {
            get { return m_SelectedEntry; }
            set
            {
                m_SelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }
        private Batch m_selectedBatch;
        public Batch SelectedBatch
        {
            get { return m_selectedBatch; }
            set
            {
                m_selectedBatch = value;
                RaisePropertyChanged("SelectedBatch");
            }
        }
        private List<Batch> m_lstBatch;
        public List<Batch> BatchList
        {
            get { return m_lstBatch; }
            set
            {
                m_lstBatch = value;
                RaisePropertyChanged("BatchList");
            }
        }
        private string m_strOperatorName;
        public string OperatorName
        {
            get { return m_strOperatorName; }
            set
            {
                m_strOperatorName = value;
                RaisePropertyChanged("OperatorName");
            }
        }
        private DateTime m_dtPalletTimestamp = DateTime.Now;
        public DateTime PalletTimestamp
        {
            get { return m_dtPalletTimestamp; }
            set
            {
                m_dtPalletTimestamp = value;
                RaisePropertyChanged("PalletTimestamp");
            }
        }
        private List<PalletLocation> m_lstPalletLocation;
        public List<PalletLocation> PalletLocations
        {
            get { return m_lstPalletLocation; }
            set
            {
                m_lstPalletLocation = value;
                RaisePropertyChanged("PalletLocations");
            }
        }
        private PalletLocation m_selectedLocation;
        public PalletLocation SelectedLocation
        {
            get { return m_selectedLocation; }
            set
            {
                m_selectedLocation = value;
                RaisePropertyChanged("SelectedLocation");
            }
        }
        private List<Pallet> m_lstPalletBuilds;
        public List<Pallet> PalletBuilds
        {
            get { return m_lstPalletBuilds; }
            set
            {
                m_lstPalletBuilds = value;
                RaisePropertyChanged("PalletBuilds");
            }
        }
        /// <summary>
        /// Rebuilt from PalletBuilds on every appearance, so a new collection instance replaces the
        /// old one rather than being edited in place.
        /// </summary>
        private ObservableRangeCollection<Pallet> m_lstPallets;
        public ObservableRangeCollection<Pallet> PalletList
        {
            get { return m_lstPallets; }
            set
            {
                m_lstPallets = value;
                RaisePropertyChanged("PalletList");
            }
        }
        private Pallet m_selectedPalletBuild;
        public Pallet SelectedPalletBuild
        { 
            get { return m_selectedPalletBuild; }
            set
            {
                m_selectedPalletBuild = value;
                RaisePropertyChanged("SelectedPalletBuild");
            }
        }
        /// <summary>
        /// Pallet number as text, filled from a scan or by binding. ContinuePallet converts it to a
        /// long before the lookup.
        /// </summary>
        private string m_selectedPalletNo;
        public string SelectedPalletNo
        {
            get { return m_selectedPalletNo; }
            set
            {
                m_selectedPalletNo = value;
                RaisePropertyChanged("SelectedPalletNo");
            }
        }
        private bool m_blnIsPopup;
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }
        private bool m_blnIsPopupNewPallet;
        public bool IsPopupNewPallet
        {
            get { return m_blnIsPopupNewPallet; }
            set
            {
                m_blnIsPopupNewPallet = value;
                RaisePropertyChanged("IsPopupNewPallet");
            }
        }
        private bool m_blnIsPopupContinuePallet;
        public bool IsPopupContinuePallet
        {
            get { return m_blnIsPopupContinuePallet; }
            set
            {
                m_blnIsPopupContinuePallet = value;
                RaisePropertyChanged("IsPopupContinuePallet");
            }
        }
        /// <summary>
        /// Copied into the pallet that NewPallet creates, then cleared once the build page has been
        /// pushed.
        /// </summary>
        private string m_strPalletNote = "";
        public string PalletNote
        {
            get { return m_strPalletNote; }
            set
            {
                m_strPalletNote = value;
                RaisePropertyChanged("PalletNote");
            }
        }
        public Command NewPalletCommand { get; }
        /// <summary>
        /// NewPallet clears this and calls ChangeCanExecute, so a second tap cannot start another
        /// insert while the first is still running. It is restored in finally.
        /// </summary>
        private bool m_blnNewPalletCommandCanExecute = true;
        /// <summary>
        /// Needs a selected location; without one it only shows an error. It inserts a pallet with
        /// zero quantities and weights into SQL Server, stores the returned ID and opens the build
        /// page with it. Being an async void command handler, it must catch its own exceptions.
        /// </summary>
        private async void NewPallet()
        {
            try
            {
                m_blnNewPalletCommandCanExecute = false;
                NewPalletCommand.ChangeCanExecute();
                await ScreenLoading("Please wait...");
                if(SelectedLocation != null)
                {
                    // The popup is closed before the insert, so it does not stay open over the
                    // build page being pushed.
                    IsPopup = false;

                    Pallet objPalletBuild = new Pallet
                    {
                        PalletQuantity = 0,
                        PalletWeight = 0.0M,
                        PalletTotalQuantity = 0,
                        PalletTotalWeight = 0.0M,
                        PalletState = false,                        
                        PalletDateTime = DateTime.Now,
                        OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                        PalletProductCode = "",
                        PalletProductDescription = "",
                        PalletLocationID = SelectedLocation.PalletLocationID,
                        PalletNote = PalletNote,
                        PalletLocationDescription = SelectedLocation.PalletLocationDescription,
                        BatchID = "",
                        BayCode = "",
                        PalletCompleted = false
                    };

                    // The ID from the insert is assigned before the push, so the build page
                    // receives a pallet that already exists in the database.
                    objPalletBuild.PalletID = await DBSQLPallet.InsertPalletAsync(MyDeclaration.SQLConnectionString, objPalletBuild);

                    await CoreMethods.PushPageModel<PalletBuildPageModel>(objPalletBuild);

                    // Cleared after navigation so the next new pallet needs a fresh location
                    // choice and note.
                    SelectedLocation = null;
                    PalletNote = "";
                }
                else
                {
                    await Error("Error", "Please select location!", "OK");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                // Runs on success, on error and on a missing location, so the loading screen and
                // the command are always released.
                ScreenFinished();
                m_blnNewPalletCommandCanExecute = true;
                NewPalletCommand.ChangeCanExecute();
            }
        }
        public Command ContinuePalletCommand { get; }
        private bool m_blnContinuePalletCommandCanExecute = true;
        /// <summary>
        /// Wraps ContinuePallet with the loading screen and the same self-disabling pattern as
        /// NewPallet. The popup is closed before the lookup runs.
        /// </summary>
        private async void ContinuePalletMethod()
        {
            try
            {
                m_blnContinuePalletCommandCanExecute = false;
                ContinuePalletCommand.ChangeCanExecute();
                await ScreenLoading("Please wait...");
                IsPopup = false;
                // ContinuePallet reports its own errors, so this catch handles only failures from
                // the steps before it.
                await ContinuePallet();
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured, loading pallet details!");
            }
            finally
            {
                ScreenFinished();
                m_blnContinuePalletCommandCanExecute = true;
                ContinuePalletCommand.ChangeCanExecute();
            }
        }

        public Command SelectContainerCommand { get; }
        #endregion


        public PalletBuildMenuPageModel()
        {
            // Each can-execute lambda reads its flag at the time ChangeCanExecute asks, which is
            // why the handlers call ChangeCanExecute after every flag change.
            NewPalletCommand = new Command(NewPallet, () => { return m_blnNewPalletCommandCanExecute; });
            ContinuePalletCommand = new Command(ContinuePalletMethod, () => { return m_blnContinuePalletCommandCanExecute; });
            // No can-execute guard is given, so this command stays enabled while SelectContainer
            // is running.
            SelectContainerCommand = new Command(SelectContainer);
        }
        /// <summary>
        /// Runs in this order: operator name, the "N/A" location, the customization config, mode
        /// selection, then the optional download prompt. Any exception stops the later steps and is
        /// reported through ManageExceptions, and ScreenFinished always runs.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                OperatorName = AppSettings.Instance.Operator.OperatorName;

                PalletLocation objPalletLocation = App.Database.GetPalletLocation("N/A");
                // A missing "N/A" location leaves the ID at 0 instead of throwing.
                m_lngPalletLocationID = objPalletLocation == null ? 0 : objPalletLocation.PalletLocationID;

                Config objConfig = App.Database.GetConfig("DefaultCustomerCustomization");
            
                if(objConfig != null)
                {
                    m_strDefaultCustomerCustomization = objConfig.ConfigValue;
                }

                //Palletising Variation start
                if (m_strDefaultCustomerCustomization.Equals("GALNETRA")) 
                {
                    // Reached only when the config value equals "GALNETRA" exactly, since Equals
                    // here is case-sensitive. Any other value, or no config row, takes the else
                    // branch.
                    IsPalletBuild = false;
                    IsProductionPrep = true;

                    ContainerID = "";
                    // The note prefix and the label share one value, so each new container
                    // pallet's note starts with the label text shown to the user.
                    m_strCustomPalletNote = MyDeclaration.GALNETRAContainerID;
                    ContainerIDLabel = MyDeclaration.GALNETRAContainerID;

                    GALNETRAContainer = MyDeclaration.GALNETRAContainer;

                    // Only one of the two lists is loaded. The other keeps its empty initial list,
                    // which is the list SelectContainer does not read in this mode.
                    if (GALNETRAContainer)
                    {
                        BucketList = await App.Database.GetBuckets();
                    }
                    else
                    {
                        SkipBinList = await App.Database.GetSkipBins();
                    }
                }
                else
                {
                    IsPalletBuild = true;
                    IsProductionPrep = false;
                }
                //Palletising Variation end

                if (AppSettings.Instance.CacheUnSoldTransactions)
                {
                    // Asked only when caching of unsold transactions is enabled, and the download
                    // runs only when the user answers Yes.
                    if (await Alert("Download Un-Sold Transactions", "Do you wish to download current un-sold transactions?", "Yes", "No"))
                    {
                        await DownloadUnSoldTransactions();
                    }
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Reloads locations and the newest-first pallet list every time the page is shown, so
        /// pallets created or changed on the build page appear on return. The scanner flag is
        /// cleared last so scans are accepted only after the data is in place.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnPageHidden = false;
            // Passes "Sold" as the filter argument to the local database lookup.
            PalletLocations = App.Database.GetPalletLocations("Sold");
            PalletBuilds = await App.Database.GetPalletsOrderByDescending();
            PalletList = new ObservableRangeCollection<Pallet>(PalletBuilds);
            m_blnScannerBusy = false;
        }
        /// <summary>
        /// Sets both flags together so scans are ignored while another page covers this one.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnPageHidden = true;
            m_blnScannerBusy = true;
        }

        #region Methods
        /// <summary>
        /// Listener callback. Scans that arrive while busy are dropped, not queued.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // The flag is cleared even if processing throws, so one failed scan does not
                    // block later scans; it stays set while the page is hidden.
                    m_blnScannerBusy = m_blnPageHidden;
                }
            }
        }
        /// <summary>
        /// Accepts only a barcode that parses, starts with "00" and has a trimmed length of 19 or
        /// 20. For example, a 20-character code starting "00" puts the parser's PalletNo into
        /// SelectedPalletNo and continues that pallet. A null parse, any other prefix, or a length
        /// of 18 falls through to the invalid-code error. The prefix is tested on the untrimmed
        /// string and the length on the trimmed one.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                ProductBarcodeEntity objBarcodeParser = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (objBarcodeParser != null)
                {
                    int iBarcodeLength = strBarcode.Trim().Length;

                    //Pallet Barcode Scan
                    if (strBarcode.StartsWith("00"))
                    {
                        if (iBarcodeLength == 19 || iBarcodeLength == 20)
                        {
                            SelectedPalletNo = objBarcodeParser.PalletNo.ToString();

                            await ContinuePallet();
                            // Returning here skips the invalid-code error below.
                            return;
                        }
                    }
                }

                await Error("Error", "Invalid Pallet Code. Please download data if needed.", "OK");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Converts SelectedPalletNo to a long, fetches the pallet from SQL Server and opens the
        /// build page only when it is found. A blank number or a missing pallet shows an error. It
        /// catches its own exceptions but leaves ScreenFinished to its callers.
        /// </summary>
        private async Task ContinuePallet()
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(SelectedPalletNo)) 
                {
                    SelectedPalletBuild = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, Converters.ConvertToLong(SelectedPalletNo));
                    if (SelectedPalletBuild != null)
                    {
                        // The fetched pallet is kept in SelectedPalletBuild and also passed as
                        // init data to the build page.
                        await CoreMethods.PushPageModel<PalletBuildPageModel>(SelectedPalletBuild);
                    }
                    else
                    {
                        await Error("Error", "Pallet ID not found, please scan or enter a valid Pallet ID!", "OK");
                    }
                }
                else
                {
                    await Error("Error", "No Pallet ID!", "OK");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured, retrieving pallet details!");
            }
        }
        /// <summary>
        /// Builds a pallet ID from the six yyMMdd digits of SelectedBucketDate followed by the
        /// container number padded to at least two digits. Container 7 gives "07" and container 12
        /// gives "12", so both make eight-digit IDs, while container 123 gives nine. A pallet
        /// already stored under that ID is reopened; otherwise a new one is prepared.
        /// </summary>
        private async void SelectContainer()
        { 
            try
            {
                if (GALNETRAContainer)
                {
                    // A null SelectedBucket, or a null SelectedSkipBin in the else branch, throws
                    // here and is reported by the catch below.
                    ContainerID = SelectedBucket.BucketNo;
                }
                else
                {
                    ContainerID = SelectedSkipBin.SkipBinNo;
                }

                int iContainerID = Converters.ConvertToInteger(ContainerID);
                // Only container numbers above zero build an ID; any other converted result goes
                // to the error branch.
                if (iContainerID > 0) 
                {
                    string strYYMMdd = SelectedBucketDate.ToString("yyMMdd");
                    string strID = "";
                    // Numbers 1 to 9 get a leading zero, so the ID always has at least two
                    // container digits after the date.
                    if (iContainerID < 10) 
                    {
                        strID = "0" + iContainerID.ToString();
                    }
                    else
                    {
                        strID = iContainerID.ToString();
                    }

                    long lngID = Converters.ConvertToLong(strYYMMdd + strID);

                    Pallet objPallet = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, lngID);
                    // When no pallet has this ID, a new Pallet is built at the "Processing"
                    // location with ID set to the computed value. Unlike NewPallet, it is passed
                    // to the build page without being inserted here.
                    if (objPallet == null)
                    {
                        PalletLocation objSelectedLocation = App.Database.GetPalletLocation("Processing");

                        objPallet = new Pallet
                        {
                            PalletQuantity = 0,
                            PalletWeight = 0.0M,
                            PalletTotalQuantity = 0,
                            PalletTotalWeight = 0.0M,
                            PalletState = false, 
                            PalletDateTime = DateTime.Now,
                            OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                            PalletProductCode = "",
                            PalletProductDescription = "",
                            PalletLocationID = objSelectedLocation.PalletLocationID,
                            PalletNote = m_strCustomPalletNote + strID,
                            PalletLocationDescription = objSelectedLocation.PalletLocationDescription,
                            BatchID = "",
                            BayCode = "",
                            PalletCompleted = false,
                            PalletUsedBy = DateTime.Now,
                            ID = lngID,
                        };
                    }

                    // Receives either the stored pallet or the new one, so the build page gets the
                    // same kind of init data in both cases.
                    await CoreMethods.PushPageModel<PalletBuildPageModel>(objPallet);
                }
                else
                {
                    await Error("Error", "No Container ID Entered!", "OK");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                // Cleared in finally so the next container selection starts blank, even after an
                // error.
                ContainerID = "";
                ScreenFinished();
            }
        }
        #endregion
    }

}
