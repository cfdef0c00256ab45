/*
 * Receives carcasses into a single batch, either from scanned carcass barcodes or from kill
 * numbers typed into a popup, and keeps an on-screen list of batch detail rows in step with the
 * SQL Server kill, batch detail and transaction tables. Init stores the batch. ViewIsAppearing
 * then loads configuration, carcass sizes and the existing rows. Scans flow through
 * BarcodeScanned, ProcessBarcode and ProcessCarcassBarcode into SaveDataAsync, which the manual
 * path also reaches through AddNewKillNumberAsync. A size's value decides how many scans a body
 * needs (its split), and SaveDataAsync, UpdateData and Complete each derive that split the same
 * way. Edits and deletes act on the row at ItemIndex, and a busy flag shared by the scanner
 * callback and the view lifecycle stops scans from overlapping or arriving while the view is
 * hidden.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.SfDataGrid.XForms;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// View model for the page; it is also a barcode listener, so the scanner calls BarcodeScanned
    /// on it directly.
    /// </summary>
    public class CarcassReceivePageModel : BasePageModel, IBarcodeListener
    {
        #region Private Variables
        /// <summary>
        /// True while a scan is being handled and while the view is hidden; BarcodeScanned drops
        /// any barcode that arrives while it is set.
        /// </summary>
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// True between ViewIsDisappearing and the next ViewIsAppearing; BarcodeScanned copies it
        /// back into m_blnScannerBusy when a scan ends, so a view hidden mid-scan stays blocked.
        /// </summary>
        private bool m_blnViewHidden = false;
        private List<PCSSize> m_lstSizeList = new List<PCSSize>();
        private string m_strBatchNo = "";
        private ObservableRangeCollection<BatchDetails> m_lstBatchDetailList = new ObservableRangeCollection<BatchDetails>();
        private PCSSize m_objSelectedSize;
        private string m_strNewWeight = "";
        private bool m_blnIsAllowEdit = false;
        private Batch m_objSelectedBatch;
        /// <summary>
        /// Index of the row in BatchDetailList that Delete, EditCarcass and UpdateData act on; each
        /// of them checks that it lies inside the list before using it.
        /// </summary>
        private int m_intItemIndex = 0;
        private SfDataGrid m_dgBatchDetailsDataGrid;
        private bool m_blnIsPopup = false;
        private bool m_blnIsEdit = true;
        private bool m_blnIsAdd = false;
        private string m_strPopupTitle = "Edit";
        private Picker m_objSelectedPicker;
        private CustomSelectAllEntry m_objSelectedEntry;
        private string m_strKillNo = "";
        /// <summary>
        /// Loaded from the SastekBarcodeWeightLoss config and passed to
        /// BarcodeHelper.ParseCarcassBarcode with every scan; it stays empty until SetConfigAsync
        /// has run.
        /// </summary>
        private string m_strBatchSastekBarcodeWeightLoss = "";
        /// <summary>
        /// Loaded from the CarcassHalfSideScan config in SetConfigAsync, with LEFT as the default
        /// when the key is missing.
        /// </summary>
        private string m_strCarcassHalfSideScan = "LEFT";
        private string m_strCarcassQuaterSideScan = "LEFT";
        /// <summary>
        /// Size limit handed to DBSQLSize.GetCarcassSizesAsync when sizes are loaded;
        /// SetConfigAsync overwrites this starting value with the CarcassSizeLimit config before
        /// the sizes are fetched.
        /// </summary>
        private decimal m_decCarcassSizeLimit = new Decimal(0.25);
        private bool m_blnNewWeightFocus = false;
        private bool m_blnNewWeightUnFocus = false;
        private bool m_blnKillNoUnFocus = false;
        private string m_strNewBodyNo = "";
        private int m_intPopupHeight = 250;
        /// <summary>
        /// Body number put into NewBodyNo when the add popup opens for a typed kill number; it is
        /// initialised to 1.
        /// </summary>
        private int m_intBodyNo = 1;
        private bool m_blnIsNewBodyNo = false;
        private DateTime m_dteNewCarcassDate = DateTime.Now;
        /// <summary>
        /// Kill destination ID written onto every kill row that SaveDataAsync inserts;
        /// SetConfigAsync looks it up, or creates it, under the code "0".
        /// </summary>
        private long m_lngfldKillDestinationID = 0;
        /// <summary>
        /// When false, CreateTransaction does nothing, so scans update only kills and batch
        /// details; it is read from the CreateTransactionCarcassReceive config, whose default is
        /// FALSE.
        /// </summary>
        private bool m_blnCreateTransactionCarcassReceive = false;
        #endregion



        #region Public variables
        /// <summary>
        /// Bound row-action commands; the constructor wires them to Delete, EditCarcass and
        /// UpdateData, and each of those works on the row at ItemIndex.
        /// </summary>
        public Command DeleteCommand;
        public Command EditCommand;
        public Command UpdateCommand;


        /// <summary>
        /// Entry point from the scanner. The busy flag means only one barcode is handled at a time:
        /// a scan that arrives while ProcessBarcode is still running is ignored, not queued.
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
                    // Resetting to m_blnViewHidden instead of false keeps the scanner blocked if
                    // the view disappeared while this scan was running; ViewIsAppearing clears
                    // both flags later.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        /// <summary>
        /// Production date used by AddNewKillNumberAsync to build the internal kill number;
        /// ResetInputs sets it back to the current time.
        /// </summary>
        public DateTime NewCarcassDate
        {
            get { return m_dteNewCarcassDate; }
            set
            {
                m_dteNewCarcassDate = value;
                RaisePropertyChanged(nameof(NewCarcassDate));
            }
        }

        /// <summary>
        /// Height of the edit/add popup; ShowPopup sets it to 300 for both modes.
        /// </summary>
        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged(nameof(PopupHeight));
            }
        }

        public bool IsNewBodyNo
        {
            get { return m_blnIsNewBodyNo; }
            set
            {
                m_blnIsNewBodyNo = value;
                RaisePropertyChanged(nameof(IsNewBodyNo));
            }
        }

        /// <summary>
        /// Body number text in the popup; EditCarcass fills it from the row, and UpdateData
        /// converts it and rejects values of zero or less.
        /// </summary>
        public string NewBodyNo
        {
            get { return m_strNewBodyNo; }
            set
            {
                m_strNewBodyNo = value;
                RaisePropertyChanged(nameof(NewBodyNo));
            }
        }

        /// <summary>
        /// Set by ShowPopup so the view can focus the weight entry; the two UnFocus flags below are
        /// set by ClosePopup to release focus again.
        /// </summary>
        public bool NewWeightFocus
        {
            get { return m_blnNewWeightFocus; }
            set
            {
                m_blnNewWeightFocus = value;
                RaisePropertyChanged(nameof(NewWeightFocus));
            }
        }

        public bool NewWeightUnFocus
        {
            get { return m_blnNewWeightUnFocus; }
            set
            {
                m_blnNewWeightUnFocus = value;
                RaisePropertyChanged(nameof(NewWeightUnFocus));
            }
        }

        public bool KillNoUnFocus
        {
            get { return m_blnKillNoUnFocus; }
            set
            {
                m_blnKillNoUnFocus = value;
                RaisePropertyChanged(nameof(KillNoUnFocus));
            }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged(nameof(PopupTitle));
            }
        }

        /// <summary>
        /// IsAdd and IsEdit are mutually exclusive; ShowPopup clears both and then sets the one
        /// that matches the popup mode.
        /// </summary>
        public bool IsAdd
        {
            get { return m_blnIsAdd; }
            set
            {
                m_blnIsAdd = value;
                RaisePropertyChanged(nameof(IsAdd));
            }
        }

        public bool IsEdit
        {
            get { return m_blnIsEdit; }
            set
            {
                m_blnIsEdit = value;
                RaisePropertyChanged(nameof(IsEdit));
            }
        }

        /// <summary>
        /// Picker supplied by the view; ProcessBarcode unfocuses it, when one is set, before
        /// handling each scan.
        /// </summary>
        public Picker SelectedPicker
        {
            get { return m_objSelectedPicker; }
            set
            {
                m_objSelectedPicker = value;
                RaisePropertyChanged(nameof(SelectedPicker));
            }
        }

        public CustomSelectAllEntry SelectedEntry
        {
            get { return m_objSelectedEntry; }
            set
            {
                m_objSelectedEntry = value;
                RaisePropertyChanged(nameof(SelectedEntry));
            }
        }
        /// <summary>
        /// Kill number typed by the user; AddNewKillNumberAsync clears it after a save attempt.
        /// </summary>
        public string KillNo
        {
            get { return m_strKillNo; }
            set
            {
                m_strKillNo = value;
                RaisePropertyChanged(nameof(KillNo));
            }
        }

        public PCSSize SelectedSize
        {
            get { return m_objSelectedSize; }
            set
            {
                m_objSelectedSize = value;
                RaisePropertyChanged(nameof(SelectedSize));
            }
        }
        /// <summary>
        /// Carcass sizes loaded in InitialLoad; UpdateData and Complete look up a row's size here
        /// by SizeID to get its split.
        /// </summary>
        public List<PCSSize> SizeList
        {
            get { return m_lstSizeList; }
            set
            {
                m_lstSizeList = value;
                RaisePropertyChanged(nameof(SizeList));
            }
        }

        public bool IsAllowEdit
        {
            get { return m_blnIsAllowEdit; }
            set
            {
                m_blnIsAllowEdit = value;
                RaisePropertyChanged(nameof(IsAllowEdit));
            }
        }

        public Batch SelectedBatch
        {
            get { return m_objSelectedBatch; }
            set
            {
                m_objSelectedBatch = value;
                RaisePropertyChanged(nameof(SelectedBatch));
            }
        }

        public string BatchNo
        {
            get { return m_strBatchNo; }
            set
            {
                m_strBatchNo = value;
                RaisePropertyChanged(nameof(BatchNo));
            }
        }

        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged(nameof(ItemIndex));
            }
        }

        /// <summary>
        /// Rows shown for the batch. GetBatchDetailListAsync replaces the whole collection,
        /// SaveDataAsync adds to it and Delete removes from it, so between reloads it mirrors the
        /// batch's detail rows.
        /// </summary>
        public ObservableRangeCollection<BatchDetails> BatchDetailList
        {
            get { return m_lstBatchDetailList; }
            set
            {
                m_lstBatchDetailList = value;
                RaisePropertyChanged(nameof(BatchDetailList));
            }
        }

        /// <summary>
        /// Grid supplied by the view; it may be null, so every use checks it first. It is refreshed
        /// after a reload and has its swipe offset reset after a delete or an update.
        /// </summary>
        public SfDataGrid BatchDetailsDataGrid
        {
            get { return m_dgBatchDetailsDataGrid; }
            set
            {
                m_dgBatchDetailsDataGrid = value;
                RaisePropertyChanged(nameof(BatchDetailsDataGrid));
            }
        }

        public string NewWeight
        {
            get { return m_strNewWeight; }
            set
            {
                m_strNewWeight = value;
                RaisePropertyChanged(nameof(NewWeight));
            }
        }

        /// <summary>
        /// Shows or hides the edit/add popup; ShowPopup sets it and ClosePopup clears it.
        /// </summary>
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Parses the raw scan and passes it on. A ProductNotFoundException from parsing or
        /// processing becomes an offer to associate the barcode, and other errors go to
        /// ManageExceptions. The ScreenFinished in finally ends the loading screen on every path.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                if (SelectedPicker != null)
                {
                    SelectedPicker.Unfocus();
                }
                // ProcessCarcassBarcode shows its own "Processing..." message; each ScreenLoading
                // is paired with a ScreenFinished in the finally of the same method.
                await ScreenLoading("Please wait");

                // A null result means the barcode matched no known carcass format; the user is
                // told to download data, and no exception is raised.
                CarcassBarcodeEntity objBarcode = BarcodeHelper.ParseCarcassBarcode(strBarcode, strSymbolName, m_strBatchSastekBarcodeWeightLoss);
                if (objBarcode != null)
                {
                    await ProcessCarcassBarcode(objBarcode);
                }
                else
                {
                    await Error("Error", "Invalid Barcode. Please download data if needed.", "OK");
                }

            }
            catch (ProductNotFoundException excProductExc)
            {
                // Only master operators, or every user when AllowAllUsersToAssociate is set, may
                // link an unknown barcode to a product; anyone else gets a plain error that
                // includes the barcode.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    // If the user answers No, nothing further happens for this scan.
                    if (await Alert("Alert", excProductExc.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");
                        // The raw barcode and its symbology are passed to the association page so
                        // it works with the same scan.
                        FullBarcode objFullBarcode = new FullBarcode
                        {
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objFullBarcode, false, true);
                    }
                }
                else
                {
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception excExc)
            {
                await ManageExceptions(excExc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }

        }

        /// <summary>
        /// Validates a parsed carcass and saves it. The kill number must be exactly 10 characters
        /// after trimming. From it the method derives the internal kill number, the pig ID and the
        /// side, and checks that the kill is neither in another batch nor already done before
        /// calling SaveDataAsync. Each AlertException raised here is reported through
        /// ManageExceptions.
        /// </summary>
        private async Task ProcessCarcassBarcode(CarcassBarcodeEntity objBarcode)
        {
            await ScreenLoading("Processing...");
            try
            {
                string strBarcode = objBarcode.FullBarcode;
                string strCarcassEANBarcode = objBarcode.CarcassEANBarcode;
                string strProductCode = objBarcode.CarcassProductCode;
                string strKillNumber = objBarcode.CarcassKillNumber;
                decimal decWeight = objBarcode.CarcassWeight;
                // CarcassDate is nullable; .Value throws when the parser left it empty, and the
                // catch below reports that exception.
                DateTime dteProductionDate = objBarcode.CarcassDate.Value;

                long lngInternalKillNumber = -1;
                int intPigID = 0;
                int intSide = 1;

                if (string.IsNullOrWhiteSpace(strBarcode))
                {
                    throw new AlertException("Barcode is Null!");
                }

                // Worked example: kill number "1234521234" gives an internal number made of
                // "12345" followed by the six-digit yyMMdd production date (eleven digits in all),
                // pig ID 2345 from characters 2 to 5, and side 2 from character 6. Any length
                // other than 10 is rejected.
                if (strKillNumber.Trim().Length == 10)
                {
                    lngInternalKillNumber = Converters.ConvertToLong(strKillNumber.Trim().Substring(0, 5) + dteProductionDate.ToString("yyMMdd"));
                    intPigID = Converters.ConvertToInteger(strKillNumber.Trim().Substring(1, 4));
                    intSide = Converters.ConvertToInteger(strKillNumber.Trim().Substring(5, 1));
                }
                else
                {
                    throw new AlertException("Kill Number is invalid (" + strKillNumber + ")!");
                }

                // Guards against the conversion producing a negative internal kill number.
                if (lngInternalKillNumber < 0)
                {
                    throw new AlertException("Kill Number is Invalid!");
                }

                //Check if Kill is already associated with a different batch
                string strBatchNo = DBSQLBatchDetails.GetBatchNo(MyDeclaration.SQLConnectionString, lngInternalKillNumber);
                // A null batch number means the kill is in no batch yet. A batch number equal to
                // the current batch lets scans of the body's other sides continue.
                if (strBatchNo != null)
                {
                    if (Converters.ConvertToLong(strBatchNo) != SelectedBatch.BatchNo)
                    {
                        throw new AlertException("Kill Number (" + lngInternalKillNumber.ToString() + ") is already associated with Batch No " + strBatchNo + "!");
                    }
                }

                // CheckKillDone receives the raw kill number, the pig ID and the production date;
                // the save runs only when it reports the kill as not done.
                if (!DBSQLKill.CheckKillDone(MyDeclaration.SQLConnectionString, strKillNumber, intPigID, dteProductionDate))
                {
                    // The pig ID is passed where SaveDataAsync expects the body number, so it
                    // becomes the body number stored on the kill and on the batch detail.
                    await SaveDataAsync(strKillNumber, lngInternalKillNumber, intPigID, intSide, decWeight, SelectedSize, dteProductionDate, objBarcode.GradeCode, strProductCode);
                    // SaveDataAsync handles its own exceptions, so this runs once that call
                    // returns, whatever its outcome.
                    EmitSuccess();
                }
                else
                {
                    throw new AlertException("Kill Number (" + strKillNumber + ") has already been scanned!");
                }
            }
            catch (Exception excExc)
            {
                await ManageExceptions(excExc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reloads every row for the batch, kill data included, from SQL Server and replaces the
        /// collection so bindings see the new list; the grid is refreshed as well when the view has
        /// supplied it.
        /// </summary>
        private async Task GetBatchDetailListAsync(long lngBatchID)
        {
            await ScreenLoading("Loading...");
            try
            {
                List<BatchDetails> lstList = await DBSQLBatchDetails.GetBatchDetailsWithKillAsync(MyDeclaration.SQLConnectionString, lngBatchID);
                BatchDetailList = new ObservableRangeCollection<BatchDetails>(lstList);

                if (BatchDetailsDataGrid != null)
                    BatchDetailsDataGrid.Refresh();
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Removes the row at ItemIndex after the user confirms. The kill record is deleted, and
        /// the local row removed, only when the batch detail delete reports at least one affected
        /// row. If ItemIndex is out of range, nothing happens.
        /// </summary>
        private async void Delete()
        {
            if (ItemIndex >= 0 && ItemIndex < BatchDetailList.Count)
            {
                try
                {
                    long lngBatchDetailsID = BatchDetailList[ItemIndex].BatchDetailsID;
                    long lngKillNumber = BatchDetailList[ItemIndex].KillNumber;
                    if (await Alert("Delete", "Are you sure you wish to remove Kill Number (" + lngKillNumber.ToString() + ")?", "Yes", "No"))
                    {
                        if (DBSQLBatchDetails.Delete(MyDeclaration.SQLConnectionString, lngBatchDetailsID) > 0)
                        {
                            // Deletes the kill by the internal kill number held in
                            // BatchDetails.KillNumber, which is the same number SaveDataAsync used
                            // to insert it.
                            DBSQLKill.Delete(MyDeclaration.SQLConnectionString, lngKillNumber);
                            BatchDetailList.RemoveAt(ItemIndex);
                            if (BatchDetailsDataGrid != null)
                                BatchDetailsDataGrid.ResetSwipeOffset();
                        }
                    }
                }
                catch (Exception exc)
                {
                    await ManageExceptions(exc, "An error has occured!", true);
                }
            }
        }

        /// <summary>
        /// Records one carcass scan against the current batch. It makes sure a kill row and a batch
        /// detail row exist, fills the left or right side weight according to the size's split and
        /// the scanned side, totals the two, and appends the raw kill number to the row's
        /// ScannedKills. A body accepts scans until ScannedKills reaches the split, and one more
        /// raises an alert. All errors are reported through ManageExceptions and are not rethrown.
        /// </summary>
        private async Task SaveDataAsync(string strKillNumber, long lngInternalKillNumber, int intBodyNo, int intSide, decimal decWgt, PCSSize objSize, DateTime dteCarcassDate, string strfldGradeCode, string strProductCode = "")
        {
            //Save Kill Number
            string strfldKillNLISNo = "";
            // Apart from the date, warm weight, operator, grade code, body number and kill
            // destination, every kill field is inserted with an empty or zero default.
            DateTime dteDateofKill = dteCarcassDate;
            decimal decWarmCarcass = decWgt;
            short shtfldKillFatScore = 0;
            short shtOperator = (short)AppSettings.Instance.Operator.OperatorCode;
            bool blnfldKillNLISExported = false;
            string strfldRFID = "";
            string strfldBruiseRight = "";
            string strfldBruiseLeft = "";
            short shtfldMSAOSS = 0;
            bool blnfldMSAFatDist = false;
            short shtfldMSAHumpHeight = 0;
            string strfldMSADNABarcode = "";
            string strfldMSAMeatColour = "";
            decimal decfldMSAPHU = decimal.Zero;
            decimal decfldMSAAUSMB = decimal.Zero;
            int intfldMSAMB = 0;
            int intfldKillTrim = 0;
            int intfldKillDentition = 0;
            string strfldKillNote = "";
            decimal decfldPriceAdjust = decimal.Zero;
            string strfldMuscleScore = "";
            long lngfldLotID = 0;
            decimal decfldKillRightSideWeight = decimal.Zero;
            decimal decfldKillLeftSideWeight = decimal.Zero;
            string strfldMSABoningGroup = "";
            string strfldEarTag = "";
            string strfldKillNLISUploadNo = "";
            string strfldKillLeftCondemedReason = "";
            string strfldKillLeftCondemed = "";
            string strfldKillRightCondemedReason = "";
            string strfldKillRightCondemed = "";
            string strfldKillTailtag = "";
            decimal decfldKillTareWeight = decimal.Zero;
            bool blnfldKillDataModified = false;
            short shtfldMSAGradeCode = 0;
            short shtfldMSARib = 0;
            short shtfldMSARibFat = 0;
            short shtfldMSAEMA = 0;
            short shtfldMSAFatColour = 0;
            decimal decfldMSALoinTemp = decimal.Zero;
            string strfldMSAGrader = "";
            string strfldKillSex = "";
            int intfldMSAChainNo = 0;
            int intfldMSAHidePullerDamage = 0;
            int intfldMSAFailMisc = 0;
            string strfldMSAButtShape = "";
            int intfldMSAWeightClass = 0;
            int intfldMSAIndex = 0;
            string strfldMSAFatClass = "";
            string strfldKillDamageNote = "";
            decimal decfldKillLiveWgt = decimal.Zero;
            string strKillRFIDRight = "";
            string strKillRFIDLeft = "";

            long lngBatchDetailID = -1;
            BatchDetails objBatchDetail = null;

            try
            {
                // A weight of zero or less is rejected before any database call.
                if (decWgt <= Decimal.Zero)
                {
                    throw new AlertException("Weight is invalid!");
                }

                //Get Carcass Split
                decimal decCarcassLimit = objSize.SizeValue;
                if (decCarcassLimit < Decimal.Zero)
                    decCarcassLimit = 1;

                int intSplit = (int)(decimal.One / decCarcassLimit);

                //Get Existing Batch Details ID (if any)
                lngBatchDetailID = DBSQLBatchDetails.GetID(MyDeclaration.SQLConnectionString, lngInternalKillNumber, objSize.SizeID, SelectedBatch.BatchID);

                //Insert Kill Number if it doesnt exist
                if (!DBSQLKill.CheckKillNumber(MyDeclaration.SQLConnectionString, lngInternalKillNumber))
                {
                    DBSQLKill.InsertWithKey(MyDeclaration.SQLConnectionString,
                                            lngInternalKillNumber,
                                            strfldKillNLISNo,
                                            dteDateofKill,
                                            decWarmCarcass,
                                            shtfldKillFatScore,
                                            shtOperator,
                                            blnfldKillNLISExported,
                                            strfldRFID,
                                            strfldGradeCode,
                                            strfldBruiseRight,
                                            strfldBruiseLeft,
                                            intBodyNo,
                                            shtfldMSAOSS,
                                            blnfldMSAFatDist,
                                            shtfldMSAHumpHeight,
                                            strfldMSADNABarcode,
                                            strfldMSAMeatColour,
                                            decfldMSAPHU,
                                            decfldMSAAUSMB,
                                            intfldMSAMB,
                                            intfldKillTrim,
                                            intfldKillDentition,
                                            strfldKillNote,
                                            decfldPriceAdjust,
                                            strfldMuscleScore,
                                            lngfldLotID,
                                            decfldKillRightSideWeight,
                                            decfldKillLeftSideWeight,
                                            strfldMSABoningGroup,
                                            strfldEarTag,
                                            strfldKillNLISUploadNo,
                                            strfldKillLeftCondemedReason,
                                            strfldKillLeftCondemed,
                                            strfldKillRightCondemedReason,
                                            strfldKillRightCondemed,
                                            strfldKillTailtag,
                                            decfldKillTareWeight,
                                            blnfldKillDataModified,
                                            shtfldMSAGradeCode,
                                            shtfldMSARib,
                                            shtfldMSARibFat,
                                            shtfldMSAEMA,
                                            shtfldMSAFatColour,
                                            decfldMSALoinTemp,
                                            strfldMSAGrader,
                                            strfldKillSex,
                                            intfldMSAChainNo,
                                            intfldMSAHidePullerDamage,
                                            intfldMSAFailMisc,
                                            strfldMSAButtShape,
                                            intfldMSAWeightClass,
                                            intfldMSAIndex,
                                            strfldMSAFatClass,
                                            strfldKillDamageNote,
                                            m_lngfldKillDestinationID,
                                            decfldKillLiveWgt,
                                            strKillRFIDRight,
                                            strKillRFIDLeft);

                    // UpdateKill runs directly after the insert, and only for kills that were just
                    // created.
                    DBSQLKill.UpdateKill(MyDeclaration.SQLConnectionString, lngInternalKillNumber);
                }

                // A new row starts with zero side weights, takes its ID from the insert and is
                // added to the visible list.
                if (lngBatchDetailID < 0)
                {
                    objBatchDetail = new BatchDetails()
                    {
                        BatchDetailsDate = DateTime.Now,
                        KillNumber = lngInternalKillNumber,
                        SizeID = objSize.SizeID,
                        SizeDescription = objSize.SizeDescription,
                        BatchDetailsWeight = decWgt,
                        BatchDetailsLeftWeight = Decimal.Zero,
                        BatchDetailsRightWeight = Decimal.Zero,
                        BatchID = SelectedBatch.BatchID,
                        BodyNo = intBodyNo
                    };

                    objBatchDetail.BatchDetailsID = DBSQLBatchDetails.Insert(MyDeclaration.SQLConnectionString,
                        DateTime.Now, lngInternalKillNumber, objSize.SizeID, decWgt, m_objSelectedBatch.BatchID,
                        Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "Processed", Decimal.Zero);

                    BatchDetailList.Add(objBatchDetail);
                }
                else
                {
                    // An existing row must already be in the loaded list; a row found on the
                    // server but missing from this batch's list raises an alert and is not
                    // updated.
                    objBatchDetail = BatchDetailList.Where(i => i.BatchDetailsID == lngBatchDetailID).FirstOrDefault();
                    if (objBatchDetail == null)
                    {
                        throw new AlertException("Unable to find Batch Detail ID (" + lngBatchDetailID.ToString() + "), it may be associated with another Batch!");
                    }
                    // The current size selection is applied to the existing row.
                    objBatchDetail.SizeID = objSize.SizeID;
                    objBatchDetail.SizeDescription = objSize.SizeDescription;
                }

                // ScannedKills counts the scans already taken for this body. Example with split 2:
                // a side-1 scan of 40 sets left to 40 (total 40), a side-2 scan of 38.5 sets right
                // (total 78.5), and a third scan raises the maximum-scans alert.
                if (objBatchDetail.ScannedKills.Count < intSplit)
                {
                    // For a whole-carcass size the single scan's weight is split evenly; 80 gives
                    // 40 left and 40 right.
                    if (intSplit == 1)
                    {
                        objBatchDetail.BatchDetailsLeftWeight = decWgt / 2;
                        objBatchDetail.BatchDetailsRightWeight = decWgt / 2;

                        DBSQLKill.Update(MyDeclaration.SQLConnectionString, lngInternalKillNumber,
                                                        new Databases.SQLServer.WebService.SqlParameter("@fldKillLeftSideWeight", objBatchDetail.BatchDetailsLeftWeight),
                                                        new Databases.SQLServer.WebService.SqlParameter("@fldKillRightSideWeight", objBatchDetail.BatchDetailsRightWeight));

                        CreateTransaction(strProductCode, decWgt, SelectedBatch.BatchID, dteCarcassDate, strKillNumber);
                    }
                    else
                    {
                        // Side 1 fills the left weight and any other side digit fills the right. A
                        // side that already holds a weight is left unchanged, so with quarters a
                        // second scan of the same side adds no weight.
                        if (intSide == 1)
                        {
                            if (objBatchDetail.BatchDetailsLeftWeight <= Decimal.Zero)
                            {
                                objBatchDetail.BatchDetailsLeftWeight = decWgt;

                                DBSQLKill.Update(MyDeclaration.SQLConnectionString, lngInternalKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldKillLeftSideWeight", objBatchDetail.BatchDetailsLeftWeight));

                            }
                        }
                        else
                        {
                            if (objBatchDetail.BatchDetailsRightWeight <= Decimal.Zero)
                            {
                                objBatchDetail.BatchDetailsRightWeight = decWgt;

                                DBSQLKill.Update(MyDeclaration.SQLConnectionString, lngInternalKillNumber,
                                    new Databases.SQLServer.WebService.SqlParameter("@fldKillRightSideWeight", objBatchDetail.BatchDetailsRightWeight));
                            }
                        }
                        // For halves the transaction carries the scanned weight; for any larger
                        // split it carries half of the scanned weight.
                        if (intSplit == 2)
                        {

                            CreateTransaction(strProductCode, decWgt, SelectedBatch.BatchID, dteCarcassDate, strKillNumber);

                        }
                        else
                        {

                            CreateTransaction(strProductCode, decWgt / 2, SelectedBatch.BatchID, dteCarcassDate, strKillNumber);

                        }
                    }

                    // The total is always recomputed as left plus right, not summed from the
                    // scans.
                    objBatchDetail.BatchDetailsWeight = objBatchDetail.BatchDetailsLeftWeight + objBatchDetail.BatchDetailsRightWeight;

                    // The batch detail row is updated first, and then the kill's total weight is
                    // recalculated on the server.
                    DBSQLBatchDetails.Update(MyDeclaration.SQLConnectionString, lngBatchDetailID, objBatchDetail.SizeID, objBatchDetail.BatchDetailsWeight);
                    DBSQLKill.TotalKillWeight(MyDeclaration.SQLConnectionString, lngInternalKillNumber);
                    // The kill number is stored as scanned, as the raw string; UpdateData later
                    // parses it for the side and the transaction ID.
                    objBatchDetail.ScannedKills.Add(strKillNumber);

                    // The kill note holds every scan of this body as a comma-separated list and is
                    // rewritten in full after each scan.
                    DBSQLKill.Update(MyDeclaration.SQLConnectionString, lngInternalKillNumber,
                                                    new Databases.SQLServer.WebService.SqlParameter("@fldKillNote", string.Join(",", objBatchDetail.ScannedKills.ToArray())));

                }
                else
                {
                    throw new AlertException("Reached maximum number of scans for Body Number (" + intBodyNo.ToString() + ")!");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Copies the row at ItemIndex into the popup inputs (size, weight, body number) and opens
        /// the popup in edit mode, titled with the row's kill number. Nothing is saved until
        /// UpdateData runs.
        /// </summary>
        private async void EditCarcass()
        {
            try
            {
                if (ItemIndex >= 0 && ItemIndex < BatchDetailList.Count)
                {
                    long lngSizeID = BatchDetailList[ItemIndex].SizeID;
                    // Null when the row's size is not in SizeList.
                    SelectedSize = SizeList.Where(i => i.SizeID == lngSizeID).FirstOrDefault();
                    NewWeight = BatchDetailList[ItemIndex].BatchDetailsWeight.ToString();
                    NewBodyNo = BatchDetailList[ItemIndex].BodyNo.ToString();

                    ShowPopup(1, BatchDetailList[ItemIndex].KillNumber.ToString());
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Applies the popup's weight, body number and size to the row at ItemIndex. It rebuilds
        /// the side and total weights from scratch by spreading the new weight over the scans in
        /// ScannedKills and updating each scan's transaction. It then writes the kill's side
        /// weights and body number, the kill total and the batch detail. The popup closes only when
        /// every step succeeds.
        /// </summary>
        private async void UpdateData()
        {
            await ScreenLoading("Updating...");
            try
            {
                if (ItemIndex >= 0 && ItemIndex < BatchDetailList.Count)
                {
                    decimal decWgt = Converters.ConvertToDecimal(NewWeight);
                    int intBodyNo = Converters.ConvertToInteger(NewBodyNo);
                    int intSplit = 1;


                    // A weight or body number of zero or less is rejected before anything is
                    // changed.
                    if (decWgt <= Decimal.Zero)
                    {
                        throw new AlertException("Entered Weight is invalid!");
                    }

                    if (intBodyNo <= 0)
                    {
                        throw new AlertException("Entered Body No is invalid!");
                    }

                    // The split comes from the row's current size, not from SelectedSize;
                    // SelectedSize becomes the row's new size only at the end.
                    PCSSize objSize = SizeList.Where(i => i.SizeID == BatchDetailList[ItemIndex].SizeID).FirstOrDefault();
                    if (objSize == null)
                    {
                        throw new AlertException("Invalid Size!");
                    }

                    //Get Carcass Split
                    decimal decCarcassLimit = objSize.SizeValue;
                    if (decCarcassLimit < Decimal.Zero)
                        decCarcassLimit = 1;

                    intSplit = (int)(decimal.One / decCarcassLimit);
                    // Side and total weights are zeroed and rebuilt from the scans below, so the
                    // earlier per-side values are discarded.
                    BatchDetailList[ItemIndex].BatchDetailsLeftWeight = Decimal.Zero;
                    BatchDetailList[ItemIndex].BatchDetailsRightWeight = Decimal.Zero;
                    BatchDetailList[ItemIndex].BatchDetailsWeight = Decimal.Zero;

                    // Example with split 2 and a new weight of 80: a side-1 scan adds 40 to left
                    // and a side-2 scan adds 40 to right, for a total of 80. With split 4 and four
                    // scans, each scan adds 20. A kill string that is not 10 characters long
                    // counts as side 1.
                    foreach (string i in BatchDetailList[ItemIndex].ScannedKills)
                    {
                        // The raw kill number doubles as the transaction ID, the same conversion
                        // CreateTransaction uses to key transactions.
                        long lngfldKillNumber = Converters.ConvertToLong(i);
                        int intSide = 1;
                        if (i.Length == 10)
                        {
                            intSide = Converters.ConvertToInteger(i.Substring(5, 1));
                        }

                        // A split other than 1, 2 or 4, such as 3, matches no branch, so those
                        // scans add no weight.
                        if (intSplit == 4)
                        {
                            if (intSide == 1)
                            {
                                DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngfldKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWgt / 4));

                                BatchDetailList[ItemIndex].BatchDetailsLeftWeight += decWgt / 4;
                                BatchDetailList[ItemIndex].BatchDetailsWeight += decWgt / 4;
                            }
                            else
                            {
                                DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngfldKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWgt / 4));


                                BatchDetailList[ItemIndex].BatchDetailsRightWeight += decWgt / 4;
                                BatchDetailList[ItemIndex].BatchDetailsWeight += decWgt / 4;
                            }
                        }
                        else if (intSplit == 2)
                        {
                            if (intSide == 1)
                            {
                                DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngfldKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWgt / 2));


                                BatchDetailList[ItemIndex].BatchDetailsLeftWeight += decWgt / 2;
                                BatchDetailList[ItemIndex].BatchDetailsWeight += decWgt / 2;
                            }
                            else
                            {
                                DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngfldKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWgt / 2));


                                BatchDetailList[ItemIndex].BatchDetailsRightWeight += decWgt / 2;
                                BatchDetailList[ItemIndex].BatchDetailsWeight += decWgt / 2;
                            }
                        }
                        else if (intSplit == 1)
                        {
                            // For a whole carcass the full weight goes to the transaction and is
                            // halved across the two sides.
                            DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngfldKillNumber, new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWgt));


                            BatchDetailList[ItemIndex].BatchDetailsLeftWeight += decWgt / 2;
                            BatchDetailList[ItemIndex].BatchDetailsRightWeight += decWgt / 2;
                            BatchDetailList[ItemIndex].BatchDetailsWeight += decWgt;
                        }
                    }

                    // The kill row receives the rebuilt side weights and the new body number, and
                    // its total is then recalculated.
                    DBSQLKill.Update(MyDeclaration.SQLConnectionString, BatchDetailList[ItemIndex].KillNumber,
                                                        new Databases.SQLServer.WebService.SqlParameter("@fldKillLeftSideWeight", BatchDetailList[ItemIndex].BatchDetailsLeftWeight),
                                                        new Databases.SQLServer.WebService.SqlParameter("@fldKillRightSideWeight", BatchDetailList[ItemIndex].BatchDetailsRightWeight),
                                                        new Databases.SQLServer.WebService.SqlParameter("@fldBodyNo", intBodyNo));

                    DBSQLKill.TotalKillWeight(MyDeclaration.SQLConnectionString, BatchDetailList[ItemIndex].KillNumber);


                    // Only when the detail update affects a row are the size, description and body
                    // number changed locally; otherwise an alert is raised and the popup stays
                    // open.
                    if (DBSQLBatchDetails.Update(MyDeclaration.SQLConnectionString, BatchDetailList[ItemIndex].BatchDetailsID, SelectedSize.SizeID, BatchDetailList[ItemIndex].BatchDetailsWeight) > 0)
                    {
                        BatchDetailList[ItemIndex].SizeID = SelectedSize.SizeID;
                        BatchDetailList[ItemIndex].SizeDescription = SelectedSize.SizeDescription;
                        BatchDetailList[ItemIndex].BodyNo = intBodyNo;

                        if (BatchDetailsDataGrid != null)
                            BatchDetailsDataGrid.ResetSwipeOffset();
                    }
                    else
                    {
                        throw new AlertException("Unable to update Batch Detail (" + BatchDetailList[ItemIndex].BatchDetailsID.ToString() + ")!");
                    }

                    ClosePopup();
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Loads this page's settings from the local App.Database. For each key missing locally, a
        /// default Config is built and inserted into the SQL Server config table, and the default
        /// value is used for this session whether or not that insert succeeds. The method also
        /// makes sure a kill destination with code "0" exists, then calls AlterKillNoteSize.
        /// </summary>
        private async Task SetConfigAsync()
        {
            try
            {

                /* "SastekBarcodeWeightLoss"
                     * "CarcassHalfSideScan"
                     * "CarcassQuaterSideScan"
                     * "CreateTransactionCarcassReceive"
                     */
                //Sastek barcode weight loss
                Config objConfig = App.Database.GetConfig("SastekBarcodeWeightLoss");
                if (objConfig == null)
                {
                    objConfig = new Config
                    {
                        ConfigKey = "SastekBarcodeWeightLoss",
                        ConfigValue = "2.7",
                        ConfigDescription = "Sastek Barcode Weight Loss"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                m_strBatchSastekBarcodeWeightLoss = objConfig.ConfigValue;

                //Carcass Half Side Scan Order
                objConfig = App.Database.GetConfig("CarcassHalfSideScan");
                if (objConfig == null)
                {
                    objConfig = new Config
                    {
                        ConfigKey = "CarcassHalfSideScan",
                        ConfigValue = "LEFT",
                        ConfigDescription = "Sets the Carcass Size Half Side Scan order"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                m_strCarcassHalfSideScan = objConfig.ConfigValue;

                //Carcass Quater Side Scan Order
                objConfig = App.Database.GetConfig("CarcassQuaterSideScan");
                if (objConfig == null)
                {
                    objConfig = new Config
                    {
                        ConfigKey = "CarcassQuaterSideScan",
                        ConfigValue = "LEFT",
                        ConfigDescription = "Sets the Carcass Size Quarter Side Scan order"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                m_strCarcassQuaterSideScan = objConfig.ConfigValue;

                //Carcass Size limit
                objConfig = App.Database.GetConfig("CarcassSizeLimit");
                if (objConfig == null)
                {
                    objConfig = new Config
                    {
                        ConfigKey = "CarcassSizeLimit",
                        ConfigValue = "0.25",
                        ConfigDescription = "Sets the Carcass Carcass Size Limit on the size values."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                // A negative configured limit falls back to 0.5, not to the field's starting value
                // of 0.25.
                decimal decCarcassSizeLimit = Converters.ConvertToDecimal(objConfig.ConfigValue);
                if (decCarcassSizeLimit < Decimal.Zero)
                    decCarcassSizeLimit = new Decimal(0.5);
                m_decCarcassSizeLimit = decCarcassSizeLimit;

                //Create Transaction 
                objConfig = App.Database.GetConfig("CreateTransactionCarcassReceive");
                if (objConfig == null)
                {
                    objConfig = new Config
                    {
                        ConfigKey = "CreateTransactionCarcassReceive",
                        ConfigValue = "FALSE",
                        ConfigDescription = "Sets if a transaction is created from carcass receive."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                // This flag decides whether CreateTransaction writes transactions for later scans.
                m_blnCreateTransactionCarcassReceive = Converters.ConvertToBoolean(objConfig.ConfigValue);

                //Default KillDesitnation
                m_lngfldKillDestinationID = DBSQLKillDestination.GetID(MyDeclaration.SQLConnectionString, "0");
                // A negative ID means no destination with code "0" exists; one is then inserted
                // with "0" in every text field, and its new ID is used.
                if (m_lngfldKillDestinationID < 0)
                {
                    m_lngfldKillDestinationID = DBSQLKillDestination.Insert(MyDeclaration.SQLConnectionString, "0", "0", "0", "0", "0", "0", "0", false, "0", "0", "0", "0", "0", "0");
                }

                //Alter Kill Note size
                DBSQLKill.AlterKillNoteSize(MyDeclaration.SQLConnectionString);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Creates or updates the transaction for one scan when CreateTransactionCarcassReceive is
        /// on. The transaction is keyed by the raw kill number converted to a number. If none
        /// exists, it inserts an external transaction for the product, weight, batch and date plus
        /// its additional record; otherwise it only overwrites the net weight. As an async void
        /// method, its callers in SaveDataAsync continue without waiting, and its errors are
        /// reported here.
        /// </summary>
        private async void CreateTransaction(string strProductCode, decimal decWeight, long lngBatchID, DateTime dteTransactionDate, string strSerialNo)
        {
            try
            {
                if (m_blnCreateTransactionCarcassReceive)
                {
                    long lngTransactionID = Converters.ConvertToLong(strSerialNo);
                    if (DBSQLTransaction.GetTransactionByID(MyDeclaration.SQLConnectionString, lngTransactionID, strSerialNo, strProductCode, dteTransactionDate) == null)
                    {
                        string strTransactionID = DBSQLTransaction.InsertNewExternalTransaction(MyDeclaration.SQLConnectionString, strProductCode, decWeight, lngBatchID, "", dteTransactionDate, strSerialNo);
                        await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, strTransactionID);
                    }
                    else
                    {
                        DBSQLTransaction.Update(MyDeclaration.SQLConnectionString, lngTransactionID,
                            new Databases.SQLServer.WebService.SqlParameter("@fldTransactionNetWeight", decWeight));
                    }
                }
            }
            catch (Exception exec)
            {
                await ManageExceptions(exec, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Runs on each appearance. Settings load first because the size query uses
        /// m_decCarcassSizeLimit, then the sizes, then the batch's rows. The first size becomes the
        /// default selection; with no sizes, SelectedSize keeps its previous value.
        /// </summary>
        private async Task InitialLoad()
        {
            try
            {
                await SetConfigAsync();

                SizeList = await DBSQLSize.GetCarcassSizesAsync(MyDeclaration.SQLConnectionString, m_decCarcassSizeLimit);
                if (SizeList.Count > 0)
                {
                    SelectedSize = SizeList[0];
                }

                await GetBatchDetailListAsync(SelectedBatch.BatchID);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Index 1 opens the popup for editing a row, and any other value opens it for adding a
        /// kill number. Both modes use a height of 300 and flag the weight entry for focus.
        /// </summary>
        public void ShowPopup(int intIndex, string strTitle)
        {
            IsEdit = false;
            IsAdd = false;

            if (intIndex == 1) //When clicked Edit Column
            {
                PopupHeight = 300;
                IsEdit = true;
            }
            else //When entered New Kill No
            {
                PopupHeight = 300;
                IsAdd = true;
            }
            PopupTitle = strTitle;
            IsPopup = true;
            NewWeightFocus = true;
        }

        /// <summary>
        /// Opens the add popup for a typed kill number. A number that does not convert to a
        /// positive value is ignored without a message, and a missing size selection raises an
        /// alert before any input is cleared.
        /// </summary>
        public async void NewKillNumber(string strKillNo)
        {
            try
            {
                if (Converters.ConvertToLong(strKillNo) > 0)
                {
                    if (SelectedSize == null)
                        throw new AlertException("No Size Selected!");

                    ResetInputs();
                    NewBodyNo = m_intBodyNo.ToString();
                    ShowPopup(2, ("New Kill No: " + strKillNo));
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Manual counterpart of ProcessCarcassBarcode. It uses the popup's weight and
        /// NewCarcassDate, applies the same 10-character parsing and the same batch and
        /// already-done checks, and calls SaveDataAsync with empty grade and product codes. Inputs
        /// are reset in finally, so a failed add also clears the popup fields.
        /// </summary>
        public async void AddNewKillNumberAsync(string strKillNo)
        {
            await ScreenLoading("Adding...");
            try
            {
                decimal decWgt = Converters.ConvertToDecimal(NewWeight);
                DateTime dteProductionDate = NewCarcassDate;

                if (decWgt <= Decimal.Zero)
                {
                    throw new AlertException("Weight is invalid!");
                }

                if (Converters.ConvertToLong(strKillNo) < 0)
                {
                    throw new AlertException("Kill Number is invalid!");
                }

                long lngInternalKillNumber = -1;
                int intPigID = 0;
                int intSide = 1;

                if (strKillNo.Trim().Length == 10)
                {
                    // Same derivation as for scans, except that the date comes from the popup: the
                    // first five characters plus the yyMMdd date form the internal number.
                    lngInternalKillNumber = Converters.ConvertToLong(strKillNo.Trim().Substring(0, 5) + dteProductionDate.ToString("yyMMdd"));
                    intPigID = Converters.ConvertToInteger(strKillNo.Trim().Substring(1, 4));
                    intSide = Converters.ConvertToInteger(strKillNo.Trim().Substring(5, 1));
                }
                else
                {
                    throw new AlertException("Kill Number is invalid (" + strKillNo + ")!");
                }

                if (lngInternalKillNumber < 0)
                {
                    throw new AlertException("Kill Number is Invalid!");
                }

                //Check if Kill is already associated with a different batch
                string strBatchNo = DBSQLBatchDetails.GetBatchNo(MyDeclaration.SQLConnectionString, lngInternalKillNumber);
                if (strBatchNo != null)
                {
                    if (Converters.ConvertToLong(strBatchNo) != SelectedBatch.BatchNo)
                    {
                        throw new AlertException("Kill Number (" + lngInternalKillNumber.ToString() + ") is already associated with Batch No " + strBatchNo + "!");
                    }
                }

                if (!DBSQLKill.CheckKillDone(MyDeclaration.SQLConnectionString, strKillNo, intPigID, dteProductionDate))
                {
                    await SaveDataAsync(strKillNo, lngInternalKillNumber, intPigID, intSide, decWgt, SelectedSize, dteProductionDate, "", "");
                }
                else
                {
                    throw new AlertException("Kill Number (" + strKillNo + ") has already been scanned!");
                }

                ClosePopup();
                KillNo = "";
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                ResetInputs();
            }
        }

        /// <summary>
        /// Clears the popup fields and sets the date back to the current time.
        /// </summary>
        public void ResetInputs()
        {
            NewWeight = "";
            NewBodyNo = "";
            NewCarcassDate = DateTime.Now;
        }

        /// <summary>
        /// Hides the popup, clears its inputs and raises both unfocus flags for the view.
        /// </summary>
        public void ClosePopup()
        {
            IsPopup = false;
            ResetInputs();
            NewWeightUnFocus = true;
            KillNoUnFocus = true;
        }

        /// <summary>
        /// Compares each row's scan count with its size's split and lists the kill numbers of
        /// bodies that still lack scans. Success is reported only when every row is complete, and
        /// an empty list gets its own message.
        /// </summary>
        public async void Complete()
        {
            try
            {
                string strError = "";
                foreach (BatchDetails objDetails in BatchDetailList)
                {
                    // FirstOrDefault returns null when the row's size is missing from SizeList, so
                    // the .SizeValue access throws and the catch reports it.
                    decimal decCarcassLimit = SizeList.Where(i => i.SizeID == objDetails.SizeID).FirstOrDefault().SizeValue;
                    if (decCarcassLimit < Decimal.Zero)
                        decCarcassLimit = 1;

                    int intSplit = (int)(decimal.One / decCarcassLimit);
                    // Example: a quarter-size row (split 4) with three scans is listed as
                    // incomplete.
                    if (objDetails.ScannedKills.Count < intSplit)
                    {
                        strError = strError + objDetails.KillNumber.ToString() + "\n";
                    }
                }
                if (BatchDetailList.Count > 0)
                {
                    if (strError != "")
                    {
                        await Error("Invalid Scans!", strError, "Ok");
                    }
                    else
                    {
                        await Alert("Complete!", "All Scans Complete!", "Ok");
                    }
                }
                else
                {
                    await Alert("Alert!", "No Scans available!", "Ok");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// Only wires the commands; data loading waits for Init and ViewIsAppearing.
        /// </summary>
        public CarcassReceivePageModel()
        {
            DeleteCommand = new Command(Delete);
            EditCommand = new Command(EditCarcass);
            UpdateCommand = new Command(UpdateData);
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Accepts a Batch as navigation data and shows its number. Any other data leaves
        /// SelectedBatch unset, and InitialLoad and the save paths read SelectedBatch.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                if (initData != null && initData is Batch)
                {
                    SelectedBatch = initData as Batch;
                    BatchNo = SelectedBatch.BatchNo.ToString();
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// The scanner stays blocked until InitialLoad finishes, so scans are dropped until
        /// settings, sizes and rows have been loaded.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            await InitialLoad();
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Blocks scans while the view is hidden. Both flags are set so that a scan still in
        /// progress does not reopen the scanner when it finishes.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        #endregion
    }
}
