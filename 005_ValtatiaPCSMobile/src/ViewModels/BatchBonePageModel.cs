/*
 * Runs a batch scanning screen. In fast-scan mode a barcode fills KillNumber and Weight and then
 * adds the record. Otherwise the fields are filled and the record is added through Add, which
 * validates it and stores a BatchRecord in the local database. Upload sends every stored record to
 * SQL Server inside one transaction and clears the local store only when that succeeds.
 * BarcodeScanned uses m_blnScannerBusy so that one scan is handled at a time. Most actions wrap
 * their work in ScreenLoading and ScreenFinished and pass exceptions to ManageExceptions. Init
 * resets the fields, loads batches for the selected date and loads sizes, selecting the first
 * size, which Add and Clear also restore.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;


using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Xamarin.Forms;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class BatchBonePageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// True while a scan is being handled. Scans that arrive during that time are dropped, not
        /// queued.
        /// </summary>
        private bool m_blnScannerBusy = false;

        #region Bindable Properties

        /// <summary>
        /// Controls whether the popup is shown. ShowPopup sets it to true, and the finally block of
        /// Upload sets it back to false.
        /// </summary>
        private bool m_blnIsPopup = false;
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }

        /// <summary>
        /// Together with IsView, this picks the popup content. ShowPopup clears both flags and then
        /// sets only the one that matches its index.
        /// </summary>
        private bool m_blnIsUploading = false;
        public bool IsUploading
        {
            get { return m_blnIsUploading; }
            set
            {
                m_blnIsUploading = value;
                RaisePropertyChanged(nameof(IsUploading));
            }
        }

        private bool m_blnIsView = true;
        public bool IsView
        {
            get { return m_blnIsView; }
            set
            {
                m_blnIsView = value;
                RaisePropertyChanged(nameof(IsView));
            }
        }

        private string m_strProgressStatus = "";
        public string ProgressStatus
        {
            get { return m_strProgressStatus; }
            set
            {
                m_strProgressStatus = value;
                RaisePropertyChanged(nameof(ProgressStatus));
            }
        }

        /// <summary>
        /// Set to true only after the upload transaction has committed.
        /// </summary>
        private bool m_blnIsProgressFinished;
        public bool ProgressFinished
        {
            get { return m_blnIsProgressFinished; }
            set
            {
                m_blnIsProgressFinished = value;
                RaisePropertyChanged(nameof(ProgressFinished));
            }
        }

        /// <summary>
        /// A fraction from 0 to 1 set by UpdateProgressBar, not a percentage.
        /// </summary>
        private double m_dblProgressProcess;
        public double ProgressProcess
        {
            get { return m_dblProgressProcess; }
            set
            {
                m_dblProgressProcess = value;
                RaisePropertyChanged(nameof(ProgressProcess));
            }
        }

        private int m_intPopupHeight = 300;
        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged(nameof(PopupHeight));
            }
        }

        private string m_strPopupTitle = "";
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
        /// Holds the local records. AddBatchDetail appends to it, RefreshBatchDetailList replaces
        /// it, and a successful Upload replaces it with an empty list.
        /// </summary>
        private ObservableRangeCollection<BatchRecord>? m_lstBatchDetailList = new ObservableRangeCollection<BatchRecord>();
        public ObservableRangeCollection<BatchRecord>? BatchDetailList
        {
            get { return m_lstBatchDetailList; }
            set
            {
                m_lstBatchDetailList = value;
                RaisePropertyChanged(nameof(BatchDetailList));
            }
        }

        private ObservableRangeCollection<Databases.Models.Batch>? m_lstBatchList = new ObservableRangeCollection<Databases.Models.Batch>();
        public ObservableRangeCollection<Databases.Models.Batch>? BatchList
        {
            get { return m_lstBatchList; }
            set
            {
                m_lstBatchList = value;
                RaisePropertyChanged(nameof(BatchList));
            }
        }

        private BatchRecord? m_objSelectedBatchDetail;
        public BatchRecord? SelectedBatchDetail
        {
            get { return m_objSelectedBatchDetail; }
            set
            {
                m_objSelectedBatchDetail = value;
                RaisePropertyChanged(nameof(SelectedBatchDetail));
            }
        }

        private Databases.Models.Batch? m_objSelectedBatch;
        public Databases.Models.Batch? SelectedBatch
        {
            get { return m_objSelectedBatch; }
            set
            {
                m_objSelectedBatch = value;
                RaisePropertyChanged(nameof(SelectedBatch));
            }
        }

        /// <summary>
        /// Selects the fixed-position parsing branch in ProcessBarcodeRead. It starts as true.
        /// </summary>
        private bool m_blnBatchEnableSastekBarcode = true;

        private DateTime m_dteSelectedDate = DateTime.Now;
        public DateTime SelectedDate
        {
            get { return m_dteSelectedDate; }
            set
            {
                m_dteSelectedDate = value;
                RaisePropertyChanged(nameof(SelectedDate));
            }
        }

        private string m_strPrompt = "";
        public string Prompt
        {
            get { return m_strPrompt; }
            set
            {
                m_strPrompt = value;
                RaisePropertyChanged(nameof(Prompt));
            }
        }

        private string m_strBatchID = "";
        public string BatchID
        {
            get { return m_strBatchID; }
            set
            {
                m_strBatchID = value;
                RaisePropertyChanged(nameof(BatchID));
            }
        }

        private string m_strKillNumber = "";
        public string KillNumber
        {
            get { return m_strKillNumber; }
            set
            {
                m_strKillNumber = value;
                RaisePropertyChanged(nameof(KillNumber));
            }
        }

        /// <summary>
        /// Stored as text. A scan writes a number formatted to one decimal place, and
        /// AddBatchDetail turns it into a decimal with ConvertToDecimal.
        /// </summary>
        private string? m_strWeight = "";
        public string? Weight
        {
            get { return m_strWeight; }
            set
            {
                m_strWeight = value;
                RaisePropertyChanged(nameof(Weight));
            }
        }

        private List<PCSSize>? m_lstSizeList = new List<PCSSize>();
        public List<PCSSize>? SizeList
        {
            get { return m_lstSizeList; }
            set
            {
                m_lstSizeList = value;
                RaisePropertyChanged(nameof(SizeList));
            }
        }

        private PCSSize? m_objSelectedSize;
        public PCSSize? SelectedSize
        {
            get { return m_objSelectedSize; }
            set
            {
                m_objSelectedSize = value;
                RaisePropertyChanged(nameof(SelectedSize));
            }
        }

        /// <summary>
        /// A record is added from a scan only when this is true. Otherwise a scan just fills
        /// KillNumber so the user can add the record by hand.
        /// </summary>
        private bool m_blnIsFastScan = false;

        public bool IsFastScan
        {
            get { return m_blnIsFastScan; }

            set
            {
                m_blnIsFastScan = value;
                RaisePropertyChanged(nameof(IsFastScan));
            }
        }

        /// <summary>
        /// The percentage taken off a scanned weight. The multiplier is (100 - 2.7) / 100 = 0.973.
        /// </summary>
        private double m_dblBatchSastekBarcodeWeightLoss = 2.7;

        #endregion

        #region Command

        public Command DeleteItemCommand { get; }
        public Command DeleteAllItemCommand { get; }

        #endregion

        /// <summary>
        /// Binds the two delete commands to the methods that remove one local record or all of
        /// them.
        /// </summary>
        public BatchBonePageModel()
        {
            DeleteItemCommand = new Command(DeleteBatchDetail);
            DeleteAllItemCommand = new Command(DeleteAllBatchDetail);
        }

        /// <summary>
        /// The flag is cleared in finally, so a scan that throws does not leave the scanner blocked
        /// for later scans.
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
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Wraps the read in the loading indicator. The finally block makes ScreenFinished run even
        /// when ProcessBarcodeRead throws.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // ProcessBarcodeRead is awaited, so ScreenFinished runs after it completes. It
                // catches and reports its own errors.
                await ScreenLoading("Please wait");

                await ProcessBarcodeRead(strBarcode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Processing Barcode has failed!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        private async Task ProcessBarcodeRead(string strData)
        {
            try
            {

                // An empty scan is ignored with no message.
                if (strData != "")
                {
                    // NUL characters are removed before the length checks so that they are not
                    // counted.
                    strData = strData.Replace("\0", "");
                    // Data of four characters or fewer is ignored after the NULs are removed.
                    if (strData.Length > 4)
                    {
                        // Starts from the raw data, so outside fast-scan mode KillNumber holds the
                        // whole scan.
                        KillNumber = strData;
                        if (IsFastScan)
                        {
                            if (m_blnBatchEnableSastekBarcode)
                            {
                                // The trimmed length picks the layout. Exactly 16 characters uses
                                // the short layout, 39 or more uses the long layout, and any other
                                // length is treated as a partial scan.
                                if (strData.Trim().Length == 16)
                                {
                                    // Mid positions are one-based on the trimmed string. This
                                    // joins the three characters at positions 10 to 12 with the
                                    // first seven characters.
                                    KillNumber = Mid(strData, 10, 3) + Mid(strData, 1, 7);

                                    // The first two characters of the trimmed scan pick whether
                                    // the weight-loss deduction applies.
                                    string strleadingzeroes = Mid(strData, 1, 2);
                                    // Only the prefixes in this list get the deduction. Any other
                                    // prefix keeps the raw weight.
                                    if (strleadingzeroes == "41" || strleadingzeroes == "42" || strleadingzeroes == "44" || strleadingzeroes == "46" || strleadingzeroes == "54")
                                    {
                                        Weight = string.Format("{0:0.0}",Convert.ToDouble(Mid(strData.Trim(), 13, 4)) / 10 * (100 - m_dblBatchSastekBarcodeWeightLoss) / 100);
                                    }
                                    else
                                    {
                                        // The same weight without the deduction, so "1234" becomes
                                        // "123.4".
                                        Weight = string.Format("{0:0.0}",Convert.ToDouble(Mid(strData.Trim(), 13, 4)) / 10);
                                    }
                                    
                                }
                                else if (strData.Trim().Length >= 39)
                                {
                                    // The six characters from position 29 are joined with
                                    // everything from position 37 to the end.
                                    KillNumber = Mid(strData.Trim(), 29, 6) + Mid(strData.Trim(), 37);
                                    // Six characters from position 21 are the weight in tenths,
                                    // and the deduction always applies here. For example, "001234"
                                    // gives 123.4, times 0.973, which formats as "120.1".
                                    Weight = string.Format("{0:0.0}",Convert.ToDouble(Mid(strData.Trim(), 21, 6)) / 10 * (100 - m_dblBatchSastekBarcodeWeightLoss) / 100);
                                }
                                else
                                {
                                    // Nothing is added after this message.
                                    await Error("Scan Error", "Partial Barcode Scan Occurred, Please Scan again.", "OK");
                                    return;
                                }
                            }
                            else
                            {
                                // When the data contains neither "R" nor "L", its last character
                                // is dropped, so "123456X" becomes "123456".
                                if (strData.IndexOf("R") == -1 && strData.IndexOf("L") == -1)
                                {
                                    strData = Mid(strData, 1, strData.Length - 1);
                                }
                                KillNumber = strData;
                                GetWeight();
                                // A weight of zero or less shows this message but does not stop
                                // the Add below, which then applies its own checks.
                                if (Weight.ConvertToDecimal() <= 0)
                                {
                                    await Error("Data Entry Error", "Kill No Does Not Exists, Please Make Sure Kill Lot File Imported Prior To Scanning To Batch.", "OK");
                                }
                            }
                            // Add() shows its own validation and duplicate prompts. It is
                            // awaited, so the scanner stays busy until they are answered.
                            // EmitSuccess runs whatever those prompts decide.
                            await Add();
                            EmitSuccess();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Processing Barcode has failed!", true);
            }
        }

        /// <summary>
        /// Fetches batches for SelectedDate from SQL Server and replaces the collection. It is
        /// async void, so callers carry on without waiting for it.
        /// </summary>
        private async void RefreshBatchList()
        {
            try
            {
                await ScreenLoading("Please wait");
                BatchList = new ObservableRangeCollection<Databases.Models.Batch>(DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, SelectedDate));
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Refreshing Batch List has failed!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reloads every local BatchRecord and replaces BatchDetailList as a new collection rather
        /// than changing the old one.
        /// </summary>
        private async void RefreshBatchDetailList()
        {
            try
            {
                await ScreenLoading("Please wait");
                List<BatchRecord> lstBatchDetails = await App.Database.GetBatchRecords();
                BatchDetailList = new ObservableRangeCollection<BatchRecord>(lstBatchDetails);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Refreshing Batch List has failed!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// For example, 3 of 8 gives 0.375 for the bar, and (int)37.5 = 37, so the status reads
        /// "Uploading...(37%)". Upload returns before this when there are no records, so the
        /// divisor is never zero here.
        /// </summary>
        private void UpdateProgressBar(int intCurrStep, int intTotalSteps, string strMessage)
        {
            double dblSteps = intCurrStep * 1.0 / intTotalSteps;
            int intPercent = (int)(dblSteps * 100);
            string strPercent = "(" + intPercent + "%)";

            ProgressProcess = dblSteps;
            ProgressStatus = strMessage + strPercent;
        }

        /// <summary>
        /// Like VB Mid, positions are one-based, but this trims the input first. Substring throws when
        /// the string is shorter than start plus length.
        /// </summary>
        private string Mid(string strData, int intStart, int intLength)
        {
            return strData.Trim().Substring(intStart - 1, intLength);
        }

        /// <summary>
        /// Returns everything from the one-based start position to the end of the trimmed string.
        /// </summary>
        private string Mid(string strData, int intStart)
        {
            return strData.Trim().Substring(intStart - 1);
        }

        /// <summary>
        /// Does nothing when no record is selected. The reload that follows is not awaited and
        /// shows its own loading indicator.
        /// </summary>
        private async void DeleteBatchDetail()
        {
            try
            {
                await ScreenLoading("Please wait");
                if (SelectedBatchDetail != null)
                {
                    await App.Database.DeleteBatchRecord(SelectedBatchDetail);
                    RefreshBatchDetailList();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to delete batch detail!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Removes every local record, whether or not it has been uploaded, and then reloads the
        /// list.
        /// </summary>
        private async void DeleteAllBatchDetail()
        {
            try
            {
                await ScreenLoading("Please wait");

                await App.Database.DeleteAllBatchRecord();
                RefreshBatchDetailList();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to delete batch details!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Resets the entry fields for the next record. The date goes back to now, and the first
        /// size is selected when one exists.
        /// </summary>
        public async void Clear()
        {
            try
            {
                await ScreenLoading("Please wait");

                SelectedDate = DateTime.Now;
                BatchID = "";
                KillNumber = "";
                Weight = "";

                // ElementAtOrDefault, with the null-conditional operator, covers both a null list
                // and an empty one.
                if (SizeList?.ElementAtOrDefault(0) != null)
                {
                    SelectedSize = SizeList[0];
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to clear!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Leaves this page through the navigation stack.
        /// </summary>
        public async void Close()
        {
            try
            {
                await ScreenLoading("Please wait");

                await CoreMethods.PopPageModel();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Copies the chosen batch's ID into BatchID as text. AddBatchDetail later turns it back
        /// into a number with ConvertToLong.
        /// </summary>
        public async void SelectBatch()
        {
            try
            {
                await ScreenLoading("Please wait");

                if (SelectedBatch != null)
                {
                    BatchID = SelectedBatch.BatchID.ToString();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// When SelectedSize is null, reading SizeDescription throws, and the exception goes to
        /// ManageExceptions.
        /// </summary>
        public async void GetWeight()
        {
            try
            {
                await ScreenLoading("Please wait");

                if (SelectedSize.SizeDescription.ToUpper().Contains("FULL"))
                {
                    long lngKillNumber = KillNumber.ConvertToLong();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Index 0 shows the records view at height 400, and index 1 shows the upload progress at
        /// height 200. Any other index shows the popup with both content flags false and keeps the
        /// previous title and height.
        /// </summary>
        public void ShowPopup(int intIndex)
        {
            IsUploading = false;
            IsView = false;

            switch (intIndex)
            {
                case 0:
                    PopupTitle = "Batch Records";
                    PopupHeight = 400;
                    IsView = true;
                    break;

                case 1:
                    PopupTitle = "Uploading";
                    PopupHeight = 200;
                    IsUploading = true;
                    break;
            }

            IsPopup = true;
        }

        /// <summary>
        /// Stops on a validation error. A kill number not yet in the local store is added at once,
        /// while a repeated one is added only if the user answers Yes. Each add path resets
        /// SelectedSize to the first size, and answering No adds nothing.
        /// </summary>
        public async Task Add()
        {
            try
            {
                await ScreenLoading("Please wait");

                string strErrorMessage = CheckDataEntry();
                if (strErrorMessage != "")
                {
                    await Error("Data Entry Error", strErrorMessage, "OK");
                    return;
                }

                // Looks up the kill number in the local database, not on the server.
                if (!await App.Database.CheckCarcassBatchScanned(KillNumber))
                {
                    AddBatchDetail();
                    if (SizeList?.ElementAtOrDefault(0) != null)
                    {
                        SelectedSize = SizeList[0];
                    }
                    return;
                }

                if (await Alert("Data Entry Verification", "Kill No Already Scanned, Are you Sure You Want To Add?", "Yes", "No"))
                {
                    AddBatchDetail();
                    if (SizeList?.ElementAtOrDefault(0) != null)
                    {
                        SelectedSize = SizeList[0];
                    }
                    return;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public async void View()
        {
            try
            {
                await ScreenLoading("Please wait");

                RefreshBatchDetailList();
                ShowPopup(0);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Returns an empty string when the entry is valid. Messages are joined together, so when
        /// both checks fail the text is "Kill Number Empty Or Not Numeric. Weight Empty Or Not
        /// Numeric."
        /// </summary>
        public string CheckDataEntry()
        {
            string strErrorMessage = "";

            // Kill Number
            long lngKillNumber = KillNumber.ConvertToLong();
            if (string.IsNullOrWhiteSpace(KillNumber) || lngKillNumber < 0)
            {
                strErrorMessage += "Kill Number Empty Or Not Numeric.";
            }

            // Weight
            if (string.IsNullOrWhiteSpace(Weight) || Weight.ConvertToDecimal() < 0)
            {
                strErrorMessage += " Weight Empty Or Not Numeric.";
            }

            return strErrorMessage;
        }

        /// <summary>
        /// Builds the record from the current fields and the logged-in operator's code. It needs a
        /// selected size. The record is stored locally first and then appended to BatchDetailList,
        /// so the view updates without a reload.
        /// </summary>
        public async void AddBatchDetail()
        {
            try
            {
                BatchRecord objBatchRecord = new BatchRecord()
                {
                    BatchID = BatchID.ConvertToLong(),
                    BatchDate = SelectedDate,
                    KillNumber = KillNumber.ConvertToLong(),
                    BatchWeight = Weight.ConvertToDecimal(),
                    OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                    SizeID = SelectedSize.SizeID,
                    SizeDescription = SelectedSize.SizeDescription
                };

                await App.Database.InsertBatchRecord(objBatchRecord);
                BatchDetailList.Add(objBatchRecord);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Asks for confirmation and then inserts each local record, in list order, inside one SQL
        /// Server transaction, updating the progress bar after each one. The local records are
        /// deleted only when no error occurred, so after a failed upload they stay for another try.
        /// </summary>
        public async void Upload()
        {
            bool blnError = false;

            List<BatchRecord> lstBatchDetails = await App.Database.GetBatchRecords();
            int intTotalRecords = lstBatchDetails.Count;
            if (intTotalRecords == 0)
            {
                await Alert("Alert", "No Batch Records to upload!", "Ok");
                return;
            }

            if (await Alert("Upload Batch", "Are you sure you want to Upload Batch?", "YES", "NO"))
            {
                await ScreenLoading("Please wait...");
                ShowPopup(1);
                ProgressStatus = "Uploading...";
                await Task.Delay(500);
                // Stays null until BeginTransaction succeeds, so a failure while opening the
                // connection reaches the catch with no transaction.
                SqlTransaction stTransaction = null;

                // The loading indicator is hidden before the loop, so only the upload popup shows
                // progress.
                ScreenFinished();
                try
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        scConnection.Open();
                        stTransaction = scConnection.BeginTransaction("UploadBatchTransaction");

                        for (int i = 0; i < intTotalRecords; i++)
                        {
                            await DBSQLBatchDetails.InsertAsync(scConnection, stTransaction,
                                lstBatchDetails[i].BatchDate, lstBatchDetails[i].KillNumber, lstBatchDetails[i].SizeID, lstBatchDetails[i].BatchWeight,
                                lstBatchDetails[i].BatchID);

                            UpdateProgressBar(i + 1, intTotalRecords, "Uploading...");
                        }

                        // Only a commit makes the inserted rows permanent. An exception before
                        // this point goes to the rollback in the catch.
                        stTransaction.Commit();
                        scConnection.Close();
                        ProgressStatus = "Upload Completed!";
                        ProgressFinished = true;
                        // Keeps "Upload Completed!" on screen for two seconds before the finally
                        // block closes the popup.
                        await Task.Delay(2000);
                    }
                }
                catch (Exception ex)
                {
                    // A failure during rollback is caught here so that the original exception is
                    // still reported below.
                    try
                    {
                        stTransaction.Rollback();
                    }
                    catch (Exception)
                    {
                        blnError = true;
                    }

                    await ManageExceptions(ex, "An error has occured!", true);
                    blnError = true;
                }
                finally
                {
                    // Clearing the local store and the list only on success keeps records that may
                    // not have reached the server.
                    if (!blnError)
                    {
                        await App.Database.DeleteAllBatchRecord();
                        BatchDetailList = new ObservableRangeCollection<BatchRecord>();
                    }
                    IsPopup = false;
                }
            }
        }

        /// <summary>
        /// Clear and RefreshBatchList are async void and are not awaited, so they overlap the size
        /// load. Sizes come from the local database, and the first one is selected when the list is
        /// not empty.
        /// </summary>
        public override async void Init(Object initData)
        {
            base.Init(initData);

            try
            {
                Clear();
                RefreshBatchList();

                SizeList = await App.Database.GetSizes();
                if (SizeList?.ElementAtOrDefault(0) != null)
                {
                    SelectedSize = SizeList[0];
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed load initial!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
    }
}
