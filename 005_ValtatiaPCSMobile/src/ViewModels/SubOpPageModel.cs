using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Plugin.SimpleAudioPlayer;
using Valtatia.AndroidUpdate;
using Valtatia.Xamarin.HardwareBarcode;

using ProductType = Valtatia.PCS.Mobile.Databases.Models.ProductType;
using Product = Valtatia.PCS.Mobile.Databases.Models.Product;
using SubOperation = Valtatia.PCS.Mobile.Models.SubOperationEntity;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Page model for the sub-op screen. It implements IBarcodeListener, whose BarcodeScanned
    /// method is the entry point for hardware scans.
    /// </summary>
    public class SubOpPageModel : BasePageModel, IBarcodeListener
    {
        #region Constants

        private const string INVALID_CODE = "Only Pallet Barcode\r\nOr Carton Barcode with S/N (21)\r\ncan be used in Sub Operation!";

        #endregion

        #region Fields

        /// <summary>
        /// Buffer for the records produced by one pallet, or by one non-traceable run over several
        /// transactions. It is recreated before each such run and collapsed by GroupAndSumSubOps
        /// into one row per product, so the screen shows product totals rather than one row per
        /// carton.
        /// </summary>
        private List<SubOperationEntity> m_lstProccessedSubOp;
        /// <summary>
        /// Product type descriptions split from comma-separated config values by SetConfigs.
        /// RemoveBatch reads this list and the next one; SubOpTransactionRemoval reads the third.
        /// Entries are not trimmed, so each must match a ProductTypeDescription exactly.
        /// </summary>
        private List<string> m_lstSubOpBatchExcludeProductType;
        private List<string> m_lstSubOpBatchRemovalIncludeProductType;
        private List<string> m_lstSubOpTransactionRemoval;
        /// <summary>
        /// Kill destination row ID, found or created in Init and passed to every kill row that
        /// NewKill writes.
        /// </summary>
        private long lngfldKillDestinationID;

        private string m_strDefaultProductConversionType;

        /// <summary>
        /// True while a scan or a typed code is being processed; BarcodeScanned drops hardware
        /// scans while it is set.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Backs the CanExecute of NonTraceableCommand. NonTraceableSubOp clears it for its whole
        /// run, which blocks both the command and hardware scans until the run ends.
        /// </summary>
        private bool m_blnNonTraceableCommandCanExecute;
        /// <summary>
        /// Set by BatchProductSelect so that ReverseInit uses the returned product to create a
        /// batch instead of processing it as a scan; ReverseInit clears it in its finally block.
        /// </summary>
        private bool m_blnBatchProductSelection;
        private bool m_blnShowLocation;
        /// <summary>
        /// Loaded from config and true by default. When it is on and per-transaction mode is off,
        /// NonTraceableSubOp checks the stock count and writes a single row. It also decides
        /// whether InsertRecordReturnID puts its record on the screen list directly or into the
        /// buffer.
        /// </summary>
        private bool m_blnNonTraceableSubOpCheckStockQty;

        private List<PalletLocation> m_lstPalletLocations;
        /// <summary>
        /// Stock location used by non-traceable sub-ops; NonTraceableSubOp stops with an alert when
        /// none is selected.
        /// </summary>
        private PalletLocation m_plPreviousLocation;

        private string m_strNonTraceableQty;
        private string m_strNonTraceableLabel;
        private bool m_blnIsPopupNonTraceable;
        private Entry m_eSelectedEntry;

        private bool m_blnUseWasteBatch;
        /// <summary>
        /// Loaded from the PromptToSelectBatch config. CheckBatch clears it on its first call, so
        /// the batch prompt is offered at most once after each Init.
        /// </summary>
        private bool m_blnIsPromptSelectBatch;

        private Color m_clSelectBatchColour;
        private string m_strBatchButtonText;
        private string m_strProductBatchButtonText;
        /// <summary>
        /// Result of the last parse. NonTraceableSubOp, ShowPopup(4) and CheckWeight read it after
        /// their popups close, and CheckWeight clears it when it finishes.
        /// </summary>
        private ProductBarcodeEntity m_pbeCurrentBarcode;

        private string m_strBatchNo;
        private DateTime m_BatchDate;
        private List<Batch> m_BatchList;
        private Batch m_SelectedBatch;

        private bool m_blnIsPopup;
        private bool m_blnIsLookup;
        private bool m_blnIsEnterWeight;
        private bool m_blnIsPopupSelectBatch;

        private string m_strPopupTitle;
        private int m_intPopupHeight;

        private string m_strEnterWeight;
        private List<TareWeight> m_lstTareWeightList;
        private TareWeight m_objSelectedTareWeight;

        private string m_strNewSubOpLabel;
        private string m_strProductTypeLabel;

        /// <summary>
        /// Words used inside prompts and messages. Init replaces these four under the customer
        /// customisation that renames pallets to buckets and product types to retorts.
        /// </summary>
        private string m_strSubOp;
        private string m_strSubOperation;
        private string m_strPallet;
        private string m_strProductType;

        /// <summary>
        /// Synthetic pallet barcode built by SelectPallet; it is cleared when SelectPallet and
        /// CheckWeight finish.
        /// </summary>
        private string m_strPalletBarcode;

        private DateTime m_dtSelectedDate;
        private List<Pallet> m_lstPalletList;
        private Pallet m_objSelectedPallet;
        private ObservableRangeCollection<SubOperationEntity> m_lstSubOperation;
        private ObservableRangeCollection<ProductType> m_lstProductType;

        private string m_strEnteredProductCode;
        /// <summary>
        /// Backing fields for the Product* properties. They hold the item currently being recorded
        /// and are copied into each record by the InsertRecord methods.
        /// </summary>
        private string m_strScannedBarcode;
        private string m_strScannedProductCode;
        private string m_strScannedProductDesc;
        private string m_strScannedProductSerialNo;
        private int m_intScannedProductQty;
        private decimal m_decScannedProductWeight;
        private bool m_blnIsPopupCountInfo;
        private bool m_blnIsItemLookupFinished;
        private int m_intTotalScannedProduct;
        private int m_intItemIndex;

        private bool m_blnIsStartedSubOp;
        private ProductType m_selectedProductType;

        private bool m_blnIsPopupSerialNo;
        private string m_strSerialNo;
        private bool m_blnEnterPalletID;

        #endregion

        #region IBarcodeListener

        /// <summary>
        /// Ignores a scan while another is still being processed or a non-traceable sub-op is
        /// running. The busy flag is reset in finally, so an exception during processing cannot
        /// leave the scanner blocked.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy && m_blnNonTraceableCommandCanExecute)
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

        #endregion

        public Command<object> LoadMoreItemsCommand { get; set; }

        #region Commands

       /// <summary>
       /// A new Command is built on each read of this property. It sets the busy flag first, so
       /// hardware scans are ignored while a typed code is processed. A blank entry after trimming
       /// is reported through ManageExceptions and never reaches ProcessBarcode. The symbology is
       /// passed as empty because the text was typed.
       /// </summary>
       public Command<string> BarcodeEnteredCommand
        {
            get
            {
                return new Command<string>(async (strBarcode) =>
                {
                    try
                    {
                        m_blnScannerBusy = true;
                        if (strBarcode.Trim() == "")
                        {
                            throw new AlertException("Please enter Barcode or Product Code!");
                        }

                        await ProcessBarcode(strBarcode, "");
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured processing barcode!", true);
                    }
                    finally
                    {
                        m_blnScannerBusy = false;
                    }
                });
            }
        }

        /// <summary>
        /// After the operator confirms, only the on-screen list and counter are reset and
        /// IsStartedSubOp is cleared; rows already written to the database stay as they are.
        /// </summary>
        public Command NewSubOpCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        if (await Alert("New " + m_strSubOperation + "!", "Are you sure you want to continue?", "YES", "NO"))
                        {
                            IsStartedSubOp = false;
                            SubOperationList = new ObservableRangeCollection<SubOperationEntity>();
                            TotalScannedProduct = SubOperationList.Count();
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured creating a new sub op!", true);
                    }
                });
            }
        }

        /// <summary>
        /// Opens the product list and passes IsPopupCountInfo to it. IsItemLookupFinished is
        /// cleared once the push completes; ViewIsAppearing opens the count popup only if that flag
        /// is true when the screen returns.
        /// </summary>
        public Command ItemLookupCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        await CoreMethods.PushPageModel<ProductPageModel>(IsPopupCountInfo);
                        IsItemLookupFinished = false;
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                });
            }
        }

        public Command LookupCommand { get; }

        public Command SelectBatchCommand { get; }

        public Command SerialCommand { get; }

        public Command NonTraceableCommand { get; }

        public Command BatchProductSelectCommand { get; }

        /// <summary>
        /// Marks the product page as opened for creating a batch. The chosen product comes back
        /// through ReverseInit, which then calls CreateProductBatch instead of processing it.
        /// </summary>
        private async void BatchProductSelect()
        {
            m_blnBatchProductSelection = true;
            await CoreMethods.PushPageModel<ProductPageModel>(true);
        }

        /// <summary>
        /// Creates a batch for the product and selects it, which also updates the batch buttons
        /// through the SelectedBatch setter. It then reloads BatchList for BatchDate so the new
        /// batch appears in the batch picker.
        /// </summary>
        private async Task CreateProductBatch(string strProductCode)
        {
            SelectedBatch = await Batch.CreateProductBatch(strProductCode);
            BatchList = Batch.GetBatchByDate(MyDeclaration.SQLConnectionString, BatchDate);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Controls whether the location picker of the non-traceable popup is visible. Init turns
        /// it off in quantity-only mode.
        /// </summary>
        public bool ShowLocation 
        {
            get
            {
                return m_blnShowLocation;
            }
            set
            {
                m_blnShowLocation = value;
                RaisePropertyChanged(nameof(ShowLocation));
            }
        }

        /// <summary>
        /// True when the selected type's description, upper-cased, equals the configured
        /// break-pallet type. Only the description is upper-cased, so the setting must be stored in
        /// capitals: a type named 'Break' matches a setting of 'BREAK'. ProcessPalletBarcode uses
        /// this to unlink cartons from the pallet instead of sub-opping them.
        /// </summary>
        public bool BreakPallet
        {
            get
            {
                return SelectedProductType != null && SelectedProductType.ProductTypeDescription.ToUpper() == AppSettings.Instance.SubOperationBreakPalletType;
            }
        }

        /// <summary>
        /// True when the selected type's description is in the SubOpTransactionRemoval config list,
        /// compared exactly and with case; false when no type is selected.
        /// </summary>
        public bool SubOpTransactionRemoval
        {
            get
            {
                return SelectedProductType != null && m_lstSubOpTransactionRemoval.Contains(SelectedProductType.ProductTypeDescription);
            }
        }

        public List<PalletLocation> PalletLocations
        {
            get
            {
                return m_lstPalletLocations;
            }
            set
            {
                m_lstPalletLocations = value;
                RaisePropertyChanged(nameof(PalletLocations));
            }
        }

        public PalletLocation PreviousLocation
        {
            get
            {
                return m_plPreviousLocation;
            }
            set
            {
                m_plPreviousLocation = value;
                RaisePropertyChanged(nameof(PreviousLocation));
            }
        }

        /// <summary>
        /// Text typed in the non-traceable popup. NonTraceableSubOp reads it as a weight or as a
        /// whole count, depending on the product.
        /// </summary>
        public string NonTraceableQty
        {
            get
            {
                return m_strNonTraceableQty;
            }
            set
            {
                m_strNonTraceableQty = value;
                RaisePropertyChanged(nameof(NonTraceableQty));
            }
        }

        public string NonTraceableLabel
        {
            get
            {
                return m_strNonTraceableLabel;
            }
            set
            {
                m_strNonTraceableLabel = value;
                RaisePropertyChanged(nameof(NonTraceableLabel));
            }
        }

        public bool IsPopupNonTraceable
        {
            get { return m_blnIsPopupNonTraceable; }
            set { m_blnIsPopupNonTraceable = value; RaisePropertyChanged(nameof(IsPopupNonTraceable)); }
        }

        /// <summary>
        /// Entry control that ProcessEnteredSerial unfocuses after it handles a serial.
        /// </summary>
        public Entry SelectedEntry
        {
            get { return m_eSelectedEntry; }
            set { m_eSelectedEntry = value; RaisePropertyChanged(nameof(SelectedEntry)); }
        }

        public Color SelectBatchColour
        {
            get
            {
                return m_clSelectBatchColour;
            }
            set
            {
                m_clSelectBatchColour = value;
                RaisePropertyChanged(nameof(SelectBatchColour));
            }
        }

        public string BatchButtonText
        {
            get
            {
                return m_strBatchButtonText;
            }
            set
            {
                m_strBatchButtonText = value;
                RaisePropertyChanged(nameof(BatchButtonText));
            }
        }

        public string ProductBatchButtonText
        {
            get
            {
                return m_strProductBatchButtonText;
            }
            set
            {
                m_strProductBatchButtonText = value;
                RaisePropertyChanged(nameof(ProductBatchButtonText));
            }
        }

        public ProductBarcodeEntity CurrentBarcode
        {
            get
            {
                return m_pbeCurrentBarcode;
            }
            set
            {
                m_pbeCurrentBarcode = value;
                RaisePropertyChanged(nameof(CurrentBarcode));
            }
        }

        /// <summary>
        /// Text of the batch number. WasteBatch fills it from the date and converts it into the
        /// number of a new waste batch.
        /// </summary>
        public string BatchNo
        {
            get
            {
                return m_strBatchNo;
            }
            set
            {
                m_strBatchNo = value;
                RaisePropertyChanged(nameof(BatchNo));
            }
        }

        /// <summary>
        /// Date that DownloadBatches and CreateProductBatch use to load BatchList; Init sets it to
        /// the current time.
        /// </summary>
        public DateTime BatchDate
        {
            get
            {
                return m_BatchDate;
            }
            set
            {
                m_BatchDate = value;
                RaisePropertyChanged(nameof(BatchDate));
            }
        }

        public List<Batch> BatchList
        {
            get
            {
                return m_BatchList;
            }
            set
            {
                m_BatchList = value;
                RaisePropertyChanged(nameof(BatchList));
            }
        }

        /// <summary>
        /// The setter also drives the batch buttons. A batch shows 'Batch (n)' in blue with its
        /// product code, for example 'Batch (42)' for BatchNo 42; null restores 'Select Batch' in
        /// red and the 'Product Batch' label.
        /// </summary>
        public Batch SelectedBatch
        {
            get
            {
                return m_SelectedBatch;
            }
            set
            {
                m_SelectedBatch = value;
                if (m_SelectedBatch != null)
                {
                    BatchButtonText = string.Format("Batch ({0})", m_SelectedBatch.BatchNo);
                    SelectBatchColour = Color.FromHex("#2196F3");
                    ProductBatchButtonText = m_SelectedBatch.ProductCode;
                }
                else
                {
                    BatchButtonText = "Select Batch";
                    SelectBatchColour = Color.Red;
                    ProductBatchButtonText = "Product Batch";
                }

                RaisePropertyChanged(nameof(SelectedBatch));
            }
        }

        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set { m_blnIsPopup = value; RaisePropertyChanged(nameof(IsPopup)); }
        }

        public bool IsLookup
        {
            get { return m_blnIsLookup; }
            set { m_blnIsLookup = value; RaisePropertyChanged(nameof(IsLookup)); }
        }

        public bool IsEnterWeight
        {
            get { return m_blnIsEnterWeight; }
            set { m_blnIsEnterWeight = value; RaisePropertyChanged(nameof(IsEnterWeight)); }
        }

        public bool IsPopupSelectBatch
        {
            get { return m_blnIsPopupSelectBatch; }
            set { m_blnIsPopupSelectBatch = value; RaisePropertyChanged(nameof(IsPopupSelectBatch)); }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set { m_strPopupTitle = value; RaisePropertyChanged(nameof(PopupTitle)); }
        }

        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set { m_intPopupHeight = value; RaisePropertyChanged(nameof(PopupHeight)); }
        }

        public string EnterWeight
        {
            get
            {
                return m_strEnterWeight;
            }
            set
            {
                m_strEnterWeight = value;
                RaisePropertyChanged(nameof(EnterWeight));
            }
        }

        public List<TareWeight> TareWeightList
        {
            get
            {
                return m_lstTareWeightList;
            }
            set
            {
                m_lstTareWeightList = value;
                RaisePropertyChanged(nameof(TareWeightList));
            }
        }

        /// <summary>
        /// Selecting a tare stores its Tare value in AppSettings, which GetTareWeights uses to
        /// preselect the same tare next time. Setting null leaves the stored value unchanged.
        /// </summary>
        public TareWeight SelectedTareWeight
        {
            get
            {
                return m_objSelectedTareWeight;
            }
            set
            {
                m_objSelectedTareWeight = value;

                if (m_objSelectedTareWeight != null)
                {
                    AppSettings.Instance.SelectedTare = m_objSelectedTareWeight.Tare;
                }

                RaisePropertyChanged(nameof(SelectedTareWeight));
            }
        }

        public string NewSubOpLabel
        {
            get
            {
                return m_strNewSubOpLabel;
            }
            set
            {
                m_strNewSubOpLabel = value;
                RaisePropertyChanged(nameof(NewSubOpLabel));
            }
        }

        public string ProductTypeLabel
        {
            get
            {
                return m_strProductTypeLabel;
            }
            set
            {
                m_strProductTypeLabel = value;
                RaisePropertyChanged(nameof(ProductTypeLabel));
            }
        }

        /// <summary>
        /// Date for which GetPallets loads the bucket list.
        /// </summary>
        public DateTime SelectedDate
        {
            get
            {
                return m_dtSelectedDate;
            }
            set
            {
                m_dtSelectedDate = value;
                RaisePropertyChanged(nameof(SelectedDate));
            }
        }

        public List<Pallet> PalletList
        {
            get
            {
                return m_lstPalletList;
            }
            set
            {
                m_lstPalletList = value;
                RaisePropertyChanged(nameof(PalletList));
            }
        }

        public Pallet SelectedPallet
        {
            get
            {
                return m_objSelectedPallet;
            }
            set
            {
                m_objSelectedPallet = value;
                RaisePropertyChanged(nameof(SelectedPallet));
            }
        }

        public int ItemIndex
        {
            get
            {
                return m_intItemIndex;
            }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged(nameof(ItemIndex));
            }
        }

        public ObservableRangeCollection<ProductType> ProductTypeList
        {
            get
            {
                return m_lstProductType;
            }
            set
            {
                m_lstProductType = value;
                RaisePropertyChanged(nameof(ProductTypeList));
            }
        }

        /// <summary>
        /// Rows shown on screen, newest first. InsertRecord, InsertRecordReturnID,
        /// InsertRecordNoSubOp and GroupAndSumSubOps insert at index 0 and refresh
        /// TotalScannedProduct after each change.
        /// </summary>
        public ObservableRangeCollection<SubOperationEntity> SubOperationList
        {
            get
            {
                return m_lstSubOperation;
            }
            set
            {
                m_lstSubOperation = value;
                RaisePropertyChanged(nameof(SubOperationList));
            }
        }

        /// <summary>
        /// Must be set before any scan. ProcessBarcode refuses codes without it, and every record
        /// builder reads its ProductTypeID.
        /// </summary>
        public ProductType SelectedProductType
        {
            get
            {
                return m_selectedProductType;
            }
            set
            {
                m_selectedProductType = value;
                RaisePropertyChanged(nameof(SelectedProductType));
            }
        }

        public string EnteredProductCode
        {
            get
            {
                return m_strEnteredProductCode;
            }
            set
            {
                m_strEnteredProductCode = value;
                RaisePropertyChanged(nameof(EnteredProductCode));
            }
        }

        public string ProductCode
        {
            get
            {
                return m_strScannedProductCode;
            }
            set
            {
                m_strScannedProductCode = value;
                RaisePropertyChanged(nameof(ProductCode));
            }
        }

        public string ProductBarcode
        {
            get
            {
                return m_strScannedBarcode;
            }
            set
            {
                m_strScannedBarcode = value;
                RaisePropertyChanged(nameof(ProductBarcode));
            }
        }

        public string ProductDesc
        {
            get
            {
                return m_strScannedProductDesc;
            }
            set
            {
                m_strScannedProductDesc = value;
                RaisePropertyChanged(nameof(ProductDesc));
            }
        }

        public int ProductQty
        {
            get
            {
                return m_intScannedProductQty;
            }
            set
            {
                m_intScannedProductQty = value;
                RaisePropertyChanged(nameof(ProductQty));
            }
        }

        public decimal ProductWeight
        {
            get
            {
                return m_decScannedProductWeight;
            }
            set
            {
                m_decScannedProductWeight = value;
                RaisePropertyChanged(nameof(ProductWeight));
            }
        }

        public string ProductSerialNo
        {
            get
            {
                return m_strScannedProductSerialNo;
            }
            set
            {
                m_strScannedProductSerialNo = value;
                RaisePropertyChanged(nameof(ProductSerialNo));
            }
        }

        /// <summary>
        /// Row count of SubOperationList, refreshed after every insert. For pallets it counts
        /// product summary rows, not cartons.
        /// </summary>
        public int TotalScannedProduct
        {
            get
            {
                return m_intTotalScannedProduct;
            }
            set
            {
                m_intTotalScannedProduct = value;
                RaisePropertyChanged(nameof(TotalScannedProduct));
            }
        }

        public bool IsPopupCountInfo
        {
            get { return m_blnIsPopupCountInfo; }
            set { m_blnIsPopupCountInfo = value; RaisePropertyChanged(nameof(IsPopupCountInfo)); }
        }

        public bool IsItemLookupFinished
        {
            get { return m_blnIsItemLookupFinished; }
            set { m_blnIsItemLookupFinished = value; RaisePropertyChanged(nameof(IsItemLookupFinished)); }
        }

        /// <summary>
        /// Set by the first record written and cleared by NewSubOpCommand.
        /// </summary>
        public bool IsStartedSubOp
        {
            get { return m_blnIsStartedSubOp; }
            set { m_blnIsStartedSubOp = value; RaisePropertyChanged(nameof(IsStartedSubOp)); }
        }

        public bool IsPopupSerialNo
        {
            get
            {
                return m_blnIsPopupSerialNo;
            }
            set
            {
                m_blnIsPopupSerialNo = value;
                RaisePropertyChanged(nameof(IsPopupSerialNo));
            }
        }

        public string SerialNo
        {
            get
            {
                return m_strSerialNo;
            }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged(nameof(SerialNo));
            }
        }

        /// <summary>
        /// Switches the serial popup between pallet and carton entry. The title follows only while
        /// the serial popup is visible, and ProcessEnteredSerial reads this flag to choose the
        /// pallet or carton path.
        /// </summary>
        public bool EnterPalletID
        {
            get { return m_blnEnterPalletID; }
            set
            {
                m_blnEnterPalletID = value;

                if (m_blnIsPopupSerialNo)
                {
                    if (m_blnEnterPalletID)
                    {
                        PopupTitle = "Enter Pallet No";
                    }
                    else
                    {
                        PopupTitle = "Enter Internal Serial No";
                    }
                }

                RaisePropertyChanged(nameof(EnterPalletID));
            }
        }

        #endregion

        /// <summary>
        /// Records a sub-op for a product without a traceable serial. The quantity or weight comes
        /// from NonTraceableQty and the stock from PreviousLocation. It is async void and is
        /// started both by NonTraceableCommand and, without being awaited, by ProcessBarcode, so
        /// all its errors are reported here through ManageExceptions.
        /// </summary>
        private async void NonTraceableSubOp()
        {
            try
            {
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();

                long lngSubOpID = -1;
                bool blnOverSubOp = false;
                // CurrentBarcode has to be set by ProcessBarcode before this runs; its full
                // barcode is stored on every record this run writes.
                string strFullBarcode = CurrentBarcode.FullBarcode;
                bool blnProductWeightBase = false;
                int intQty = 1;

                // The customer stamped on sub-opped transactions is the selected batch's
                // description, or 'N/A' when no batch is selected.
                string strCustomer = "N/A";
                if (SelectedBatch != null)
                {
                    strCustomer = SelectedBatch.BatchDescription;
                }

                try
                {
                    decimal decStockWeight = 0;

                    Product pProduct = App.Database.GetProduct(CurrentBarcode.ProductCode, true);
                    if (pProduct == null)
                    {
                        throw new AlertException("The Product could not be found, Please download data if needed.");
                    }
                    // A null ProductWeightBase is treated as quantity-based.
                    if (pProduct.ProductWeightBase != null) { blnProductWeightBase = (bool)pProduct.ProductWeightBase; }

                    if (PreviousLocation == null)
                    {
                        throw new AlertException("No Stock location selected");
                    }

                    // Weight-based products read the entry as a decimal weight and leave intQty at
                    // 1; other products read it as a whole count. For example, '2.5' becomes a
                    // weight of 2.5, while for a count product '3' becomes 3. Zero or a negative
                    // value stops the run with an alert.
                    if (blnProductWeightBase)
                    {
                        decStockWeight = Converters.ConvertToDecimal(NonTraceableQty);
                        if (decStockWeight <= 0)
                        {
                            throw new AlertException("Weight entered is invalid!");
                        }

                        CurrentBarcode.ProductWeight = decStockWeight;
                    }
                    else
                    {
                        intQty = Converters.ConvertToInteger(NonTraceableQty);
                        if (intQty <= 0)
                        {
                            throw new AlertException("Quantity entered is invalid!");
                        }

                        CurrentBarcode.ProductQty = intQty;
                    }

                    // Copies the barcode into the Product* properties, which InsertRecordReturnID
                    // reads to build the record. The quantity is cast to int, and for weight-based
                    // products it keeps whatever quantity the parsed barcode carried.
                    ProductCode = CurrentBarcode.ProductCode;
                    ProductDesc = CurrentBarcode.ProductDescription;
                    ProductBarcode = CurrentBarcode.ProductEANBarcode;
                    ProductQty = (int)CurrentBarcode.ProductQty;
                    ProductWeight = CurrentBarcode.ProductWeight;

                    using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        using (Databases.SQLServer.WebService.SqlTransaction stTransaction = scConnection.BeginTransaction("SubOpTransaction"))
                        {
                            try
                            {
                                // Stock-count mode: the requested quantity is compared with the
                                // stock at the location, and one sub-op row is written for the
                                // whole quantity. NonTraceable.SubOpAsync then adjusts the stock
                                // and is told whether the operator accepted going over it.
                                if (m_blnNonTraceableSubOpCheckStockQty && !AppSettings.Instance.NonTraceablePerTransaction)
                                {
                                    int intStock = await Helpers.NonTraceable.GetCurrentStockAsync(scConnection, stTransaction, CurrentBarcode.ProductCode, PreviousLocation.PalletLocationID);
                                    // Example: 5 requested with 3 in stock asks the operator.
                                    // Answering No returns before Commit, so nothing from this run
                                    // is committed, and the popup stays open.
                                    if (ProductQty > intStock)
                                    {
                                        blnOverSubOp = await YesNoError("Alert", "Product (" + CurrentBarcode.ProductCode + ") does not have enough stock to subop! Do you wish to continue?", "Yes", "No");
                                        if (!blnOverSubOp)
                                        {
                                            return;
                                        }
                                    }

                                    // An ID of -1 means no row ID came back; the alert that
                                    // follows rolls back the whole transaction.
                                    lngSubOpID = await InsertRecordReturnID(strFullBarcode, scConnection, stTransaction);

                                    if (lngSubOpID > -1)
                                    {
                                        await Helpers.NonTraceable.SubOpAsync(scConnection, stTransaction, CurrentBarcode, lngSubOpID, PreviousLocation.PalletLocationID, blnOverSubOp);
                                    }
                                    else
                                    {
                                        throw new AlertException("Sub Operation is unable to be completed!");
                                    }
                                }
                                else
                                {
                                    // Oldest-transaction mode: stock is taken from existing
                                    // transactions, each recorded on its own and then grouped for
                                    // the screen. The buffer is reset so that only this run's
                                    // records are grouped.
                                    m_lstProccessedSubOp = new List<SubOperationEntity>();

                                    List<Transaction> lstTransactions = new List<Transaction>();
                                    if (blnProductWeightBase)
                                    {
                                        // The stock weight at the location decides the path. None
                                        // at all stops with an alert; less than requested asks the
                                        // operator. For example, 8 available against 10 requested
                                        // prompts, and accepting continues with the full 10.
                                        decimal decStock = Helpers.NonTraceable.GetCurrentStockWeight(scConnection, ProductCode, PreviousLocation.PalletLocationID, stTransaction);

                                        if (decStock <= 0)
                                        {
                                            throw new AlertException("Product (" + ProductCode + ") has no stock available to sub op.");
                                        }
                                        else if (decStock < ProductWeight)
                                        {
                                            if (!await YesNoError("Alert", string.Format("Product ({0}) only has {1} available to sub op, Do you wish to continue?", ProductCode, decStock), "Yes", "No"))
                                            {
                                                return;
                                            }
                                        }

                                        // DecreaseStockByWeight creates one transaction for the
                                        // weight removed. That transaction is reloaded so its ID
                                        // and net weight go onto the sub-op record. If either call
                                        // returns null, no record is written, yet the run still
                                        // commits and reports success.
                                        Helpers.NonTraceable.Transaction transaction = Helpers.NonTraceable.DecreaseStockByWeight(scConnection, ProductCode, ProductWeight, PreviousLocation.PalletLocationID, AppSettings.Instance.Operator.OperatorCode, AppSettings.Instance.DeviceName, stTransaction);
                                        if (transaction != null)
                                        {
                                            Transaction tTransaction = DBSQLTransaction.GetTransactionByID(scConnection, transaction.TransactionID, stTransaction);
                                            if (tTransaction != null)
                                            {
                                                lngSubOpID = tTransaction.TransactionID;
                                                // The transaction ID also serves as the serial
                                                // number, and the quantity is 1 because one
                                                // transaction is recorded.
                                                ProductSerialNo = lngSubOpID.ToString();
                                                ProductQty = 1;
                                                ProductWeight = tTransaction.TransactionNetWeight;

                                                // InsertRecordReturnID reads the properties set just
                                                // above. The transaction is then marked as sold and
                                                // linked to the new sub-op ID, and its pallet totals
                                                // are refreshed.
                                                lngSubOpID = await InsertRecordReturnID(strFullBarcode, scConnection, stTransaction);

                                                await DBSQLPalletDetail.MarkCartonAsSoldAsync(scConnection, stTransaction, tTransaction.TransactionID);
                                                await DBSQLTransaction.MarkTransactionAsSubOpAsync(scConnection, stTransaction, tTransaction.TransactionID, lngSubOpID, strCustomer);
                                                await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, tTransaction.TransactionID);

                                                GroupAndSumSubOps(strFullBarcode);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Quantity-based: fetches up to intQty of the oldest
                                        // transactions or serials at the location, depending on
                                        // the per-transaction setting.
                                        if (AppSettings.Instance.NonTraceablePerTransaction)
                                        {
                                            lstTransactions = await DBSQLTransaction.GetOldestTransactions(scConnection, stTransaction, ProductCode, PreviousLocation.PalletLocationID, intQty);
                                        }
                                        else
                                        {
                                            lstTransactions = await DBSQLTransaction.GetOldestSerialsAsync(scConnection, stTransaction, ProductCode, PreviousLocation.PalletLocationID, intQty);
                                        }

                                        List<long> lstSerials = lstTransactions.Select(t => t.TransactionID).ToList();
                                        if (lstTransactions.Count > 0)
                                        {
                                            // Fewer transactions than requested asks the operator.
                                            // Example: 5 requested and 3 found; if the operator
                                            // accepts, 3 records are written, otherwise the method
                                            // returns without Commit.
                                            if (intQty > lstTransactions.Count)
                                            {
                                                blnOverSubOp = await YesNoError("Alert", "Product (" + ProductCode + ") only has " + lstTransactions.Count.ToString() + " carton(s) available to sub op, Do you wish to continue?", "Yes", "No");
                                                if (!blnOverSubOp)
                                                {
                                                    return;
                                                }
                                            }

                                            // Each transaction becomes its own record with
                                            // quantity 1 and its own net weight. It is then marked
                                            // as sold, linked to the sub-op, and its pallet is
                                            // refreshed.
                                            foreach (Transaction tTransaction in lstTransactions)
                                            {
                                                lngSubOpID = tTransaction.TransactionID;
                                                ProductSerialNo = lngSubOpID.ToString();
                                                ProductQty = 1;
                                                ProductWeight = tTransaction.TransactionNetWeight;

                                                lngSubOpID = await InsertRecordReturnID(strFullBarcode, scConnection, stTransaction);

                                                await DBSQLPalletDetail.MarkCartonAsSoldAsync(scConnection, stTransaction, tTransaction.TransactionID);
                                                await DBSQLTransaction.MarkTransactionAsSubOpAsync(scConnection, stTransaction, tTransaction.TransactionID, lngSubOpID, strCustomer);
                                                await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, tTransaction.TransactionID);
                                            }

                                            GroupAndSumSubOps(strFullBarcode);
                                        }
                                        else
                                        {
                                            throw new AlertException("Product (" + ProductCode + ") has no stock available to sub op.");
                                        }
                                    }
                                }

                                // Reached only on the paths that complete: the popup closes and
                                // the entry resets to 1 just before Commit.
                                IsPopup = false;
                                NonTraceableQty = "1";

                                stTransaction.Commit();

                                EmitSuccess();
                            }
                            catch (Exception ex)
                            {
                                // Rolls back and rethrows so that the enclosing catch reports the
                                // error. The finally at the end re-enables the command either way.
                                stTransaction.Rollback();
                                throw;
                            }
                        }
                        
                        scConnection.Close();
                    }
                }
                catch(Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured processing non-traceable barcode!", true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing non-traceable barcode!", true);
            }
            finally
            {
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// Clears the item fields before each parse so values from the previous scan are not
        /// written into the next record; ProductCode is left unchanged. The empty ProductSerialNo
        /// is what makes InsertRecord skip the batch writes for items without a serial.
        /// </summary>
        private void ResetProductValue()
        {
            ProductBarcode = "";
            ProductDesc = "";
            ProductQty = 1;
            ProductWeight = 0;
            ProductSerialNo = "";
        }

        private string ExtractPalletNo(string strData)
        {
            return strData.Substring(strData.Length - 6);
        }

        /// <summary>
        /// Central dispatcher for scanned, typed and synthetic codes. The order matters: a product
        /// type must be chosen, the one-time batch prompt may divert to the batch popup, the
        /// product fields are reset, and only then is the code parsed and routed. A
        /// ProductNotFoundException is handled on its own; every other error goes to
        /// ManageExceptions, and the loading screen is closed in every case.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                if (SelectedProductType == null)
                {
                    throw new AlertException("Please select " + m_strProductType + " first!");
                }

                // When the operator agrees to pick a batch, the batch popup opens and this code is
                // dropped, so it has to be scanned again.
                if (await CheckBatch())
                {
                    ShowPopup(2);
                    return;
                }

                ResetProductValue();

                ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (objProductBarcodeEntity != null)
                {
                    // CurrentBarcode is kept because the weight popup and the non-traceable popup
                    // finish their work from it later, after this method has returned.
                    CurrentBarcode = objProductBarcodeEntity;
                    string strSerialNo = objProductBarcodeEntity.ProductSerialNo ?? "";
                    strSerialNo = strSerialNo.Trim();

                    if (CurrentBarcode.ProductTraceble)
                    {
                        if (CurrentBarcode.IsPallet)
                        {
                            // Pallet
                            if (await Alert(m_strPallet + " Barcode Detected!", "Are you sure you want to " + m_strSubOp + " this " + m_strPallet + " ID '" + objProductBarcodeEntity.PalletNo + "'?", "YES", "NO"))
                            {
                                // Under the GALNETRA customisation a pallet, or bucket, must be
                                // weighed first. CheckWeight runs the pallet processing after the
                                // weight is entered.
                                if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                                {
                                    ShowPopup(1);
                                }
                                else
                                {
                                    await ProcessPalletBarcode(CurrentBarcode);
                                }
                            }
                        }
                        else
                        {
                            // A carton with a serial takes the serial path only when
                            // MyDeclaration.GetLevelFromSerialNo is set. Without a serial, or with
                            // that setting off, it is recorded as a plain item and no transaction
                            // or pallet is marked.
                            if (strSerialNo.Length == 0)
                            {
                                // OTHERS
                                await ProcessBarcodeWithOutSerialNo(CurrentBarcode);
                            }
                            else if (MyDeclaration.GetLevelFromSerialNo)
                            {
                                // CARTON LEVEL
                                await ProcessBarcodeWithSerialNo(CurrentBarcode);
                            }
                            else
                            {
                                // OTHERS
                                await ProcessBarcodeWithOutSerialNo(CurrentBarcode);
                            }
                        }
                    }
                    else
                    {
                        // Non-traceable products either run at once with the configured default
                        // location and quantity, or open the entry popup for the operator.
                        // NonTraceableSubOp is not awaited, so the steps after this and the
                        // finally block run while it may still be working.
                        if (AppSettings.Instance.SubOpNonTraceableDefaultScan)
                        {
                            PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.SubOpNonTraceableDefaultLocationID);
                            NonTraceableQty = AppSettings.Instance.SubOpNonTraceableDefaultQty.ToString();
                            NonTraceableSubOp();
                        }
                        else
                        {
                            ShowPopup(4);
                        }
                    }
                }
                else
                {
                    await Error("Error", "Invalid Code or Product Not Found. Please download data if needed.", "OK");
                }

                // Empties the entry box for the next code. This step is skipped when an exception
                // is thrown above.
                EnteredProductCode = "";
            }
            catch (ProductNotFoundException ex)
            {
                // Master operators, or all operators when the setting allows it, may link the
                // unknown code to a product. The original text and symbology are passed to the
                // association page; other operators only see an error.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await Alert("Alert", ex.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");
                        FullBarcode cacheBarcode = new FullBarcode { Barcode = strBarcode, SymbolName = strSymbolName };
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(cacheBarcode);
                    }
                }
                else
                {
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Sub-ops every carton on a pallet in one transaction or, when BreakPallet is set, unlinks
        /// the cartons from the pallet instead. Each detail row fills the Product* properties
        /// before its record is built. Records are buffered and summarised per product only after
        /// the commit succeeds.
        /// </summary>
        private async Task ProcessPalletBarcode(ProductBarcodeEntity objProductBarcodeEntity)
        {
            await ScreenLoading("Please wait...");
            
            try
            {
                string strFullBarcode = objProductBarcodeEntity.FullBarcode;

                string strCustomer = "N/A";
                if (SelectedBatch != null)
                {
                    strCustomer = SelectedBatch.BatchDescription;
                }

                // A pallet already on the screen is refused. Its summary rows carry the pallet's
                // full barcode, which is what this check matches.
                if(SubOperationList.Where(c => c.BarcodeScanned == strFullBarcode).FirstOrDefault() != null)
                {
                    throw new AlertException("This barcode was already scanned!");
                }

                m_lstProccessedSubOp = new List<SubOperationEntity>();

                // No rows means the pallet ID is unknown, the pallet is empty, or it was sold in
                // full; BreakPallet is passed so the query selects the rows for that mode.
                DataTable dtPalletDetails = await DBSQLPalletDetail.GetPalletDetailByPalletIDAsync(objProductBarcodeEntity.PalletNo, BreakPallet);
                if (dtPalletDetails.Rows.Count > 0)
                {
                    Databases.SQLServer.WebService.SqlTransaction stTransaction = null;

                    try
                    {
                        List<long> lstSerials = new List<long>();
                        foreach (DataRow drPalletDetail in dtPalletDetails.Rows)
                        {
                            lstSerials.Add((long)drPalletDetail["fldTransactionID"]);
                        }

                        // If any carton was already sub-opped, the operator must confirm; the type
                        // named in the message is taken from the first match only.
                        DataTable dtExistingSubOp = await DBSQLSubOperation.CheckSerialNosAreSubOpAsync(lstSerials);
                        if (dtExistingSubOp.Rows.Count > 0)
                        {
                            string strSubOpType = dtExistingSubOp.Rows[0]["fldProductTypeDescription"].ToString();
                            if (!await YesNoError("Warning", "This " + m_strPallet + " was already " + m_strSubOp + " to '" + strSubOpType + "'\r\n\r\nAre you sure you want to do it again?", "YES", "NO"))
                            {
                                return;
                            }
                        }

                        await ScreenLoading("Please wait..");

                        using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            scConnection.Open();
                            // The transaction begins only after the confirmation, so declining
                            // writes nothing.
                            stTransaction = scConnection.BeginTransaction("SubOpTransaction");

                            foreach (DataRow drPalletDetail in dtPalletDetails.Rows)
                            {
                                long lngSubOpID = -1;

                                ProductDesc = drPalletDetail["fldProductDescription"].ToString();
                                ProductCode = drPalletDetail["fldProductCode"].ToString();
                                ProductBarcode = drPalletDetail["fldProductEAN"].ToString();
                                ProductWeight = Converters.ConvertToDecimal(drPalletDetail["fldTransactionNetWeight"].ToString());
                                ProductSerialNo = drPalletDetail["fldTransactionID"].ToString();

                                long lngSerialNo = Converters.ConvertToLong(drPalletDetail["fldTransactionID"].ToString());
                                // Breaking a pallet deletes each carton's pallet link and appends
                                // the note 'S <pallet> <date>' to its transaction, with the date
                                // in yyyy-MM-dd form. No sub-op row is written; the item is only
                                // buffered for the screen.
                                if (BreakPallet)
                                {
                                    await DBSQLPalletDetail.DeletePalletDetailAsync(scConnection, stTransaction, lngSerialNo);
                                    await DBSQLTransaction.AppendTransactionNoteAsync(scConnection, stTransaction, lngSerialNo, $"S {objProductBarcodeEntity.PalletNo} {DateTime.Now.ToString("yyyy-MM-dd")}");
                                    
                                    InsertRecordNoSubOp(strFullBarcode, true);
                                }
                                else
                                {
                                    // A carton that was already sub-opped reuses that sub-op ID,
                                    // so InsertRecord updates the existing row instead of adding
                                    // another. The filter matches the sub-op's transaction ID
                                    // against this row's serial.
                                    DataRow[] drRow = dtExistingSubOp.Select("fldSubOperationTransactionID=" + ProductSerialNo);
                                    if (drRow.Length > 0)
                                    {
                                        lngSubOpID = Converters.ConvertToLong(drRow[0]["fldSubOperationID"].ToString());
                                    }

                                    lngSubOpID = await InsertRecord(strFullBarcode, scConnection, stTransaction, true, lngSubOpID, objProductBarcodeEntity.HasCount);
                                    await DBSQLPalletDetail.MarkCartonAsSoldAsync(scConnection, stTransaction, lngSerialNo);
                                    await DBSQLTransaction.MarkTransactionAsSubOpAsync(scConnection, stTransaction, lngSerialNo, lngSubOpID, strCustomer);
                                }
                            }

                            // Pallet totals are refreshed once, after all cartons; an emptied
                            // pallet is deleted only when breaking.
                            await DBSQLPallet.FullPalletUpdateAsync(scConnection, stTransaction, objProductBarcodeEntity.PalletNo);
                            
                            if (BreakPallet)
                            {
                                await DBSQLPallet.DeletePalletIfEmpty(scConnection, stTransaction, objProductBarcodeEntity.PalletNo);
                            }

                            // Commit comes before the screen list is updated, so a failed run adds
                            // no rows to the screen.
                            stTransaction.Commit();

                            EmitSuccess();

                            scConnection.Close();

                            GroupAndSumSubOps(strFullBarcode);
                        }
                    }
                    catch (Exception ex)
                    {
                        // The rollback sits in its own try block, so a failure there, including
                        // the case where no transaction was begun, does not replace the original
                        // error.
                        try
                        {
                            stTransaction.Rollback();
                        }
                        catch (Exception exRollback) { }

                        await ManageExceptions(ex, "An error has occured processing pallet barcode!", true);
                    }
                }
                else
                {
                    await Error("Error", "Invalid " + m_strPallet + " ID.\r\nor This " + m_strPallet + " is Empty.\r\nor The whole " + m_strPallet + " was sold.", "OK");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Sub-ops one serialised carton. A first connection finds the transaction and checks
        /// whether the carton was already sub-opped or sold, which may need the operator's
        /// confirmation. A second connection then writes the record and marks the carton inside one
        /// transaction.
        /// </summary>
        private async Task ProcessBarcodeWithSerialNo(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                long lngSubOpID = -1;
                long lngTransactionID = -1;
                string strSubOpType;
                DateTime dtSubopDate;

                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                ProductCode = objProductBarcodeEntity.ProductCode;
                ProductDesc = objProductBarcodeEntity.ProductDescription;
                ProductBarcode = objProductBarcodeEntity.ProductEANBarcode;
                string strTransactionID = objProductBarcodeEntity.ProductSerialNo ?? "";
                // Starts with the serial parsed from the barcode; both values are replaced by the
                // transaction found below.
                long.TryParse(objProductBarcodeEntity.ProductSerialNo, out lngTransactionID);

                string strCustomerName = "";
                bool blnIsSold = false;

                string strCustomer = "N/A - Subop";
                if (SelectedBatch != null)
                {
                    strCustomer = SelectedBatch.BatchDescription;
                }

                // A repeat scan moves the existing row to the top, where the operator can see it,
                // and then stops with an alert.
                SubOperationEntity ssoScannedSerial = SubOperationList.Where(c => c.BarcodeScanned == strFullBarcode).FirstOrDefault();
                if (ssoScannedSerial != null)
                {
                    SubOperationList.Remove(ssoScannedSerial);
                    SubOperationList.Insert(0, ssoScannedSerial);
                    throw new AlertException("This barcode was already scanned!");
                }

                int intPieces = 0;
                decimal decWeight = 0;

                using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    Transaction tTransaction = await DBSQLTransaction.FindTransactionObjectAsync(scConnection, objProductBarcodeEntity);
                    if (tTransaction != null)
                    {
                        strTransactionID = tTransaction.TransactionID.ToString();
                        lngTransactionID = tTransaction.TransactionID;
                        intPieces = tTransaction.TransactionPieces;
                        decWeight = tTransaction.TransactionNetWeight;
                        strCustomerName = tTransaction.TransactionCustomer;
                        blnIsSold = tTransaction.TransactionSold;

                        objProductBarcodeEntity.ProductWeight = decWeight;
                        objProductBarcodeEntity.ProductQty = intPieces;

                        if (AppSettings.Instance.PacketLogicActive)
                        {
                            // With packet logic on, the entity works out its quantity and weight
                            // from its packets, which can override the pieces and weight copied
                            // just above.
                            await objProductBarcodeEntity.GetPacketQtyWgt(scConnection, AppSettings.Instance.AllowSubOpSoldTransactions);
                        }
                    }
                    else
                    {
                        throw new AlertException("Invalid Serial No!");
                    }

                    // Already sub-opped: a re-run is allowed only when AllowSubOpSoldTransactions
                    // is on and the operator agrees, and it reuses the earlier sub-op ID so
                    // InsertRecord updates that row. Not yet sub-opped but sold: the same setting
                    // and a Yes are needed to go on.
                    DataTable dtSub = await DBSQLSubOperation.CheckSerialNoIsSubOpAsync(scConnection, strTransactionID);
                    if (dtSub.Rows.Count > 0)
                    {
                        long lngTempSubOpID = Converters.ConvertToLong(dtSub.Rows[0]["fldSubOperationID"].ToString());
                        strSubOpType = dtSub.Rows[0]["fldProductTypeDescription"].ToString();
                        dtSubopDate = (DateTime)dtSub.Rows[0]["fldSubOperationDate"];

                        if (AppSettings.Instance.AllowSubOpSoldTransactions)
                        {
                            if (await YesNoError("Warning", "This Carton was already " + m_strSubOp + " to '" + strSubOpType + "'\r\nOn: " + dtSubopDate.ToString("dd/MM/yyyy hh:mm tt") + "\r\n\r\nAre you sure you want to do it again?", "YES", "NO"))
                            {
                                lngSubOpID = lngTempSubOpID;
                            }
                            else
                            {
                                return;
                            }
                        }
                        else
                        {
                            throw new AlertException("This Carton was already " + m_strSubOp + " to '" + strSubOpType + "'\r\nOn: " + dtSubopDate.ToString("dd/MM/yyyy hh:mm tt") + "\r\n\r\nPlease see Supervisor!");
                        }
                    }
                    else
                    {
                        if (blnIsSold)
                        {
                            if (AppSettings.Instance.AllowSubOpSoldTransactions)
                            {
                                if (!await Alert("Carton Sold", "This Carton was already sold to '" + strCustomerName + "'\r\n\r\nDo you wish to continue?", "Yes", "No"))
                                {
                                    return;
                                }
                            }
                            else
                            {
                                throw new AlertException("This Carton was already sold to '" + strCustomerName + "'\r\n\r\nPlease see Supervisor!");
                            }
                        }
                    }

                    scConnection.Close();
                }

                // The quantity is at least 1: 0 or 1 pieces give 1, and 6 pieces give 6. The
                // serial shown is the transaction ID found above.
                ProductQty = objProductBarcodeEntity.ProductQty > 1 ? (int)objProductBarcodeEntity.ProductQty : 1;
                ProductWeight = objProductBarcodeEntity.ProductWeight;
                ProductSerialNo = strTransactionID;

                try
                {
                    using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        using (Databases.SQLServer.WebService.SqlTransaction stTransaction = scConnection.BeginTransaction("SubOpTransaction"))
                        {
                            try
                            {
                                // InsertRecord either updates the reused sub-op or inserts a new
                                // one. The returned ID is the one the carton's transaction is
                                // marked with.
                                lngSubOpID = await InsertRecord(strFullBarcode, scConnection, stTransaction, false, lngSubOpID, objProductBarcodeEntity.HasCount);

                                if (lngTransactionID > -1)
                                {
                                    await DBSQLPalletDetail.MarkCartonAsSoldAsync(scConnection, stTransaction, lngTransactionID);
                                    await DBSQLTransaction.MarkTransactionAsSubOpAsync(scConnection, stTransaction, lngTransactionID, lngSubOpID, strCustomer);
                                    // Cartons that have packets also sub-op their packets under
                                    // the same ID and customer.
                                    if (objProductBarcodeEntity.HasPackets)
                                    {
                                        await objProductBarcodeEntity.SubOpCartonsPackets(scConnection, stTransaction, lngSubOpID, strCustomer);
                                    }
                                    await DBSQLPallet.FullPalletUpdateByTransactionIDAsync(scConnection, stTransaction, lngTransactionID);
                                }

                                stTransaction.Commit();

                                EmitSuccess();
                            }
                            catch (Exception ex)
                            {
                                stTransaction.Rollback();
                                throw;
                            }
                        }

                        scConnection.Close();
                    }
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured processing barcode!", true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
        }

        /// <summary>
        /// Records a carton without a serial as one record in one transaction; no transaction or
        /// pallet is marked. ProductSerialNo is still empty from the reset in ProcessBarcode, so
        /// InsertRecord skips the batch writes.
        /// </summary>
        private async Task ProcessBarcodeWithOutSerialNo(ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                long lngSubOpID = -1;

                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                ProductCode = objProductBarcodeEntity.ProductCode;
                ProductDesc = objProductBarcodeEntity.ProductDescription;
                ProductBarcode = objProductBarcodeEntity.ProductEANBarcode;
                ProductQty = objProductBarcodeEntity.ProductQty > 1 ? (int)objProductBarcodeEntity.ProductQty : 1;
                ProductWeight = objProductBarcodeEntity.ProductWeight;

                try
                {
                    using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        using (Databases.SQLServer.WebService.SqlTransaction stTransaction = scConnection.BeginTransaction("SubOpTransaction"))
                        {
                            try
                            {
                                lngSubOpID = await InsertRecord(strFullBarcode, scConnection, stTransaction, false, lngSubOpID, objProductBarcodeEntity.HasCount);

                                stTransaction.Commit();

                                EmitSuccess();
                            }
                            catch (Exception ex)
                            {
                                stTransaction.Rollback();
                                throw;
                            }
                        }

                        scConnection.Close();
                    }
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured processing barcode!", true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
        }

        /// <summary>
        /// Builds a record from the current Product* properties and the selected type, writes batch
        /// rows, then inserts or updates the sub-op row. The record goes to the screen list, or to
        /// the buffer for pallets. With lngSubOpID at -1 a new row is inserted, stock is lowered
        /// and the new ID is returned; any other value updates that row and is returned unchanged.
        /// </summary>
        private async Task<long> InsertRecord(string strData, Databases.SQLServer.WebService.SqlConnection scConnection, Databases.SQLServer.WebService.SqlTransaction stTransaction, bool blnIsPallet, long lngSubOpID, bool blnHasCount)
        {
            long lngReturnSubOpID = lngSubOpID;

            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = Guid.NewGuid();
            objSubOperation.ProductTypeID = SelectedProductType.ProductTypeID;
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            decimal decPrice = 0;
            string strBarcodeGradeCode = "";

            Product pProduct = App.Database.GetProduct(objSubOperation.ProductCode, true);
            if (pProduct != null)
            {
                // Unless the barcode carried its own count, the quantity comes from the product.
                // It is 1 for products that do not depend on pieces, or the product's piece count
                // when that is above 1 and the scanned quantity is 1 or less. For example,
                // ProductPieces 12 with a scanned quantity of 1 gives 12.
                if (!blnHasCount)
                {
                    if (!pProduct.ProductPiecesDependent)
                    {
                        objSubOperation.Qty = 1;
                    }
                    else if (pProduct.ProductPiecesDependent && pProduct.ProductPieces > 1 && objSubOperation.Qty <= 1)
                    {
                        objSubOperation.Qty = pProduct.ProductPieces;
                    }
                }

                // Price and grade go to the batch detail and kill rows; an unknown local product
                // leaves them at 0 and empty.
                if (pProduct.ProductPrice != null)
                {
                    decPrice = (decimal)pProduct.ProductPrice;
                }

                strBarcodeGradeCode = pProduct.ProductGrade;
            }

            if (!AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                // SerialNo must be non-null here. For serialised cartons, except under GALNETRA, a
                // kill record and a batch detail are written against the selected batch.
                if (SelectedBatch != null && objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await InsertBatch(scConnection, 
                                stTransaction, 
                                objSubOperation.SerialNo, 
                                objSubOperation.Weight, 
                                decPrice, 
                                SelectedBatch.BatchID, 
                                strBarcodeGradeCode);
                }
            }

            // Updating a reused sub-op leaves product levels alone, so sub-opping the same carton
            // again does not lower stock twice.
            if (lngSubOpID != -1)
            {
                await DBSQLSubOperation.UpdateSubOpAsync(scConnection, stTransaction, lngSubOpID, objSubOperation);
            }
            else
            {
                lngReturnSubOpID = await DBSQLSubOperation.InsertSubOpReturnIDAsync(scConnection, stTransaction, objSubOperation);

                //UPDATE PRODUCT LEVEL
                decimal decLevel = await DBSQLProduct.GetCurrentLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);
                // Level and weight are read and written back inside the same transaction. Example:
                // a level of 10 and a weight of 50 with a record of quantity 3 and weight 12.5
                // leave 7 and 37.5.
                decimal decWeight = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);

                //DECREASE
                await DBSQLProduct.UpdateProductLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode, decLevel - objSubOperation.Qty, decWeight - objSubOperation.Weight);
            }

            // With SubOperationAddToBatch on, serialised cartons are added to the selected batch.
            // Otherwise RemoveBatch may detach them, depending on the product-type lists.
            if (AppSettings.Instance.SubOperationAddToBatch)
            {
                if (SelectedBatch != null && objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await DBSQLTransaction.AddCartonToBatchAsync(scConnection, stTransaction, objSubOperation.SerialNo, SelectedBatch.BatchID);
                }
            }
            else
            {
                if (objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await RemoveBatch(scConnection, stTransaction, objSubOperation.SerialNo);
                }
            }

            // Pallet records are buffered for GroupAndSumSubOps. Single items go straight to the
            // top of the screen list, and the counter is refreshed.
            if (blnIsPallet)
            {
                m_lstProccessedSubOp.Add(objSubOperation);
            }
            else
            {
                SubOperationList.Insert(0, objSubOperation);
                TotalScannedProduct = SubOperationList.Count();
            }

            if (!IsStartedSubOp)
            {
                IsStartedSubOp = true;
            }

            return lngReturnSubOpID;
        }

        /// <summary>
        /// Variant used for non-traceable sub-ops. It always inserts a new row and lowers product
        /// levels, and it skips the piece-count adjustment that InsertRecord makes. Where the
        /// record goes depends only on m_blnNonTraceableSubOpCheckStockQty: into the buffer when
        /// that flag is off, onto the screen list when it is on.
        /// </summary>
        private async Task<long> InsertRecordReturnID(string strData, Databases.SQLServer.WebService.SqlConnection scConnection, Databases.SQLServer.WebService.SqlTransaction stTransaction)
        {
            long lngReturnSubOpID = -1;

            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = Guid.NewGuid();
            objSubOperation.ProductTypeID = SelectedProductType.ProductTypeID;
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            decimal decPrice = 0;
            string strBarcodeGradeCode = "";

            Product pProduct = App.Database.GetProduct(objSubOperation.ProductCode, true);
            if (pProduct != null)
            {
                if (pProduct.ProductPrice != null)
                {
                    decPrice = (decimal)pProduct.ProductPrice;
                }

                strBarcodeGradeCode = pProduct.ProductGrade;
            }

            // Same batch rule as in InsertRecord: a serialised item with a selected batch gets a
            // kill row and a batch detail row.
            if (!AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
            {
                if (SelectedBatch != null && objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await InsertBatch(scConnection, 
                                stTransaction, 
                                objSubOperation.SerialNo, 
                                objSubOperation.Weight, 
                                decPrice, 
                                SelectedBatch.BatchID, 
                                strBarcodeGradeCode);
                }
            }

            lngReturnSubOpID = await DBSQLSubOperation.InsertSubOpReturnIDAsync(scConnection, stTransaction, objSubOperation);

            //UPDATE PRODUCT LEVEL
            decimal decLevel = await DBSQLProduct.GetCurrentLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);
            decimal decWeight = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode);

            await DBSQLProduct.UpdateProductLevelAsync(scConnection, stTransaction, objSubOperation.ProductCode, decLevel - objSubOperation.Qty, decWeight - objSubOperation.Weight);//decrease

            if (AppSettings.Instance.SubOperationAddToBatch)
            {
                if (SelectedBatch != null && objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await DBSQLTransaction.AddCartonToBatchAsync(scConnection, stTransaction, objSubOperation.SerialNo, SelectedBatch.BatchID);
                }
            }
            else
            {
                if (objSubOperation.SerialNo.Trim().Length > 0)
                {
                    await RemoveBatch(scConnection, stTransaction, objSubOperation.SerialNo);
                }
            }

            if (!m_blnNonTraceableSubOpCheckStockQty)
            {
                m_lstProccessedSubOp.Add(objSubOperation);
            }
            else
            {
                SubOperationList.Insert(0, objSubOperation);
                TotalScannedProduct = SubOperationList.Count();
            }

            if (!IsStartedSubOp)
            {
                IsStartedSubOp = true;
            }

            return lngReturnSubOpID;
        }

        /// <summary>
        /// Builds a screen record without touching the database. It is used when breaking a pallet,
        /// where cartons are only unlinked and no sub-op row exists.
        /// </summary>
        private void InsertRecordNoSubOp(string strData, bool blnIsPallet)
        {
            SubOperationEntity objSubOperation = new SubOperationEntity();
            objSubOperation.ID = Guid.NewGuid();
            objSubOperation.ProductTypeID = SelectedProductType.ProductTypeID;
            objSubOperation.BarcodeScanned = strData;
            objSubOperation.ProductDescription = ProductDesc;
            objSubOperation.Qty = ProductQty;
            objSubOperation.Weight = ProductWeight;
            objSubOperation.SerialNo = ProductSerialNo;
            objSubOperation.DateEntered = DateTime.Now;
            objSubOperation.ProductCode = ProductCode;
            objSubOperation.ProductBarcode = ProductBarcode;
            objSubOperation.OperatorCode = AppSettings.Instance.Operator.OperatorCode;
            objSubOperation.DeviceName = MyDeclaration.DeviceName;

            if (blnIsPallet)
            {
                m_lstProccessedSubOp.Add(objSubOperation);
            }
            else
            {
                SubOperationList.Insert(0, objSubOperation);
                TotalScannedProduct = SubOperationList.Count();
            }

            if (!IsStartedSubOp)
            {
                IsStartedSubOp = true;
            }
        }

        /// <summary>
        /// Under GALNETRA the types are loaded with GetProductTypesByID instead of GetProductTypes.
        /// </summary>
        private void LoadProductTypes()
        {
            List<ProductType> lstProductTypes = new List<ProductType>();
            if (AppSettings.Instance.DefaultCustomerCustomization == "GALNETRA")
            {
                lstProductTypes = App.Database.GetProductTypesByID();
            }
            else
            {
                lstProductTypes = App.Database.GetProductTypes();
            }

            // The collection is replaced rather than cleared, so bindings receive a new instance;
            // an empty result leaves it empty.
            ProductTypeList = new ObservableRangeCollection<ProductType>();
            if (lstProductTypes.Count > 0)
            {
                ProductTypeList.AddRange(lstProductTypes);
            }
        }

        /// <summary>
        /// Reads each setting from the local database. A missing key is created on the server with
        /// its default, and that default is used for this session. A failed insert only shows an
        /// error for the first four keys, but throws for the last two, which stops the rest of
        /// Init. The lists are split on commas without trimming, so 'A, B' gives 'A' and ' B'.
        /// </summary>
        private async Task SetConfigs()
        {
            Config cConfig = App.Database.GetConfig("SubOpBatchExcludeProductType");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "SubOpBatchExcludeProductType", ConfigValue = "", ConfigDescription = "SubOpBatchExcludeProductType - Excludes removing batch for a product type.." };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // An empty value leaves the list that the constructor created, which is empty.
            if (!string.IsNullOrWhiteSpace(cConfig.ConfigValue))
            {
                m_lstSubOpBatchExcludeProductType = cConfig.ConfigValue.Split(',').ToList();
            }

            cConfig = App.Database.GetConfig("SubOpBatchRemovalIncludeProductType");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "SubOpBatchRemovalIncludeProductType", ConfigValue = "", ConfigDescription = "SubOpBatchRemovalIncludeProductType - Includes removing batch for a product type.." };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            if (!string.IsNullOrWhiteSpace(cConfig.ConfigValue))
            {
                m_lstSubOpBatchRemovalIncludeProductType = cConfig.ConfigValue.Split(',').ToList();
            }

            cConfig = App.Database.GetConfig("SubOpTransactionRemoval");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "SubOpTransactionRemoval", ConfigValue = "", ConfigDescription = "SubOpTransactionRemoval - Includes removing transaction for a product type.." };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            if (!string.IsNullOrWhiteSpace(cConfig.ConfigValue))
            {
                m_lstSubOpTransactionRemoval = cConfig.ConfigValue.Split(',').ToList();
            }

            cConfig = App.Database.GetConfig("SubOpUseWasteBatch");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "SubOpUseWasteBatch", ConfigValue = "False", ConfigDescription = "SubOpUseWasteBatch - Use a waste batch when selecting Waste ProductType" };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // Read by WasteBatch; defaults to false when the key is missing.
            m_blnUseWasteBatch = Converters.ConvertToBoolean(cConfig.ConfigValue);

            cConfig = App.Database.GetConfig("PromptToSelectBatch");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "PromptToSelectBatch", ConfigValue = "false", ConfigDescription = "PromptToSelectBatch - prompt if no batch selected." };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            m_blnIsPromptSelectBatch = Converters.ConvertToBoolean(cConfig.ConfigValue);

            cConfig = App.Database.GetConfig("NonTraceableSubOpCheckStockQty");
            if (cConfig == null)
            {
                cConfig = new Config() { ConfigKey = "NonTraceableSubOpCheckStockQty", ConfigValue = "TRUE", ConfigDescription = "NonTraceableSubOpCheckStockQty - Check stock qty for non-traceable or oldest transaction." };
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            // Defaults to TRUE when the key is missing. It chooses between the stock-count path
            // and the oldest-transaction path in NonTraceableSubOp.
            m_blnNonTraceableSubOpCheckStockQty = Converters.ConvertToBoolean(cConfig.ConfigValue);

            cConfig = App.Database.GetConfig("DefaultProductConversionType");
            if(cConfig != null)
            {
                m_strDefaultProductConversionType = cConfig.ConfigValue;
            }
        }

        private void Lookup()
        {
            ShowPopup(0);
        }

        /// <summary>
        /// Builds a barcode for a pallet picked from the list, so SelectPallet can send it through
        /// ProcessBarcode like a scan. The 16-character template is shortened by the pallet
        /// number's length and the number is appended, then '001' goes in front and '0' at the end,
        /// giving 20 characters in all. For example, pallet 123 keeps the first 13 template
        /// characters. A number longer than 16 characters makes Substring throw.
        /// </summary>
        private string TempPalletBarcode(string strPalletNo)
        {
            string strTemplate = "9316458000000000";
            strTemplate = strTemplate.Substring(0, strTemplate.Length - strPalletNo.Length);

            return "001" + strTemplate + strPalletNo + "0";
        }

        /// <summary>
        /// Writes a kill row for the carton, then a batch detail row with count 1, the carton's
        /// weight and price and the status 'Processed', and returns the batch detail ID.
        /// </summary>
        private async Task<long> InsertBatch(Databases.SQLServer.WebService.SqlConnection scConnection, Databases.SQLServer.WebService.SqlTransaction stTransaction, string strSerialNo, decimal decWeight, decimal decPrice, long lngBatchID, string strfldGradeCode)
        {
            long lngKillID = await NewKill(scConnection, stTransaction, strSerialNo, decWeight, strfldGradeCode);

            return await DBSQLBatchDetails.InsertAsync(scConnection, stTransaction, DateTime.Now, lngKillID, 1, decWeight, lngBatchID, decPrice, 0, 0, 0, 0, "Processed", 0);
        }

        /// <summary>
        /// Most kill fields are fixed as zero, false or empty. Only the date, weight, operator,
        /// grade, the serial stored as the RFID, the note 'Transaction' and the destination ID from
        /// Init change from call to call.
        /// </summary>
        private async Task<long> NewKill(Databases.SQLServer.WebService.SqlConnection scConnection, Databases.SQLServer.WebService.SqlTransaction stTransaction, string strSerialNo, decimal decWeight, string strfldGradeCode)
        {
            string strfldKillNLISNo = "";
            DateTime dtfldKillDate = DateTime.Now;
            decimal decfldKillWeight = decWeight;
            short sfldKillFatScore = 0;
            short sfldOperatorCode = (short)AppSettings.Instance.Operator.OperatorCode;
            bool blnfldKillNLISExported = false;
            string strfldRFID = strSerialNo;
            string strfldBruiseRight = "";
            string strfldBruiseLeft = "";
            int intfldBodyNo = 0;
            short sfldMSAOSS = 0;
            bool blnfldMSAFatDist = false;
            short sfldMSAHumpHeight = 0;
            string strfldMSADNABarcode = "";
            string strfldMSAMeatColour = "";
            decimal decfldMSAPHU = 0;
            decimal decfldMSAAUSMB = 0;
            int intfldMSAMB = 0;
            int intfldKillTrim = 0;
            int intfldKillDentition = 0;
            string strfldKillNote = "Transaction";
            decimal decfldPriceAdjust = 0;
            string strfldMuscleScore = "";
            long lngfldLotID = 0;
            decimal decfldKillRightSideWeight = 0;
            string strfldMSABoningGroup = "";
            string strfldEarTag = "";
            string strfldKillNLISUploadNo = "";
            string strfldKillLeftCondemedReason = "";
            string strfldKillLeftCondemed = "";
            string strfldKillRightCondemedReason = "";
            string strfldKillRightCondemed = "";
            string strfldKillTailtag = "";
            decimal decfldKillTareWeight = 0;
            decimal decfldKillLeftSideWeight = 0;
            bool blnfldKillDataModified = false;
            short sfldMSAGradeCode = 0;
            short sfldMSARib = 0;
            short sfldMSARibFat = 0;
            short sfldMSAEMA = 0;
            short sfldMSAFatColour = 0;
            decimal decfldMSALoinTemp = 0;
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
            decimal decfldKillLiveWgt = 0;
            string strKillRFIDRight = "";
            string strKillRFIDLeft = "";

            return await DBSQLKill.InsertAsync(scConnection, stTransaction, strfldKillNLISNo, dtfldKillDate, decfldKillWeight, sfldKillFatScore, sfldOperatorCode, blnfldKillNLISExported, strfldRFID, strfldGradeCode, strfldBruiseRight, strfldBruiseLeft, intfldBodyNo, sfldMSAOSS, blnfldMSAFatDist, sfldMSAHumpHeight, strfldMSADNABarcode, strfldMSAMeatColour, decfldMSAPHU, decfldMSAAUSMB, intfldMSAMB, intfldKillTrim, intfldKillDentition, strfldKillNote, decfldPriceAdjust, strfldMuscleScore, lngfldLotID, decfldKillRightSideWeight, decfldKillLeftSideWeight, strfldMSABoningGroup, strfldEarTag, strfldKillNLISUploadNo, strfldKillLeftCondemedReason, strfldKillLeftCondemed, strfldKillRightCondemedReason, strfldKillRightCondemed, strfldKillTailtag, decfldKillTareWeight, blnfldKillDataModified, sfldMSAGradeCode, sfldMSARib, sfldMSARibFat, sfldMSAEMA, sfldMSAFatColour, decfldMSALoinTemp, strfldMSAGrader, strfldKillSex, intfldMSAChainNo, intfldMSAHidePullerDamage, intfldMSAFailMisc, strfldMSAButtShape, intfldMSAWeightClass, intfldMSAIndex, strfldMSAFatClass, strfldKillDamageNote, lngfldKillDestinationID, decfldKillLiveWgt, strKillRFIDRight, strKillRFIDLeft);
        }

        private void SelectBatch()
        {
            ShowPopup(2);
        }

        /// <summary>
        /// Returns true only when prompting is enabled, no batch is selected and the operator
        /// answers Yes. The flag is cleared on every call, so the question is asked at most once
        /// until Init reloads the config.
        /// </summary>
        private async Task<bool> CheckBatch()
        {
            bool blnRes = false;
            if(m_blnIsPromptSelectBatch && SelectedBatch == null)
            {
                blnRes = await YesNoError("Alert", "Batch is not selected, Do you wish to select a batch?", "Yes", "No");
            }

            m_blnIsPromptSelectBatch = false;

            return blnRes;
        }

        private void OpenSerialPopup()
        {
            ShowPopup(3);
        }

        /// <summary>
        /// Collapses the buffered records into one row per product code and description: the
        /// quantity is the number of records and the weight is their sum. Example: three records
        /// for one product weighing 10.5, 9.5 and 10 give one row with Qty 3 and Weight 30. Each
        /// row is inserted at the top in turn, so the groups appear in reverse order.
        /// </summary>
        private void GroupAndSumSubOps(string strFullBarcode)
        {
            foreach(SubOperationEntity soe in m_lstProccessedSubOp.GroupBy(c => new { c.ProductCode, c.ProductDescription }).Select(g => new SubOperationEntity()
            {
                BarcodeScanned = strFullBarcode,
                ProductCode = g.Key.ProductCode,
                ProductDescription = g.Key.ProductDescription,
                Qty = Converters.ConvertToDecimal(g.Count().ToString()),
                Weight = g.Sum(c => c.Weight)
            }))
            {
                SubOperationList.Insert(0, soe);
            }

            TotalScannedProduct = SubOperationList.Count();
        }

        /// <summary>
        /// Decides whether to detach a carton from its batch. A non-empty include list detaches
        /// only for listed types; otherwise a non-empty exclude list detaches for every type not
        /// listed; with both lists empty, every carton is detached. SelectedProductType must be
        /// set.
        /// </summary>
        private async Task RemoveBatch(Databases.SQLServer.WebService.SqlConnection scConnection, Databases.SQLServer.WebService.SqlTransaction stTransaction, string strTransactionID)
        {
            if(m_lstSubOpBatchRemovalIncludeProductType.Count > 0)
            {
                if (m_lstSubOpBatchRemovalIncludeProductType.Contains(SelectedProductType.ProductTypeDescription))
                {
                    await DBSQLTransaction.RemoveCartonFromBatchAsync(scConnection, stTransaction, strTransactionID);
                }
            }
            else if(m_lstSubOpBatchExcludeProductType.Count > 0)
            {
                if (!m_lstSubOpBatchExcludeProductType.Contains(SelectedProductType.ProductTypeDescription))
                {
                    await DBSQLTransaction.RemoveCartonFromBatchAsync(scConnection, stTransaction, strTransactionID);
                }
            }
            else
            {
                await DBSQLTransaction.RemoveCartonFromBatchAsync(scConnection, stTransaction, strTransactionID);
            }
        }

        /// <summary>
        /// Looks up the chosen pallet on the server and processes it through ProcessBarcode using a
        /// synthetic barcode, so the same checks and routing apply as for a scan. Nothing happens
        /// when no pallet is selected.
        /// </summary>
        public async void SelectPallet()
        {
            await ScreenLoading("Please wait");

            try
            {
                if(SelectedPallet != null)
                {
                    Pallet objPallet = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, SelectedPallet.PalletID);
                    if(objPallet == null)
                    {
                        throw new AlertException($"Pallet ID ({SelectedPallet.PalletID}) cannot be found!");
                    }

                    m_strPalletBarcode = TempPalletBarcode(objPallet.PalletID.ToString());

                    await ProcessBarcode(m_strPalletBarcode, "");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet!", true);
            }
            finally
            {
                ScreenFinished();
                m_strPalletBarcode = "";
            }
        }

        /// <summary>
        /// Hides every popup section, then shows one by index: 0 lookup, 1 weight, 2 batch, 3
        /// serial entry, 4 non-traceable entry, each with its own title and height. Any other index
        /// still opens the popup, but with no section visible.
        /// </summary>
        public void ShowPopup(int intIndex)
        {
            IsLookup = false;
            IsEnterWeight = false;
            IsPopupSelectBatch = false;
            IsPopupSerialNo = false;
            IsPopupNonTraceable = false;

            switch (intIndex)
            {
                case 0:
                    IsLookup = true;
                    PopupTitle = "Buckets";
                    PopupHeight = 450;
                    break;
                case 1:
                    IsEnterWeight = true;
                    PopupTitle = "Enter Weight";
                    PopupHeight = 250;
                    break;
                case 2:
                    IsPopupSelectBatch = true;
                    PopupTitle = "Select Batch";
                    PopupHeight = 450;
                    break;
                case 3:
                    IsPopupSerialNo = true;
                    PopupTitle = "Enter Internal Serial No";
                    PopupHeight = 200;
                    break;
                case 4:
                    // Quantity-only mode uses the shorter height; Init hides the location picker
                    // in that mode.
                    if(AppSettings.Instance.SubOpNonTraceableOnlyQty)
                    {
                        PopupHeight = 200;
                    }
                    else
                    {
                        PopupHeight = 250;
                    }
                    
                    if (CurrentBarcode != null)
                    {
                        PopupTitle = "Non-Traceable (" + CurrentBarcode.ProductCode + ") Product";

                        // The label and prefilled value follow whether the product is sold by
                        // weight. A null ProductWeightBase keeps the previous label and value, and
                        // zero values do not overwrite the entry.
                        if (CurrentBarcode.ProductWeightBase != null)
                        {
                            if ((bool)CurrentBarcode.ProductWeightBase)
                            {
                                NonTraceableLabel = "Stock Weight:";
                                if(CurrentBarcode.ProductWeight > 0)
                                {
                                    NonTraceableQty = CurrentBarcode.ProductWeight.ToString();
                                }
                            }
                            else
                            {
                                NonTraceableLabel = "Stock Qty:";
                                if(CurrentBarcode.ProductQty > 0)
                                {
                                    NonTraceableQty = CurrentBarcode.ProductQty.ToString();
                                }
                            }
                        }
                    }
                    else
                    {
                        PopupTitle = "Non-Traceable Product";
                    }

                    IsPopupNonTraceable = true;
                    break;
            }

            IsPopup = true;
        }

        /// <summary>
        /// Under GALNETRA, compares the weighed pallet, minus the tare, with the recorded pallet
        /// weight. Any difference is posted as a sold WEIGHT ADJUST transaction on that pallet
        /// before the pallet is sub-opped. For example, 520 entered with a 20 tare against 480
        /// recorded gives a difference of -20.
        /// </summary>
        public async void CheckWeight()
        {
            await ScreenLoading("Please wait");

            try
            {
                if (SelectedTareWeight == null)
                {
                    throw new AlertException("No Tare Weight Selected!");
                }

                // CurrentBarcode is still the pallet that ProcessBarcode parsed before opening the
                // weight popup.
                Pallet objPallet = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, CurrentBarcode.PalletNo);

                decimal palletWeight = objPallet.PalletWeight;
                decimal enteredWeight = Converters.ConvertToDecimal(EnterWeight);
                decimal currentTare = SelectedTareWeight.Weight;

                decimal netWeight = enteredWeight - currentTare;

                decimal difference = palletWeight - netWeight;

                if (difference != 0)
                {
                    Product pProduct = App.Database.GetProductByDesc("WEIGHT ADJUST");
                    if (pProduct == null)
                    {
                        throw new AlertException("WEIGHT ADJUST Product not found!");
                    }

                    // The difference becomes the weight of the new transaction, so a positive
                    // value means the recorded weight is above the weighed net. These calls take
                    // the connection string and no transaction, so they are not part of the
                    // transaction that ProcessPalletBarcode opens afterwards.
                    string strRes = DBSQLTransaction.InsertNewTransaction(MyDeclaration.SQLConnectionString, pProduct.ProductCode, difference, 0, "", DateTime.Now);
                    long lngTransactionID = Converters.ConvertToLong(strRes);
                    
                    await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, lngTransactionID);
                    DBSQLPalletDetail.InsertPalletDetail(MyDeclaration.SQLConnectionString, objPallet.PalletID, lngTransactionID);
                    DBSQLTransaction.MarkTransactionAsSold(lngTransactionID, "Subop");
                }

                await ProcessPalletBarcode(CurrentBarcode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured checking weight!", true);
            }
            finally
            {
                // Clears the weight entry, the tare and CurrentBarcode whatever the outcome, so
                // the next pallet has to be scanned again.
                ScreenFinished();
                m_strPalletBarcode = "";
                SelectedTareWeight = null;
                EnterWeight = "";
                CurrentBarcode = null;
            }
        }

        /// <summary>
        /// Loads the pallets of type 'Bucket' for SelectedDate into the lookup popup.
        /// </summary>
        public async void GetPallets()
        {
            await ScreenLoading("Please wait");

            try
            {
                PalletList = DBSQLPallet.GetPallets(MyDeclaration.SQLConnectionString, SelectedDate, "Bucket");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting buckets!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reselects the tare stored in AppSettings, or the first tare when the stored one is not
        /// in the list. When FirstOrDefault finds nothing, IndexOf gets null and returns -1, which
        /// takes the fallback.
        /// </summary>
        private async Task GetTareWeights()
        {
            await ScreenLoading("Please wait");

            try
            {
                TareWeightList = DBSQLTareWeight.GetTareWeight(MyDeclaration.SQLConnectionString, "");
                if (TareWeightList.Count > 0)
                {
                    int intSelectedIndex = TareWeightList.IndexOf(TareWeightList.FirstOrDefault(i => i.Tare.Equals(AppSettings.Instance.SelectedTare)));
                    if (intSelectedIndex > -1)
                    {
                        SelectedTareWeight = TareWeightList[intSelectedIndex];

                    }
                    else
                    {
                        SelectedTareWeight = TareWeightList[0];
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting tare weight!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reloads BatchList for BatchDate; errors are reported through ManageExceptions.
        /// </summary>
        public async void DownloadBatches()
        {
            try
            {
                BatchList = Batch.GetBatchByDate(MyDeclaration.SQLConnectionString, BatchDate);
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting batches!", true);
            }
        }

        /// <summary>
        /// When waste batches are enabled and the selected type reads 'WASTE' in any case, selects
        /// the batch described 'Waste' for the current date. If none exists, it creates one whose
        /// BatchNo is the date as a six-digit yyMMdd number.
        /// </summary>
        public async void WasteBatch()
        {
            try
            {
                if (m_blnUseWasteBatch)
                {
                    if(SelectedProductType != null && SelectedProductType.ProductTypeDescription.ToUpper().Equals("WASTE"))
                    {
                        BatchDate = DateTime.Now;
                        BatchNo = BatchDate.ToString("yyMMdd");
                        
                        SelectedBatch = Batch.GetBatchByDesc(MyDeclaration.SQLConnectionString, BatchDate, "Waste");
                        if(SelectedBatch == null)
                        {
                            SelectedBatch = new Batch() { BatchNo = Converters.ConvertToLong(BatchNo), BatchDate = DateTime.Now, BatchComment = "Waste", BatchCount = 0, BatchDescription = "Waste" };
                            long lngResult = Batch.InsertBatch(MyDeclaration.SQLConnectionString, SelectedBatch);
                            if (lngResult == -1)
                            {
                                throw new AlertException("Batch was not inserted!");
                            }

                            // The batch object is built locally, so the ID returned by the insert
                            // is copied onto it.
                            SelectedBatch.BatchID = lngResult;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting waste batch!", true);
            }
        }

        /// <summary>
        /// Turns a typed serial or pallet number into a barcode on the server and sends it straight
        /// down the pallet or carton path; ProcessBarcode is not used here. An empty result, or a
        /// barcode that does not parse, is reported as not found. The popup is closed and the entry
        /// is cleared and unfocused whatever the outcome.
        /// </summary>
        public async void ProcessEnteredSerial()
        {
            string strData = string.Empty;

            try
            {
                strData = await DBSQLGeneral.ProcessSerialNo(SerialNo, EnterPalletID);
                if(strData != string.Empty)
                {
                    CurrentBarcode = BarcodeHelper.ParseBarcode(strData, "", true);
                    if (CurrentBarcode != null)
                    {
                        if(EnterPalletID)
                        {
                            await ProcessPalletBarcode(CurrentBarcode);
                        }
                        else
                        {
                            await ProcessBarcodeWithSerialNo(CurrentBarcode);
                        }
                    }
                    else
                    {
                        if (EnterPalletID)
                        {
                            throw new AlertException($"Pallet No ({SerialNo}) not found!");
                        }
                        else
                        {
                            throw new AlertException($"Serial No ({SerialNo}) not found!");
                        }
                    }
                }
                else
                {
                    if (EnterPalletID)
                    {
                        throw new AlertException($"Pallet No ({SerialNo}) not found!");
                    }
                    else
                    {
                        throw new AlertException($"Serial No ({SerialNo}) not found!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing serial number!", true);
            }
            finally
            {
                SerialNo = "";
                IsPopup = false;
                if (SelectedEntry != null)
                {
                    SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// Sets defaults so bindings have values before Init runs: empty lists, the no-batch button
        /// state, the standard wording, and a non-traceable quantity of 1. Commands with fixed
        /// handlers are created once here; the CanExecute of NonTraceableCommand follows
        /// m_blnNonTraceableCommandCanExecute.
        /// </summary>
        public SubOpPageModel()
        {
            m_lstSubOpBatchExcludeProductType = new List<string>();
            m_lstSubOpBatchRemovalIncludeProductType = new List<string>();
            m_lstSubOpTransactionRemoval = new List<string>();
            m_strDefaultProductConversionType = string.Empty;
            m_blnNonTraceableCommandCanExecute = true;
            m_blnShowLocation = true;

            m_blnNonTraceableSubOpCheckStockQty = true;
            m_lstPalletLocations = new List<PalletLocation>();

            m_strNonTraceableQty = "1";
            m_strNonTraceableLabel = "Stock Qty:";

            m_clSelectBatchColour = Color.Red;
            m_strBatchButtonText = "Select Batch";
            m_strProductBatchButtonText = "Product Batch";

            m_strPopupTitle = "Buckets";

            m_intPopupHeight = 450;

            m_strEnterWeight = "";
            m_lstTareWeightList = new List<TareWeight>();

            m_strNewSubOpLabel = "New Sub Op";
            m_strProductTypeLabel = "Product Type:";

            m_strSubOp = "Sub Op";
            m_strSubOperation = "Sub Operation";
            m_strPallet = "Pallet";
            m_strProductType = "Product Type";

            m_strPalletBarcode = "";

            m_dtSelectedDate = DateTime.Now;
            m_lstPalletList = new List<Pallet>();

            m_strEnteredProductCode = "";
            m_strScannedBarcode = "";
            m_strScannedProductCode = "";
            m_strScannedProductDesc = "";
            m_strScannedProductSerialNo = "";
            m_intScannedProductQty = 1;
            m_strSerialNo = "";

            m_blnScannerBusy = false;

            m_lstSubOperation = new ObservableRangeCollection<SubOperationEntity>();

            LookupCommand = new Command(Lookup);
            SelectBatchCommand = new Command(SelectBatch);
            SerialCommand = new Command(OpenSerialPopup);
            NonTraceableCommand = new Command(NonTraceableSubOp, () => { return m_blnNonTraceableCommandCanExecute; });
            BatchProductSelectCommand = new Command(BatchProductSelect);
        }

        /// <summary>
        /// Loads settings, config, product types, locations and batches for the screen. Under
        /// GALNETRA it also relabels the screen for retorts and buckets and loads pallets and
        /// tares.
        /// </summary>
        public async override void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    ProductTypeLabel = "Select Retort:";
                    NewSubOpLabel = "New Retort";

                    m_strSubOp = "Production Process";
                    m_strSubOperation = "Production Process";
                    m_strPallet = "Bucket";
                    m_strProductType = "Retort";

                    // GetPallets is async void and is not awaited, while the tare list is awaited.
                    GetPallets();
                    await GetTareWeights();
                }
                else
                {
                    ProductTypeLabel = "Product Type:";
                    NewSubOpLabel = "New Sub Op";
                }

                // Config must load before product types and the steps after it; a throw from
                // SetConfigs skips everything that follows.
                await SetConfigs();
                LoadProductTypes();

                PalletLocations = App.Database.GetPalletLocations();
                // In quantity-only mode the location picker is hidden and the configured default
                // location is preselected, because the operator cannot pick one.
                if(AppSettings.Instance.SubOpNonTraceableOnlyQty)
                {
                    ShowLocation = false;
                    PreviousLocation = m_lstPalletLocations.FirstOrDefault(p => p.PalletLocationID == AppSettings.Instance.SubOpNonTraceableDefaultLocationID);
                }
                else
                {
                    ShowLocation = true;
                }

                BatchDate = DateTime.Now;
                DownloadBatches();

                // Looks up the kill destination keyed '0' and creates it when the lookup returns a
                // negative ID; NewKill writes this ID on every kill row.
                lngfldKillDestinationID = DBSQLKillDestination.GetID(MyDeclaration.SQLConnectionString, "0");
                if (lngfldKillDestinationID < 0)
                {
                    lngfldKillDestinationID = DBSQLKillDestination.Insert(MyDeclaration.SQLConnectionString, "0", "0", "0", "0", "0", "0", "0", false, "0", "0", "0", "0", "0", "0");
                }
            }
            catch(Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial data load!", true);
            }
            finally 
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Receives the product chosen on the product page. If the page was opened for creating a
        /// batch, a batch is created for that product; otherwise its product code is processed as
        /// if it had been typed. The batch flag is cleared in finally, so the next returned product
        /// is treated as a scan.
        /// </summary>
        public async override void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {
                Product pProduct = returnedData as Product;
                if (pProduct != null)
                {
                    if (pProduct != null)
                    {
                        if (m_blnBatchProductSelection)
                        {
                            await CreateProductBatch(pProduct.ProductCode);
                            return;
                        }

                        await ProcessBarcode(pProduct.ProductCode, "");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting product data!", true);
            }
            finally
            {
                m_blnBatchProductSelection = false;
            }
        }

        /// <summary>
        /// When the screen reappears with IsItemLookupFinished set, waits 1.5 seconds, opens the
        /// count-info popup, then clears the flag so the popup opens only once.
        /// </summary>
        protected async override void ViewIsAppearing(object sender, EventArgs e)
        {
            base.ViewIsAppearing(sender, e);

            if (IsItemLookupFinished)
            {
                await ScreenLoading("Loading...");
                await Task.Delay(1500);
                IsPopupCountInfo = true;
                IsItemLookupFinished = false;
                ScreenFinished();
            }
        }
    }
}
