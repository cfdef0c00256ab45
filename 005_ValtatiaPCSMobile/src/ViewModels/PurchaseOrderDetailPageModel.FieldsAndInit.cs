/*
 * Holds the state, bindable properties and startup logic of a purchase-order receiving screen:
 * command-enable flags, cached scan lists, DataTables, and pallet, batch and date values. The
 * constructor binds each command to its handler, and every guarded command reads its own
 * m_bln...CanExecute field, all of which start as true. When an Order is pushed in, Init copies
 * the order's values and loads configuration. It then opens one SQL connection and uses it, in a
 * fixed order, for the site check, schema load, stock-transfer update, lookups, batches, order
 * lines and optional cached data, and finally calculates totals. ReverseInit handles what comes
 * back from other pages, which is either a scanned barcode or a picked product. The scanner-busy
 * flag is cleared when the page appears and set when it disappears.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Views;
using FreshMvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// PurchaseOrderDetailPageModel
    /// </summary>
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        #region Private Field

        /// <summary>
        /// The booleans
        /// </summary>
        private bool m_blnAddCartonCommandCanExecute = true,
        m_blnNonTraceableCommandCanExecute = true,
        m_blnNonTraceableManualQtyCommandCanExecute = true,
        m_blnCompleteOrderCommandCanExecute = true,
        m_blnTraceableManualQtyCommandCanExecute = true,
        m_blnTraceableManualSerialCommandCanExecute = true,
        m_blnProcessNonTraceableNoSerialCommandCanExecute = true,
        m_blnDoneOrderDetailCommandCanExecute = true,
        m_blnBlankRecievalCommandCanExecute = true;
        
        /// <summary>
        /// The string values
        /// </summary>
        private string m_strRemoteSite = "",
            m_strOrderDetailBatchNo = "",
            m_strOrderDetailTemperature = "";

        /// <summary>
        /// The boolean values
        /// </summary>
        private bool m_blnNormalMode = true,
            m_blnCompleteOrder = true,
            m_blnOrderInactive = true,
            m_blnCacheScansCompleteOrder = true,
            m_blnCacheScansOrderInactive = true;

        /// <summary>
        /// The string values
        /// </summary>
        private string m_strModeButtonText = "NORMAL",
            m_strOrderInternalNote = string.Empty,
            m_strOrderStatus = "";

        /// <summary>
        /// The cached order details
        /// </summary>
        private List<CacheOrderDetail> m_lstCacheOrderDetails = new List<CacheOrderDetail>();

        /// <summary>
        /// The cached transactions
        /// </summary>
        private List<CacheTransaction> m_lstCacheTransactions = new List<CacheTransaction>();

        /// <summary>
        /// The cached pallets
        /// </summary>
        private List<CachePallet> m_lstCachePallets = new List<CachePallet>();

        /// <summary>
        /// The booleans
        /// </summary>
        private bool m_blnIsDivideWeightOnManual = true;

        /// <summary>
        /// The string values
        /// </summary>
        private string m_strExternalSerialNo = string.Empty;

        /// <summary>
        /// The product substitutes list
        /// </summary>
        private List<ProductSubstitute> m_lstProductSubstitutes = new List<ProductSubstitute>();

        /// <summary>
        /// The m_lst abbreviated types
        /// </summary>
        private List<xAbbreviatedType> m_lstAbbreviatedTypes = new List<xAbbreviatedType>();

        /// <summary>
        /// The long values
        /// </summary>
        private long m_lngSizeID = 1,
            m_lngMobileLabelID = -1,
            m_lngStateID = -1,
            m_lngKillStartvalue = -1;

        /// <summary>
        /// The Cached Transactons DataTable
        /// </summary>
        private DataTable m_dtCacheTransactions = new DataTable();
        /// <summary>
        /// The Cached PalletDetails DataTable
        /// </summary>
        private DataTable m_dtCachePalletDetails = new DataTable();
        /// <summary>
        /// The Transactions DataTable
        /// </summary>
        private DataTable m_dtTransactions = new DataTable();
        /// <summary>
        /// The XStock DataTable
        /// </summary>
        private DataTable m_dtXStock = new DataTable();
        /// <summary>
        /// The ReceiveOrder DataTable
        /// </summary>
        private DataTable m_dtReceiveOrder = new DataTable();
        /// <summary>
        /// The MobilePrinting DataTable
        /// </summary>
        private DataTable m_dtMobilePrinting = new DataTable();
        /// <summary>
        /// The TransactionAdditional DataTable
        /// </summary>
        private DataTable m_dtTransactionAdditional = new DataTable();
        /// <summary>
        /// The PalletDetails DataTable
        /// </summary>
        private DataTable m_dtPalletDetails = new DataTable();
        /// <summary>
        /// The BatchDetails DataTable
        /// </summary>
        private DataTable m_dtBatchDetails = new DataTable();
        /// <summary>
        /// The Kills DataTable
        /// </summary>
        private DataTable m_dtKills = new DataTable();

        /// <summary>
        /// The EAN quantity
        /// </summary>
        private string m_strEANQty = "1";

        /// <summary>
        /// The Boolean Values
        /// </summary>
        private bool m_blnIsCreatePallet = true,
            m_blPalletUseByCartonExp = true,
            m_blGoodsReceivedPrintPalletOnComplete = true,
            m_IsOrderLocked = true;

        /// <summary>
        /// The string
        /// </summary>
        private string m_strDefaultLocation = "Stock";

        /// <summary>
        /// The pallet location list
        /// </summary>
        private List<PalletLocation> m_lstPalletLocationList = new List<PalletLocation>();

        /// <summary>
        /// The string
        /// </summary>
        private string m_strLocation = "Location";
        /// <summary>
        /// The int
        /// </summary>
        private int m_intPrintQty = 1;

        /// <summary>
        /// The long
        /// </summary>
        private long m_PalletNo = -1;
        /// <summary>
        /// The string
        /// </summary>
        private string m_CreatePallet = "Create Pallet",
            m_DefaultPalletMix = "PALLET-MIX",
            m_IsOrderLockedText = "Lock";
        /// <summary>
        /// The DateTime
        /// </summary>
        private DateTime m_BatchDate = DateTime.Now;
        /// <summary>
        /// The string
        /// </summary>
        private string m_Temperature = "0.00";

        /// <summary>
        /// The list
        /// </summary>
        private List<Dictionary<string, string>> m_listPalletDetails = new List<Dictionary<string, string>>();

        /// <summary>
        /// Init reads this through ReceiveExpDateOffset as a number of days added to the current
        /// time to get the starting ExpDate. If nothing changes it before that step, the default -1
        /// gives a screen opened at noon on the 10th an expiry of noon on the 9th.
        /// </summary>
        private int m_intReceiveExpDateOffset = -1;

        #endregion Private Field

        #region Public Properties

        /// <summary>
        /// Gets or sets the influx no.
        /// </summary>
        /// <value>
        /// The influx no.
        /// </value>
        public string PurchaseOrderNo
        {
            // This getter returns the stored order number, which Init fills from the selected
            // Order's OrderNumber.
            get { return m_PurchaseOrderNo; }
            // Like every setter in this region, this one stores the value and raises
            // PropertyChanged with the property name as a literal string. Renaming a property
            // without changing its string stops bound views from refreshing. Notification is
            // raised even when the new value equals the old one.
            set
            {
                m_PurchaseOrderNo = value;
                RaisePropertyChanged("PurchaseOrderNo");
            }
        }

        /// <summary>
        /// PalletClass
        /// </summary>
        public Pallet CurrentPallet
        {
            get { return m_CurrentPallet; }
            set
            {
                m_CurrentPallet = value;
                // Raising the notification on every assignment lets bound views refresh whenever a
                // different pallet object is assigned. Changes made inside the same pallet object
                // do not go through this setter.
                RaisePropertyChanged("CurrentPallet");
            }
        }

        /// <summary>
        /// Gets or sets the pallet no.
        /// </summary>
        /// <value>
        /// The pallet no.
        /// </value>
        public long PalletNo
        {
            // This starts at -1 from m_PalletNo until something assigns a real pallet number.
            get { return m_PalletNo; }
            set
            {
                m_PalletNo = value;
                RaisePropertyChanged("PalletNo");
            }
        }
        /// <summary>
        /// The CreatePallet button's text
        /// </summary>
        public string CreatePallet
        {
            // This returns the button caption, which starts as "Create Pallet" from its field.
            get { return m_CreatePallet; }
            set
            {
                m_CreatePallet = value;
                RaisePropertyChanged("CreatePallet");
            }
        }

        /// <summary>
        /// BindingProperty to Create Pallet button
        /// </summary>
        public bool PalletCreated
        {
            get { return m_PalletCreated; }
            set
            {
                m_PalletCreated = value;
                RaisePropertyChanged("PalletCreated");
            }
        }

        /// <summary>
        /// Binding For OrderDetailList
        /// </summary>
        public ObservableRangeCollection<OrderDetail> OrderDetailList
        {
            // Init assigns a new list here from OrderDetail.GetOrderDetails, so this setter is
            // what makes the view pick up the freshly loaded lines.
            get { return m_OrderDetailList; }
            set
            {
                m_OrderDetailList = value;
                RaisePropertyChanged("OrderDetailList");
            }
        }

        /// <summary>
        /// SelectedInfluxLine
        /// </summary>
        public OrderDetail SelectedOrderDetail
        {
            // This returns the line currently selected in the list. It may be null when nothing is
            // selected.
            get { return m_SelectedOrderDetail; }
            set
            {
                m_SelectedOrderDetail = value;
                RaisePropertyChanged("SelectedOrderDetail");
            }
        }

        /// <summary>
        /// Binding for Qty Received Label
        /// </summary>
        public String ReceivedQty
        {
            get { return m_ReceivedQty; }
            set
            {
                m_ReceivedQty = value;
                RaisePropertyChanged("ReceivedQty");
            }
        }

        /// <summary>
        /// Binding for Weight Received Label
        /// </summary>
        public String ReceivedWeight
        {
            get { return m_ReceivedWeight; }
            set
            {
                m_ReceivedWeight = value;
                RaisePropertyChanged("ReceivedWeight");
            }
        }

        /// <summary>
        /// Binding for AddReceivedPieces entry
        /// </summary>
        public String AddReceivedPieces
        {
            get { return m_AddReceivedPieces; }
            set
            {
                m_AddReceivedPieces = value;
                RaisePropertyChanged("AddReceivedPieces");
            }
        }

        /// <summary>
        /// Binding for AddReceivedWeight entry
        /// </summary>
        public String AddReceivedWeight
        {
            get { return m_AddReceivedWeight; }
            set
            {
                m_AddReceivedWeight = value;
                RaisePropertyChanged("AddReceivedWeight");
            }
        }

        /// <summary>
        /// Binding for AddReceivedQty Entry
        /// </summary>
        public String AddReceivedQty
        {
            get { return m_AddReceivedQty; }
            set
            {
                m_AddReceivedQty = value;
                RaisePropertyChanged("AddReceivedQty");
            }
        }

        /// <summary>
        /// Nonconformance Override
        /// </summary>
        public Boolean IsOverride
        {
            get { return m_IsOverride; }
            set
            {
                m_IsOverride = value;
                RaisePropertyChanged("IsOverride");
            }
        }

        /// <summary>
        /// Tolerance
        /// </summary>
        public decimal PurchaseOrderTolerance
        {
            get { return m_PurchaseOrderTolerance; }
            set
            {
                m_PurchaseOrderTolerance = value;
                RaisePropertyChanged("PurchaseOrderTolerance");
            }
        }

        /// <summary>
        /// The string
        /// </summary>
        public string DefaultPalletMix
        {
            // This is "PALLET-MIX" unless it has been reassigned.
            get { return m_DefaultPalletMix; }
            set
            {
                m_DefaultPalletMix = value;
                RaisePropertyChanged("DefaultPalletMix");
            }
        }

        /// <summary>
        /// The Expiry Date Check
        /// </summary>
        public bool ExpiryDateCheck
        {
            get { return m_ExpiryDateCheck; }
            set
            {
                m_ExpiryDateCheck = value;
                RaisePropertyChanged("ExpiryDateCheck");
            }
        }
        /// <summary>
        /// The selected batch
        /// </summary>
        public Batch SelectedBatch
        {
            get { return m_SelectedBatch; }
            set
            {
                m_SelectedBatch = value;
                RaisePropertyChanged("SelectedBatch");
            }
        }
        /// <summary>
        /// The Batch No
        /// </summary>
        public string BatchNo
        {
            get { return m_BatchNo; }
            set
            {
                m_BatchNo = value;
                RaisePropertyChanged("BatchNo");
            }
        }
        /// <summary>
        /// The Batch Date
        /// </summary>
        public DateTime BatchDate
        {
            // The default is DateTime.Now captured when the model is constructed. Init passes this
            // value to DBSQLBatch.GetBatchByDate, so the first batch list is for the construction
            // date unless something changes it earlier.
            get { return m_BatchDate; }
            set
            {
                m_BatchDate = value;
                RaisePropertyChanged("BatchDate");
            }
        }
        /// <summary>
        /// The BatchList
        /// </summary>
        public List<Batch> BatchList
        {
            // BatchList is a plain List, so only assigning a new list raises a notification.
            // Adding or removing items in the existing list does not refresh bindings.
            get { return m_BatchList; }
            set
            {
                m_BatchList = value;
                RaisePropertyChanged("BatchList");
            }
        }
        /// <summary>
        /// The Temperature
        /// </summary>
        public string Temperature
        {
            // This starts as "0.00". Init overwrites it with the order's OrderTemperature
            // converted by ToString, so its format follows that type's default string form.
            get { return m_Temperature; }
            set
            {
                m_Temperature = value;
                RaisePropertyChanged("Temperature");
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [chk order is halal].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [chk order is halal]; otherwise, <c>false</c>.
        /// </value>
        public bool OrderIsHalal
        {
            get { return m_blnOrderIsHalal; }
            set
            {
                m_blnOrderIsHalal = value;
                RaisePropertyChanged("OrderIsHalal");
            }
        }
        /// <summary>
        /// The Production Date
        /// </summary>
        public DateTime ProdDate
        {
            get { return m_ProdDate; }
            set
            {
                m_ProdDate = value;
                RaisePropertyChanged("ProdDate");
            }
        }
        /// <summary>
        /// The Expiry Date
        /// </summary>
        public DateTime ExpDate
        {
            get { return m_ExpDate; }
            set
            {
                m_ExpDate = value;
                RaisePropertyChanged("ExpDate");
            }
        }
        /// <summary>
        /// The Packing Date
        /// </summary>
        public DateTime PackingDate
        {
            get { return m_PackingDate; }
            set
            {
                m_PackingDate = value;
                RaisePropertyChanged("PackingDate");
            }
        }
        /// <summary>
        /// The Use By Date
        /// </summary>
        public DateTime ExpiryDate
        {
            get { return m_ExpiryDate; }
            set
            {
                m_ExpiryDate = value;
                RaisePropertyChanged("ExpiryDate");
            }
        }

        /// <summary>
        /// Get/Sets the Printing Details
        /// </summary>
        public List<Dictionary<string, string>> ListPalletDetails
        {
            // A plain List of string dictionaries, so a view only sees changes when a whole new
            // list is assigned here. Edits to the existing list or its dictionaries are not
            // announced.
            get { return m_listPalletDetails; }
            set
            {
                m_listPalletDetails = value;
                RaisePropertyChanged("ListPalletDetails");
            }
        }

        /// <summary>
        /// This is the day offset applied to the current time when Init sets ExpDate. Negative
        /// values move the date into the past.
        /// </summary>
        public int ReceiveExpDateOffset
        {
            get { return m_intReceiveExpDateOffset; }
            set
            {
                m_intReceiveExpDateOffset = value;
                RaisePropertyChanged("ReceiveExpDateOffset");
            }
        }

        #endregion Public Properties

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PurchaseOrderDetailPageModel" /> class.
        /// </summary>
        public PurchaseOrderDetailPageModel()
        {
            // These two commands have no CanExecute guard, so they are always enabled.
            SelectProductCommand = new Command(SelectProduct);
            LocationCommand = new Command(SelectLocation);

            // Each guard lambda reads its field whenever the command is queried. With
            // Xamarin.Forms Command, bound controls re-query only after ChangeCanExecute is
            // called, so flipping one of these fields alone does not re-enable or disable a
            // button.
            AddCartonCommand = new Command(AddCarton, () => { return m_blnAddCartonCommandCanExecute; });
            NonTraceableCommand = new Command(NonTraceableQty, () => { return m_blnNonTraceableCommandCanExecute; });
            NonTraceableManualQtyCommand = new Command(NonTraceableManualQty, () => { return m_blnNonTraceableManualQtyCommandCanExecute; });
            CompleteOrderCommand = new Command(PromptCompleteOrder, () => { return m_blnCompleteOrderCommandCanExecute; });
            TraceableManualQtyCommand = new Command(TraceableManualQty, () => { return m_blnTraceableManualQtyCommandCanExecute; });
            TraceableManualSerialCommand = new Command(TraceableManualSerial, () => { return m_blnTraceableManualSerialCommandCanExecute; });
            ProcessNonTraceableNoSerialCommand = new Command(ProcessNonTraceableNoSerial, () => { return m_blnProcessNonTraceableNoSerialCommandCanExecute; });
            DoneOrderDetailCommand = new Command(DoneOrderDetail, () => { return m_blnDoneOrderDetailCommandCanExecute; });
            BlankRecievalCommand = new Command(BlankRecieval, () => { return m_blnBlankRecievalCommandCanExecute; });
        }
        #endregion Constructor

        #region Override Methods

        /// <summary>
        /// Occurs when [view is appearing].
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // This is cleared every time the page becomes visible again, including on return from
            // a page pushed on top of it.
            m_blnScannerBusy = false;
        }

        /// <summary>
        /// Occurs when [view is disappearing].
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // This is set whenever the page is hidden, so the flag stays true while another page
            // covers this one.
            m_blnScannerBusy = true;
        }

        /// <summary>
        /// Inits the specified init data.
        /// </summary>
        /// <param name="initData">The init data.</param>
        public override async void Init(object initData)
        {
            // Init is async void, so the caller does not wait for it. Every failure is caught
            // inside and shown through ManageExceptions, and the finally clears the loading screen
            // on every path, including when initData is not an Order.
            base.Init(initData);
            await ScreenLoading("Loading...");

            try
            {
                // Any other kind of initData loads nothing. The loading screen is still shown and
                // then cleared.
                if (initData is Order)
                {
                    this.SelectedPurchaseOrder = (Order)initData;
                    PurchaseOrderNo = SelectedPurchaseOrder.OrderNumber;
                    Temperature = SelectedPurchaseOrder.OrderTemperature.ToString();
                    OrderIsHalal = SelectedPurchaseOrder.OrderIsHalal;
                    // ReverseInit reads this later to decide whether a picked product may be added
                    // to the order as a new line.
                    m_blnIsNoPO = SelectedPurchaseOrder.IsNoPO;

                    // This is awaited before the connection opens, so configuration loading
                    // finishes before any of the database steps below start.
                    await SetConfigsAsync();

                    // This lookup uses the connection string directly rather than the shared
                    // connection opened below. It therefore runs, and can fail, before that
                    // connection exists.
                    m_lngMobileLabelID = DBSQLMobileLabelPrinter.GetLabelID(MyDeclaration.SQLConnectionString, "cartonlabel");
                    IsBlankRecieval = AppSettings.Instance.GoodsRecievedBlankRecieval;
                    // One connection is shared by every step inside. The inner finally closes it
                    // even when a step throws, and the using block then disposes it.
                    using (var con = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await con.OpenAsync();
                        try
                        {
                            // 1. Check Remote Site
                            CheckSiteTransfer(con);

                            // 2. Load Schema
                            LoadTableSchema(con);

                            // This runs after the schema load, keeping the numbered order of the
                            // steps above.
                            await DBSQLGeneral.RunSQLResource(con, "UpdateStockTransferTable");

                            // If no size named "Full" is found, m_lngSizeID keeps its field
                            // default of 1.
                            PCSSize defaultSize = await App.Database.FindSize("Full");
                            if (defaultSize != null)
                            {
                                m_lngSizeID = defaultSize.SizeID;
                            }
                            m_lstAbbreviatedTypes = await App.Database.GetxAbbreviatedTypes();
                            // This stores the ID of the transaction state named "stock", read
                            // through the shared connection.
                            m_lngStateID = DBSQLTransactionState.GetID(con, "stock");
                            PalletLocationList = App.Database.GetPalletLocations();
                            await UpdateColumnTables(con);
                            ProdDate = DateTime.Now;
                            // ProdDate and ExpDate are both based on the current time. ExpDate is
                            // shifted by ReceiveExpDateOffset days, for example 2 days after now
                            // when the offset is 2.
                            ExpDate = DateTime.Now.AddDays(ReceiveExpDateOffset);
                            await GetPalletID();

                            // A null, empty or whitespace note is skipped, leaving
                            // OrderInternalNote as it was.
                            if (!string.IsNullOrWhiteSpace(SelectedPurchaseOrder.OrderInternalNote))
                            {
                                // Replace removes every occurrence of "Reference - ", not only a
                                // leading one, so "Reference - PO12" becomes "PO12".
                                OrderInternalNote = SelectedPurchaseOrder.OrderInternalNote.Replace("Reference - ", "");
                            }

                            CustomerConfig(con);
                            // The batch list is loaded for BatchDate before SetInitialBatch runs.
                            BatchList = DBSQLBatch.GetBatchByDate(con, BatchDate);
                            SetInitialBatch();
                            // Order lines load after the customer configuration and batch setup.
                            // The cached data and CalculateTotal run only after the lines are in
                            // place, with CalculateTotal as the last step.
                            OrderDetailList = OrderDetail.GetOrderDetails(con, SelectedPurchaseOrder.OrderID, IsVisionCustom);

                            if (m_blnCacheScans)
                            {
                                await GetCacheData();
                            }
                            CalculateTotal();
                        }
                        finally
                        {
                            // This closes the connection even when a step above throws, before the
                            // exception reaches the outer catch.
                            con.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure ends here with the same message, whether it came from
                // configuration, the label lookup or a database step.
                await ManageExceptions(ex, "An error has occured during initial form data load!");
            }
            finally
            {
                // This runs on every path, whether loading succeeded, failed or was skipped
                // because initData was not an Order.
                ScreenFinished();
            }
        }

        /// <summary>
        /// Reverse init on return from PCS Barcode Scanning Screen
        /// </summary>
        /// <param name="objReturnedData">The data returned from PCS Barcode Scanning Screen.</param>
        public override async void ReverseInit(object objReturnedData)
        {
            // Two kinds of returned data are handled: a FullBarcode, which is processed as a scan,
            // and a Product, which is used only in no-PO mode. Any other object or null does
            // nothing apart from the final ScreenFinished.
            base.ReverseInit(objReturnedData);
            try
            {
                FullBarcode flBarcode = objReturnedData as FullBarcode;
                if (flBarcode != null)
                {
                    // The loading screen is shown and then a fixed one-second delay passes before
                    // ProcessBarcode receives the barcode text and symbol name.
                    await ScreenLoading("Please wait");
                    await Task.Delay(1000);
                    await ProcessBarcode(flBarcode.Barcode, flBarcode.SymbolName);
                }
                else
                {
                    Product pProduct = objReturnedData as Product;
                    if (pProduct != null)
                    {
                        // When the order is not in no-PO mode, a returned Product is ignored.
                        if (m_blnIsNoPO)
                        {
                            // The product code is compared case-insensitively with
                            // OrdinalIgnoreCase, so "abc1" matches an existing "ABC1" line and is
                            // rejected.
                            if (OrderDetailList.FirstOrDefault(od => od.ProductCode.Equals(pProduct.ProductCode, StringComparison.OrdinalIgnoreCase)) == null)
                            {
                                // This path opens its own connection from
                                // AppSettings.Instance.SQLConnectionString rather than the
                                // MyDeclaration string that Init uses.
                                using (var con = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                                {
                                    con.Open();
                                    // The picked product's code and weight-based flag are passed
                                    // on, with the last two numeric arguments given as zero.
                                    CheckOrderDetailNoPO(con,
                                        pProduct.ProductCode,
                                        pProduct.IsWeightBased, 0, 0);
                                    con.Close();
                                }
                            }
                            else
                            {
                                // The AlertException is raised inside the try, so the catch below
                                // routes it to ManageExceptions, which reports the duplicate.
                                throw new AlertException("Product Code (" + pProduct.ProductCode + ") already exists in order!");
                            }
                        }
                        
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                // This is called even on the product path, where no loading screen was shown.
                ScreenFinished();
            }
        }

        #endregion Override Methods
        #region Private Methods
        /// <summary>
        /// Gets the order detail from productcode.
        /// </summary>
        /// <param name="productCode">The product code.</param>
        /// <returns>OrderDetail</returns>
        private OrderDetail GetOrderDetail(string productCode)
        {
            // Both sides are lower-cased with the ?. operator before comparing, so "abc12" finds a
            // line coded "ABC12". A null productCode matches a line whose ProductCode is null, and
            // null is returned when no line matches.
            return OrderDetailList.FirstOrDefault(x => x.ProductCode?.ToLower() == productCode?.ToLower());
        }
        #endregion

    }
}
