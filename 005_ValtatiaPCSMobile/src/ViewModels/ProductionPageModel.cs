/*
 * Runs a production screen where scanning a pallet barcode records two weight transactions. When
 * the page appears it loads the "Processing" state ID, finds or creates a batch for today's date,
 * and loads the pallet and tare weight lists, all before any scan can use them. A scanned code is
 * parsed and, if it is a pallet code, that pallet is fetched. Two transactions are then written
 * against the current batch: one for the entered weight less tare, one for the rest of the pallet
 * weight. A label print is offered afterwards. Two flags shared by the scan handler and the view
 * lifecycle methods let only one barcode be processed at a time and block scans while the page is
 * hidden.
 */
using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public class ProductionPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Gate checked by BarcodeScanned; while true, further scans are ignored rather than
        /// queued.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Set while the page is off screen so that a scan finishing after the page disappeared
        /// leaves the scanner blocked.
        /// </summary>
        private bool m_blnViewHidden;
        private string m_strPopupTitle = "";
        private bool m_blnIsPopup;
        private DateTime m_dtSelectedDate = DateTime.Now;
        private ObservableRangeCollection<Pallet> m_lstPalletList = new ObservableRangeCollection<Pallet>();
        private Pallet m_objSelectedPallet;
        private List<TareWeight> m_lstTareWeightList = new List<TareWeight>();
        private TareWeight m_objSelectedTareWeight;
        private string m_strProductWeight = "";
        private string m_strSelectedPalletID = "";
        private string m_strPrintQty = "1";
        /// <summary>
        /// Batch row ID found or created by CreateNewBatch; it is attached to every transaction
        /// CreateTransaction writes.
        /// </summary>
        private long m_lngBatchID;
        private long m_lngBatchNo;
        /// <summary>
        /// ID of the "Processing" transaction state, set by GetProcessingState and applied to new
        /// transactions.
        /// </summary>
        private int m_intProcessingStateID;

        /// <summary>
        /// Barcode listener callback; async void, so callers cannot await it and the busy flag is
        /// the only protection against overlapping scans.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // Scanner was fired
            if (!m_blnScannerBusy)
            {
                // Scanner is not yet busy
                m_blnScannerBusy = true;
                // A failure during processing must not leave the scanner locked.
                try
                {
                    // Process Barcode
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // No more barcodes to process, unless the page was hidden meanwhile
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        public string PrintQty { get { return m_strPrintQty; } set { m_strPrintQty = value; RaisePropertyChanged(nameof(PrintQty)); } }
        public string PopupTitle { get { return m_strPopupTitle; } set { m_strPopupTitle = value; RaisePropertyChanged(nameof(PopupTitle)); } }
        public long BatchNo { get { return m_lngBatchNo; } set { m_lngBatchNo = value; RaisePropertyChanged(nameof(BatchNo)); } }
        public bool IsPopup { get { return m_blnIsPopup; } set { m_blnIsPopup = value; RaisePropertyChanged(nameof(IsPopup)); } }
        public DateTime SelectedDate { get { return m_dtSelectedDate; } set { m_dtSelectedDate = value; RaisePropertyChanged(nameof(SelectedDate)); } }
        /// <summary>
        /// Choosing a pallet also fills SelectedPalletID and PopupTitle from it; clearing the
        /// selection with null leaves those two values as they were.
        /// </summary>
        public Pallet SelectedPallet
        {
            get { return m_objSelectedPallet; }
            set
            {
                m_objSelectedPallet = value;
                if (m_objSelectedPallet != null)
                {
                    SelectedPalletID = m_objSelectedPallet.PalletID.ToString();
                    PopupTitle = m_objSelectedPallet.PalletNote.ToString();
                }
                RaisePropertyChanged(nameof(SelectedPallet));
            }
        }

        public ObservableRangeCollection<Pallet> PalletList { get { return m_lstPalletList; } set { m_lstPalletList = value; RaisePropertyChanged(nameof(PalletList)); } }

        public string ProductWeight { get { return m_strProductWeight; } set { m_strProductWeight = value; RaisePropertyChanged(nameof(ProductWeight)); } }
        public string SelectedPalletID { get { return m_strSelectedPalletID; } set { m_strSelectedPalletID = value; RaisePropertyChanged(nameof(SelectedPalletID)); } }
        public List<TareWeight> TareWeightList { get { return m_lstTareWeightList; } set { m_lstTareWeightList = value; RaisePropertyChanged(nameof(TareWeightList)); } }
        /// <summary>
        /// A non-null selection is written to AppSettings, so GetTareWeights can pick the same tare
        /// again the next time the page loads.
        /// </summary>
        public TareWeight SelectedTareWeight
        {
            get { return m_objSelectedTareWeight; }
            set
            {
                m_objSelectedTareWeight = value; if (m_objSelectedTareWeight != null)
                {
                    AppSettings.Instance.SelectedTare = m_objSelectedTareWeight.Tare;
                }
                RaisePropertyChanged(nameof(SelectedTareWeight));
            }
        }

        /// <summary>
        /// Validates and parses a scanned barcode under a loading indicator, then hands pallet
        /// codes to ProcessBarcodeAsync.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");
                // Codes of 11 characters or fewer are rejected before any parsing.
                if (strBarcode.Length > 11)
                {
                    ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                    if (objProductBarcodeEntity != null)
                    {
                        await ProcessBarcodeAsync(objProductBarcodeEntity);
                    }
                    else
                    {
                        // A null parse result means the code was not recognised; the message
                        // suggests downloading data again.
                        throw new AlertException("Invalid Barcode. Please download data if needed.");
                    }
                }
                else
                {
                    throw new AlertException("Invalid Barcode!");
                }
            }
            catch (ProductNotFoundException ex)
            {
                // ProcessBarcodeAsync catches its own failures first, so a product-not-found error
                // arriving here comes from the parse step. Master operators, or every operator
                // when AllowAllUsersToAssociate is set, may link the unknown code to a product.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await Alert("Alert", ex.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");
                        // The raw barcode text and symbology name are passed on so the association
                        // page can store the code exactly as it was scanned.
                        FullBarcode objFullBarcode = new FullBarcode()
                        {
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };

                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objFullBarcode, false, true);
                    }
                }
                else
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Processing barcode has failed!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Only codes that parse as pallets are accepted; the pallet number is looked up and passed
        /// to CreateTransaction.
        /// </summary>
        private async Task ProcessBarcodeAsync(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                if (objProductBarcodeEntity.IsPallet)
                {
                    int intPalletNo = objProductBarcodeEntity.PalletNo;
                    Pallet objPallet = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, intPalletNo);
                    await CreateTransaction(objPallet);
                    EmitSuccess();
                }
                else
                {
                    throw new AlertException("Invalid Barcode!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Processing pallet barcode has failed!", true);
            }
        }

        /// <summary>
        /// Looks up the state named "Processing" once when the page appears; CreateTransaction
        /// needs the ID it stores.
        /// </summary>
        private async Task GetProcessingState()
        {
            try
            {
                await ScreenLoading("Please wait");
                m_intProcessingStateID = DBSQLTransactionState.CheckTransactionStateID(MyDeclaration.SQLConnectionString, "Processing");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured getting the processing state!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Finds today's "Production" batch, or creates it, so scans on the same day share one
        /// batch.
        /// </summary>
        private async Task CreateNewBatch()
        {
            try
            {
                await ScreenLoading("Please wait");
                DateTime dtToday = DateTime.Now;
                // The batch number is a six-digit date: two-digit year, then month, then day.
                String strBatchNo = dtToday.ToString("yyMMdd");
                // Written to the field directly, so no BatchNo change notification is raised here.
                m_lngBatchNo = Converters.ConvertToLong(strBatchNo);
                Batch objBatch = DBSQLBatch.GetBatchByNo(MyDeclaration.SQLConnectionString, m_lngBatchNo, "Production");
                if (objBatch != null)
                {
                    m_lngBatchID = objBatch.BatchID;
                }
                else
                {
                    // No batch exists yet for this number and type, so one is inserted in the
                    // operator's name and its new ID is kept.
                    m_lngBatchID = DBSQLBatch.Insert(MyDeclaration.SQLConnectionString, m_lngBatchNo, dtToday, strBatchNo, "Production", false, 0, 0, 0, true, 0, null, null, true, AppSettings.Instance.Operator.OperatorName);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured creating a new batch!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Prints the label for a transaction serial number, but only when both printing settings
        /// are on and the operator confirms.
        /// </summary>
        private async Task Print(long lngSerialNo, int intPrintQty)
        {
            if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
            {
                if (await Alert("Alert", "Are you sure you want to print this label?", "Yes", "No"))
                {
                    // A result greater than zero is taken as success; any other result shows the
                    // failure message.
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, lngSerialNo, "OutputLabel", intPrintQty) > 0)
                    {
                        await Alert("Alert", "Label: (" + lngSerialNo.ToString() + ") has been sent to the printer!", "OK");
                    }
                    else
                    {
                        await Error("Error", "Print unsuccessful!", "OK");
                    }
                }
            }
            else
            {
                await Error("Error", "Mobile Printing not available!", "OK");
            }
        }

        /// <summary>
        /// Fills the tare list and restores the previously saved tare. If that tare is no longer in
        /// the list, the first entry is used; an empty list leaves the selection as it was.
        /// </summary>
        private async Task GetTareWeights()
        {
            await ScreenLoading("Please wait");
            try
            {
                TareWeightList = DBSQLTareWeight.GetTareWeight(MyDeclaration.SQLConnectionString, "");
                if (TareWeightList.Count > 0)
                {
                    // FirstOrDefault gives null when nothing matches, and IndexOf(null) then
                    // returns -1, which leads to the fallback below.
                    int i = TareWeightList.IndexOf(TareWeightList.FirstOrDefault(o => o.Tare.Equals(AppSettings.Instance.SelectedTare)));
                    if (i > -1)
                    {
                        SelectedTareWeight = TareWeightList[i];
                    }
                    else
                        SelectedTareWeight = TareWeightList[0];
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured getting new tare weight!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Loads "Bucket" pallets for SelectedDate and keeps only those whose timestamp falls on
        /// that same calendar day.
        /// </summary>
        public async Task GetPallets()
        {
            await ScreenLoading("Loading...");
            try
            {
                List<Pallet> lstPallets = DBSQLPallet.GetPallets(MyDeclaration.SQLConnectionString, SelectedDate, "Bucket");

                // A new collection is assigned rather than the old one being edited, so the
                // binding is notified through the PalletList setter.
                PalletList = new ObservableRangeCollection<Pallet>(lstPallets.Where(o => o.PalletDateTime.Date == SelectedDate.Date));
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured getting pallet information!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Splits a pallet into a clean transaction and a remainder transaction. Example: entered
        /// weight 12.5, tare 0.5, pallet weight 20 gives a clean weight of 12.0 and a remainder of
        /// 8.0.
        /// </summary>
        public async Task CreateTransaction(Pallet objPallet)
        {
            await ScreenLoading("Loading...");
            try
            {
                String strSerialNo = "";
                long lngTransactionID = -1;
                long lngHazardTransactionID = -1;

                decimal decCleanWeight = Converters.ConvertToDecimal(ProductWeight);
                String strProductCode = objPallet.PalletProductCode;
                String strPalletID = objPallet.PalletID.ToString();
                String strNote = "";

                if (String.IsNullOrWhiteSpace(strProductCode))
                {
                    throw new AlertException("Product Code not found!");
                }
                if (SelectedTareWeight == null)
                {
                    throw new AlertException("Tare Weight not selected!");
                }
                // This check runs on the entered weight less the selected tare.
                if (decCleanWeight - SelectedTareWeight.Weight < 0)
                {
                    throw new AlertException("Weight is Invalid!");
                }

                decCleanWeight -= SelectedTareWeight.Weight;

                // The remainder is not checked, so it can be negative when the net weight exceeds
                // the pallet weight.
                decimal decHazardWeight = objPallet.PalletWeight - decCleanWeight;

                String strProductType = DBSQLSubOperation.GetProductTypeFromPallet(MyDeclaration.SQLConnectionString, objPallet.PalletID);

                // Both transactions carry the same note, "@subop " followed by the product type,
                // then " BUCKET ID: " and the pallet ID.
                strNote = "@subop " + strProductType;
                strNote += " BUCKET ID: " + strPalletID;
                String strSupplier = DBSQLPalletDetail.GetSupplier(MyDeclaration.SQLConnectionString, objPallet.PalletID);

                strSerialNo = DBSQLTransaction.InsertNewTransaction(MyDeclaration.SQLConnectionString, strProductCode, decCleanWeight, m_lngBatchID, strSupplier, DateTime.Now, SelectedTareWeight.Weight, strNote);
                // The insert returns the serial number as text; converted to a number, it is also
                // the transaction ID that is printed.
                lngTransactionID = Converters.ConvertToLong(strSerialNo);
                if (lngTransactionID < 0)
                {
                    throw new AlertException("Unable to insert transaction record!");
                }
                await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, lngTransactionID);

                DBSQLTransaction.SetTransactionStateID(MyDeclaration.SQLConnectionString, strProductCode, lngTransactionID, m_intProcessingStateID);

                // The remainder transaction reuses the product code, batch, supplier and tare of
                // the clean one and differs only in weight.
                lngHazardTransactionID = Converters.ConvertToLong(DBSQLTransaction.InsertNewTransaction(MyDeclaration.SQLConnectionString, strProductCode, decHazardWeight, m_lngBatchID, strSupplier, DateTime.Now, SelectedTareWeight.Weight, strNote));
                if (lngHazardTransactionID > -1)
                {
                    DBSQLTransaction.SetTransactionStateID(MyDeclaration.SQLConnectionString, strProductCode, lngHazardTransactionID, m_intProcessingStateID);
                }
                await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, lngHazardTransactionID);

                // A negative quantity becomes 1; a quantity of zero is passed to the printer
                // unchanged.
                int intPrintQty = Converters.ConvertToInteger(PrintQty);
                if (intPrintQty < 0)
                {
                    intPrintQty = 1;
                }

                // Only the clean transaction's label is printed.
                await Print(lngTransactionID, intPrintQty);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error occured creating transactions!", true);
            }
            finally
            {
                ScreenFinished();
                // The weight entry is cleared whether or not the transactions succeeded, so every
                // scan needs a freshly entered weight.
                ProductWeight = "";
            }
        }

        /// <summary>
        /// Re-enables scanning, then loads the data in sequence. The state and batch IDs must be
        /// set before any scan creates transactions.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, System.EventArgs e)
        {
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
            await GetProcessingState();
            await CreateNewBatch();
            await GetPallets();
            await GetTareWeights();
        }

        /// <summary>
        /// Blocks scanning while the page is hidden. If a scan is still running, its finally block
        /// keeps the block in place, because the view-hidden flag is now true.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        /// <summary>
        /// Only passes initData to the base under a loading indicator; this model stores none of
        /// it.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);
            try
            {
            }
            finally
            {
                ScreenFinished();
            }

        }
    }
}
