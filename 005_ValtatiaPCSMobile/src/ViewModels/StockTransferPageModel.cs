using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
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
    /// Page model behind the stock transfer screen. It also implements IBarcodeListener, whose
    /// BarcodeScanned method is the scanner entry point; every other flow is started by a bound
    /// Command or by the FreshMvvm lifecycle overrides at the end of the class.
    /// </summary>
    public class StockTransferPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Because this is async void, the busy flag is set before the first await, so a second
        /// scan raised while the first is still awaiting sees the flag and is ignored. Exceptions
        /// that escape ProcessBarcode are not observed by any caller.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // Scans that arrive while the flag is set are dropped, not queued. ViewIsDisappearing
            // sets the flag and ViewIsAppearing clears it, so scans are also ignored while another
            // page is on top.
            if (m_blnScannerBusy == false)
            {
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // The flag is cleared in finally, unless the page was hidden meanwhile, so that
                    // an exception thrown by ProcessBarcode cannot leave the scanner locked for good.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        #region Default & Observable Properties
        /// <summary>
        /// Argument to ShowPopup, which maps each value to one IsPopup* flag, a title and a height.
        /// Numbering starts at 1, so default(PopUpForm) hits the default case and only sets
        /// IsPopup, with no panel flag on.
        /// </summary>
        public enum PopUpForm
        {
            PopupStockTransfer = 1,
            PopupPalletLocation = 2,
            PopupSerialNo = 3,
            PopupProductQty = 4,
            PopupTraceable = 5,
            PopupAdditionalInfo = 6,
            PopupSalesOrder = 7,
            PopupPrintQty = 8,
            PopupReprint = 9
        }

        /// <summary>
        /// Internal form of the AppSettings.PalletBreakDownMethod strings "ALL", "MIX" and "NONE".
        /// ChangePalletBreakdown cycles it All, MixOnly, None and back to All, writing the matching
        /// string back each time.
        /// </summary>
        private enum _PalletBreakDown
        {
            All = 0,
            MixOnly = 1,
            None = 2
        }

        /// <summary>
        /// Set to true only by ShowPopup(PopupReprint), and reset by every ShowPopup call.
        /// GetStockTranferDateList and Search read it to choose between completed batches (for
        /// reprinting) and incomplete batches (for continuing).
        /// </summary>
        private bool m_blnIsReprintStockTransfer;
        public bool IsReprintStockTransfer
        {
            get { return m_blnIsReprintStockTransfer; }
            set
            {
                m_blnIsReprintStockTransfer = value;
                RaisePropertyChanged(nameof(IsReprintStockTransfer));
            }
        }

        /// <summary>
        /// Defaults to true, so the page starts in scan-to-transfer mode. Only Init can switch it
        /// off, and only for IsCyreBex when the init data is a bool.
        /// </summary>
        private bool m_blnIsStockStransfer = true;
        /// <summary>
        /// Gate read by BarcodeScanned. It is true while a scan is being processed and while the
        /// page is hidden.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Set by ViewIsDisappearing and cleared by ViewIsAppearing. BarcodeScanned copies it back
        /// into the busy flag when a scan finishes, so a scan that completes after the page was
        /// hidden leaves scanning blocked.
        /// </summary>
        private bool m_blnViewHidden;
        /// <summary>
        /// Loaded from the PCSMobileStockTransferReloadScreen config (default TRUE). When true,
        /// each insert is followed by a full reload of StockTransferList from the database. When
        /// false, InsertReturn hands back the new row, which is placed at index 0, and Totals
        /// recomputes the figures locally.
        /// </summary>
        private bool m_blnIsReloadScreen = true;
        private string m_strStatus = string.Empty;
        /// <summary>
        /// Start of the date range used to list batches in the select popup. Init sets it to seven
        /// days before now.
        /// </summary>
        private DateTime m_dteStockTransferDate;
        /// <summary>
        /// End of the batch listing range. Init sets it to now.
        /// </summary>
        private DateTime m_dteStockTransferEndDate;
        /// <summary>
        /// Copies for the customer label printed by PrintLabel. It is reset to 1 in PrintLabel's
        /// finally, so every print starts again from one copy.
        /// </summary>
        private int m_intPrintQty = 1;
        private bool m_blnIsPopupFullScreen;

        public string Status
        {
            get { return m_strStatus; }
            set
            {
                m_strStatus = value;
                RaisePropertyChanged(nameof(Status));
            }
        }

        public DateTime StockTransferDate
        {
            get { return m_dteStockTransferDate; }
            set
            {
                m_dteStockTransferDate = value;
                RaisePropertyChanged(nameof(StockTransferDate));
            }
        }

        public DateTime StockTransferEndDate
        {
            get { return m_dteStockTransferEndDate; }
            set
            {
                m_dteStockTransferEndDate = value;
                RaisePropertyChanged(nameof(StockTransferEndDate));
            }
        }

        public int PrintQty
        {
            get { return m_intPrintQty; }
            set
            {
                m_intPrintQty = value;
                RaisePropertyChanged(nameof(PrintQty));
            }
        }

        public bool IsPopupFullScreen
        {
            get { return m_blnIsPopupFullScreen; }
            set
            {
                m_blnIsPopupFullScreen = value;
                RaisePropertyChanged(nameof(IsPopupFullScreen));
            }
        }

        /// <summary>
        /// Row index picked in the transfer list. -1 means nothing is selected. Delete and
        /// PrintLabel act only when 0 &lt;= ItemIndex &lt; StockTransferList.Count.
        /// </summary>
        private int m_intItemIndex = -1;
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
        /// State ID of the "sold" transaction state, looked up in Init. ProcessOrderProductAsync
        /// writes it onto a carton it marks as sold. It stays -1 until Init has run.
        /// </summary>
        private long m_lngSoldStateID = -1;

        /// <summary>
        /// Loaded from the local database in Init. ReturnItemType uses it to map order item type
        /// strings, by full or abbreviated text, to a normalised type.
        /// </summary>
        private List<xAbbreviatedType> m_lstAbbreviatedTypes = new List<xAbbreviatedType>();
        /// <summary>
        /// From the CartonCountIncrementEACH config. When true, ProcessOrderProductAsync also
        /// counts cartons for PCS lines, not only for carton and weight lines.
        /// </summary>
        private bool m_blnCartonCountIncrement;

        private bool m_blnIsDestinationEnabled;
        private bool m_blnSalesOrderTransferAutomatic;

        private StockTransfer m_objSelectedStockTransfer;
        /// <summary>
        /// Note for the current batch. It is written into every StockTransfer insert, saved onto
        /// the whole batch by UpdateNote, and cleared by Complete and Clear.
        /// </summary>
        private string m_strStockTransferNote = string.Empty;
        private string m_strSearchText = string.Empty;
        private string m_strPalletID = string.Empty;

        public bool IsDestinationEnabled
        {
            get { return m_blnIsDestinationEnabled; }
            set
            {
                m_blnIsDestinationEnabled = value;
                RaisePropertyChanged(nameof(IsDestinationEnabled));
            }
        }

        public StockTransfer SelectedStockTransfer
        {
            get { return m_objSelectedStockTransfer; }
            set
            {
                m_objSelectedStockTransfer = value;
                RaisePropertyChanged(nameof(SelectedStockTransfer));
            }
        }

        public string StockTransferNote
        {
            get { return m_strStockTransferNote; }
            set
            {
                m_strStockTransferNote = value;
                RaisePropertyChanged(nameof(StockTransferNote));
            }
        }

        public string SearchText
        {
            get { return m_strSearchText; }
            set
            {
                m_strSearchText = value;
                RaisePropertyChanged(nameof(SearchText));
            }
        }

        public string PalletID
        {
            get { return m_strPalletID; }
            set
            {
                m_strPalletID = value;
                RaisePropertyChanged(nameof(PalletID));
            }
        }

        /// <summary>
        /// From the StockTransferPalletExStorage config. It only exposes the ex-storage controls
        /// whose values SavePallet writes.
        /// </summary>
        private bool m_blnIsSetExStorage;
        private bool m_blnIsExStorageOut;
        /// <summary>
        /// Defaults to the time the page model was built. SavePallet sends it only when
        /// IsExStorageOut is true; otherwise it sends null.
        /// </summary>
        private DateTime m_dtExStorageOutDate = DateTime.Now;
        private bool m_blnIsExStorageIn;
        /// <summary>
        /// Sent by SavePallet only when IsExStorageIn is true.
        /// </summary>
        private DateTime m_dtExStorageInDate = DateTime.Now;
        /// <summary>
        /// Selected entry in the traceable serial picker. Its setter copies the picked value into
        /// SerialNo, so the picker and the typed serial share one field that Traceable reads.
        /// </summary>
        private PickerValue m_pvPickerSerialNo;
        /// <summary>
        /// External serials for the current product, filled by ProcessStockTransfer when a
        /// traceable product is scanned without a serial.
        /// </summary>
        private List<PickerValue> m_lstSerialList = new List<PickerValue>();
        /// <summary>
        /// ProcessStockTransfer sets this to the same list instance as SerialList, so until it is
        /// replaced the two lists hold the same items.
        /// </summary>
        private List<PickerValue> m_lstFilteredSerialList = new List<PickerValue>();

        public bool IsSetExStorage
        {
            get { return m_blnIsSetExStorage; }
            set
            {
                m_blnIsSetExStorage = value;
                RaisePropertyChanged(nameof(IsSetExStorage));
            }
        }

        public bool IsExStorageOut
        {
            get { return m_blnIsExStorageOut; }
            set
            {
                m_blnIsExStorageOut = value;
                RaisePropertyChanged(nameof(IsExStorageOut));
            }
        }

        public DateTime ExStorageOutDate
        {
            get { return m_dtExStorageOutDate; }
            set
            {
                m_dtExStorageOutDate = value;
                RaisePropertyChanged(nameof(ExStorageOutDate));
            }
        }

        public bool IsExStorageIn
        {
            get { return m_blnIsExStorageIn; }
            set
            {
                m_blnIsExStorageIn = value;
                RaisePropertyChanged(nameof(IsExStorageIn));
            }
        }

        public DateTime ExStorageInDate
        {
            get { return m_dtExStorageInDate; }
            set
            {
                m_dtExStorageInDate = value;
                RaisePropertyChanged(nameof(ExStorageInDate));
            }
        }

        public PickerValue PickerSerialNo
        {
            get { return m_pvPickerSerialNo; }
            set
            {
                m_pvPickerSerialNo = value;

                // A null selection, for example when the picker list is replaced, leaves SerialNo
                // holding its previous text rather than clearing it.
                if (m_pvPickerSerialNo != null)
                {
                    SerialNo = m_pvPickerSerialNo.Value;
                }

                RaisePropertyChanged(nameof(PickerSerialNo));
            }
        }

        public List<PickerValue> SerialList
        {
            get { return m_lstSerialList; }
            set
            {
                m_lstSerialList = value;
                RaisePropertyChanged(nameof(SerialList));
            }
        }

        public List<PickerValue> FilteredSerialList
        {
            get { return m_lstFilteredSerialList; }
            set
            {
                m_lstFilteredSerialList = value;
                RaisePropertyChanged(nameof(FilteredSerialList));
            }
        }
        #endregion

        #region Lookup

        /// <summary>
        /// Set true just before ItemLookup pushes the product page. ViewIsDisappearing then skips
        /// its automatic Complete, so the current batch survives the lookup.
        /// </summary>
        private bool m_blnIsItemLookup;
        /// <summary>
        /// ViewIsAppearing replays m_pSelectedProduct as a scan only when this is true, and clears
        /// it afterwards.
        /// </summary>
        private bool m_blnIsItemLookupFinished;
        /// <summary>
        /// Product of the last scanned barcode, read from the local database in
        /// ProcessStockTransfer and possibly null. Traceable needs it to resolve a typed serial.
        /// ProcessProduct clears it in its finally.
        /// </summary>
        private Product m_pSelectedProduct;

        #endregion

        #region Non-Traceable

        /// <summary>
        /// Quantity entry for non-traceable products, held as text and converted by Converters.
        /// Every successful non-traceable transfer resets it to "1", so the next popup starts at
        /// one unit.
        /// </summary>
        private string m_strEANQty = "1";

        /// <summary>
        /// From the StockTransferReceiveOnly config. When true, SetDispatchReceive forces receive
        /// mode and Dispatch ignores the toggle.
        /// </summary>
        private bool m_blnStockTransferReceiveOnly;
        /// <summary>
        /// From the StockTransferPrintLabel config. It is the first of the conditions Complete
        /// checks before queuing the stock transfer label and manifest jobs.
        /// </summary>
        private bool m_blnStockTransferPrintLabel;
        private bool m_blnIsPopupPrintQty;
        private bool m_blnIsPopupAdditionalInfo;
        private bool m_blnIsPopupSalesOrder;
        private bool m_blnIsPopupTraceable;
        private bool m_blnIsPopupProductQty;
        public bool StockTransferReceiveOnly
        {
            get { return m_blnStockTransferReceiveOnly; }
            set
            {
                m_blnStockTransferReceiveOnly = value;
                RaisePropertyChanged(nameof(StockTransferReceiveOnly));
            }
        }

        public bool StockTransferPrintLabel
        {
            get { return m_blnStockTransferPrintLabel; }
            set
            {
                m_blnStockTransferPrintLabel = value;
                RaisePropertyChanged(nameof(StockTransferPrintLabel));
            }
        }

        public bool IsPopupPrintQty
        {
            get { return m_blnIsPopupPrintQty; }
            set
            {
                m_blnIsPopupPrintQty = value;
                RaisePropertyChanged(nameof(IsPopupPrintQty));
            }
        }

        public bool IsPopupAdditionalInfo
        {
            get { return m_blnIsPopupAdditionalInfo; }
            set
            {
                m_blnIsPopupAdditionalInfo = value;
                RaisePropertyChanged(nameof(IsPopupAdditionalInfo));
            }
        }

        public bool IsPopupSalesOrder
        {
            get { return m_blnIsPopupSalesOrder; }
            set
            {
                m_blnIsPopupSalesOrder = value;
                RaisePropertyChanged(nameof(IsPopupSalesOrder));
            }
        }

        public bool IsPopupTraceable
        {
            get { return m_blnIsPopupTraceable; }
            set
            {
                m_blnIsPopupTraceable = value;
                RaisePropertyChanged(nameof(IsPopupTraceable));
            }
        }

        public bool IsPopupProductQty
        {
            get { return m_blnIsPopupProductQty; }
            set
            {
                m_blnIsPopupProductQty = value;
                RaisePropertyChanged(nameof(IsPopupProductQty));
            }
        }

        public string EANQty
        {
            get { return m_strEANQty; }
            set
            {
                m_strEANQty = value;
                RaisePropertyChanged(nameof(EANQty));
            }
        }

        #endregion

        #region Lists
        private List<Logs> m_lstLogs = new List<Logs>();
        #endregion

        #region Pallet Breakdown
        /// <summary>
        /// Batch identity. Every StockTransfer row written in this session carries this GUID.
        /// SetGroupID replaces it, and Complete, UpdateNote and LoadStockTransferList work on
        /// whatever value it holds at the time they run.
        /// </summary>
        private Guid m_guidGroupingID = Guid.Empty;

        /// <summary>
        /// Transaction state ID named "Transit", looked up or created in StockTransferLoad.
        /// Dispatching a carton sets it as the carton's state.
        /// </summary>
        private int m_intTransitID;
        /// <summary>
        /// Pallet location ID named "Transit". Dispatch writes it both as the StockTransfer
        /// location and as the carton's new location.
        /// </summary>
        private int m_intPalletLocationTransitID;

        /// <summary>
        /// Transaction state given to the cartons of a dispatched pallet by TransferPallet.
        /// StockTransferLoad fills it from the same "Transit" state name as m_intTransitID.
        /// </summary>
        private int m_intPalletTransitID;

        /// <summary>
        /// Destination chosen in the location popup, or set by Init and LockDestination. -1 means
        /// none. The receive paths refuse to run while it is negative.
        /// </summary>
        private int m_intPalletLocationID = -1;

        /// <summary>
        /// Current breakdown mode, set by SetPalletBreakdown from AppSettings and cycled by
        /// ChangePalletBreakdown.
        /// </summary>
        private _PalletBreakDown m_PalletBreakdown;

        /// <summary>
        /// Value of the DefaultPalletMixProductCode config, or "PALLET-MIX" when SetConfigsAsync
        /// has to create that key.
        /// </summary>
        private string m_strDefaultPalletMix = "";

        /// <summary>
        /// From the DefaultCustomerCustomization config, left as "" when the key is missing. It is
        /// compared in lower case against "renvaria" to turn on the extra sold-state and
        /// sub-operation steps.
        /// </summary>
        private string m_strDefaultCustomerCustomization = "";
        #endregion

        #region Pallet Locations
        /// <summary>
        /// Pallet locations from the local database, loaded in Init. They are used to resolve
        /// PreviousLocation from a numeric ID and to find a pallet location by description when
        /// receiving a pallet.
        /// </summary>
        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();

        public List<PalletLocation> PalletLocations
        {
            get { return m_lstPalletLocations; }
            set
            {
                m_lstPalletLocations = value;
                RaisePropertyChanged(nameof(PalletLocations));
            }
        }

        /// <summary>
        /// The From location of a transfer. It is passed into every StockTransfer insert. The
        /// non-traceable paths and the IsCyreBex scan path refuse to run while it is null.
        /// </summary>
        private PalletLocation m_plPreviousLocation;

        public PalletLocation PreviousLocation
        {
            get { return m_plPreviousLocation; }
            set
            {
                m_plPreviousLocation = value;
                RaisePropertyChanged(nameof(PreviousLocation));
            }
        }
        #endregion

        #region Barcode
        /// <summary>
        /// Last parsed scan. ProcessStockTransfer, NonTraceableQty and the sales order commands all
        /// act on it, so a popup works on whatever was scanned last. ProcessOrderNonTraceable sets
        /// it back to null.
        /// </summary>
        private ProductBarcodeEntity m_pbeCurrentBarcode;
        public ProductBarcodeEntity CurrentBarcode
        {
            get { return m_pbeCurrentBarcode; }
            set
            {
                m_pbeCurrentBarcode = value;
                RaisePropertyChanged(nameof(CurrentBarcode));
            }
        }

        /// <summary>
        /// Set in Init to whether the TransactionAdditional table exists. It gates every single-row
        /// TransactionAdditional insert and the TransactionAdditional step in Complete.
        /// </summary>
        private bool m_blnTransactionAdditional;
        public bool IsTransactionAdditional
        {
            get { return m_blnTransactionAdditional; }
            set
            {
                m_blnTransactionAdditional = value;
                RaisePropertyChanged(nameof(IsTransactionAdditional));
            }
        }
        #endregion

        #region View Dispatch Receive
        /// <summary>
        /// Drives layout for the GALNETRA customisation. Init sets it together with IsDefault as
        /// its inverse.
        /// </summary>
        private bool m_blnIsGALNETRA;
        public bool IsGALNETRA
        {
            get { return m_blnIsGALNETRA; }
            set
            {
                m_blnIsGALNETRA = value;
                RaisePropertyChanged(nameof(IsGALNETRA));
            }
        }

        private bool m_blnIsDefault = true;
        public bool IsDefault
        {
            get { return m_blnIsDefault; }
            set
            {
                m_blnIsDefault = value;
                RaisePropertyChanged(nameof(IsDefault));
            }
        }
        #endregion

        #region Pop Up
        /// <summary>
        /// Master popup visibility. ShowPopup sets it last, after choosing the panel flags. Closing
        /// a popup only clears this flag and leaves the panel flags as they were.
        /// </summary>
        private bool m_IsPopup;
        public bool IsPopup
        {
            get { return m_IsPopup; }
            set
            {
                m_IsPopup = value;
                RaisePropertyChanged(nameof(IsPopup));
            }
        }

        /// <summary>
        /// Height applied to the popup. ShowPopup sets 200 to 550 depending on the panel.
        /// </summary>
        private int m_intPopupHeight = 400;
        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged(nameof(PopupHeight));
            }
        }

        private bool m_IsPopupStockTransfer;
        public bool IsPopupStockTransfer
        {
            get { return m_IsPopupStockTransfer; }
            set
            {
                m_IsPopupStockTransfer = value;
                RaisePropertyChanged(nameof(IsPopupStockTransfer));
            }
        }

        private bool m_IsPopupPalletLocation;
        public bool IsPopupPalletLocation
        {
            get { return m_IsPopupPalletLocation; }
            set
            {
                m_IsPopupPalletLocation = value;
                RaisePropertyChanged(nameof(IsPopupPalletLocation));
            }
        }

        private bool m_blnIsPopupSerialNo;
        public bool IsPopupSerialNo
        {
            get { return m_blnIsPopupSerialNo; }
            set
            {
                m_blnIsPopupSerialNo = value;
                RaisePropertyChanged(nameof(IsPopupSerialNo));
            }
        }

        private string m_strPopupTitle;
        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged(nameof(PopupTitle));
            }
        }
        #endregion

        #region Locations
        /// <summary>
        /// Destination chosen in the location popup. On receive, its description also selects the
        /// transaction state, through DBSQLTransactionState.CheckTransactionStateID.
        /// </summary>
        private StocktakeLocation m_objSelectedPalletLocation;
        public StocktakeLocation SelectedPalletLocation
        {
            get { return m_objSelectedPalletLocation; }
            set
            {
                m_objSelectedPalletLocation = value;
                RaisePropertyChanged(nameof(SelectedPalletLocation));
            }
        }

        /// <summary>
        /// Destination label. It is also read as data: Complete prints only when it contains
        /// "TRANSIT", and CheckForCustomerOrderTransfer strips it down to a location name for the
        /// transfer lookup.
        /// </summary>
        private string m_strLocationText = "Location";
        public string LocationText
        {
            get { return m_strLocationText; }
            set
            {
                m_strLocationText = value;
                RaisePropertyChanged(nameof(LocationText));
            }
        }

        /// <summary>
        /// Stocktake locations offered as destinations, sorted by description in Init. In IsCyreBex
        /// mode it is filtered to a few keywords, and the batch queries are restricted to it.
        /// </summary>
        private List<StocktakeLocation> m_PalletLocationList;
        public List<StocktakeLocation> PalletLocationList
        {
            get { return m_PalletLocationList; }
            set
            {
                m_PalletLocationList = value;
                RaisePropertyChanged(nameof(PalletLocationList));
            }
        }
        #endregion

        #region Stock Transfer
        /// <summary>
        /// Batch picked in the select or reprint popup. NewStockTransfer and SelectStockTransfer
        /// clear it in their finally, so a choice is used at most once.
        /// </summary>
        private StockTransfer m_objSelectedStockTransferTemp;

        public StockTransfer SelectedStockTransferTemp
        {
            get { return m_objSelectedStockTransferTemp; }
            set
            {
                m_objSelectedStockTransferTemp = value;
                RaisePropertyChanged(nameof(SelectedStockTransferTemp));
            }
        }

        /// <summary>
        /// Date of the current batch. It is passed with the grouping GUID to the list queries and
        /// to UpdateGroupingID.
        /// </summary>
        private DateTime m_dteSelectedStockTransferDate;
        public DateTime SelectedStockTransferDate
        {
            get { return m_dteSelectedStockTransferDate; }
            set
            {
                m_dteSelectedStockTransferDate = value;
                RaisePropertyChanged(nameof(SelectedStockTransferDate));
            }
        }

        /// <summary>
        /// Batches shown in the select and reprint popup. It is replaced wholesale by
        /// GetStockTranferDateList and Search.
        /// </summary>
        private ObservableRangeCollection<StockTransfer> m_lstStockTransferDateList = new ObservableRangeCollection<StockTransfer>();
        public ObservableRangeCollection<StockTransfer> StockTransferDateList
        {
            get { return m_lstStockTransferDateList; }
            set
            {
                m_lstStockTransferDateList = value;
                RaisePropertyChanged(nameof(StockTransferDateList));
            }
        }

        /// <summary>
        /// Carton count shown for the batch. It comes from the query totals after a reload, or from
        /// the row count in Totals.
        /// </summary>
        private int m_intTotalCarton;
        public int TotalCarton
        {
            get { return m_intTotalCarton; }
            set
            {
                m_intTotalCarton = value;
                RaisePropertyChanged(nameof(TotalCarton));
            }
        }

        private int m_intTotalQuantity;
        public int TotalQuantity
        {
            get { return m_intTotalQuantity; }
            set
            {
                m_intTotalQuantity = value;
                RaisePropertyChanged(nameof(TotalQuantity));
            }
        }

        private decimal m_decTotalWeight;
        public decimal TotalWeight
        {
            get { return m_decTotalWeight; }
            set
            {
                m_decTotalWeight = value;
                RaisePropertyChanged(nameof(TotalWeight));
            }
        }

        /// <summary>
        /// Caption of the direction toggle. SetDispatchReceive and ChangeDispatchReceive set it
        /// together with IsRecieve and the two colours.
        /// </summary>
        private string m_strDispatchRecieveText = "Dispatch";
        public string DispatchRecieveText
        {
            get { return m_strDispatchRecieveText; }
            set
            {
                m_strDispatchRecieveText = value;
                RaisePropertyChanged(nameof(DispatchRecieveText));
            }
        }

        private Color m_colDispatchRecieveColour = Color.Aqua;
        public Color DispatchRecieveColour
        {
            get { return m_colDispatchRecieveColour; }
            set
            {
                m_colDispatchRecieveColour = value;
                RaisePropertyChanged(nameof(DispatchRecieveColour));
            }
        }

        private Color m_colDispatchRecieveTextColour = Color.Aqua;
        public Color DispatchRecieveTextColour
        {
            get { return m_colDispatchRecieveTextColour; }
            set
            {
                m_colDispatchRecieveTextColour = value;
                RaisePropertyChanged(nameof(DispatchRecieveTextColour));
            }
        }


        private string m_strPalletBreakdownText = "Pallet Breakdown All";
        public string PalletBreakdownText
        {
            get { return m_strPalletBreakdownText; }
            set
            {
                m_strPalletBreakdownText = value;
                RaisePropertyChanged(nameof(PalletBreakdownText));
            }
        }

        private int m_intPalletBreakdown = 1;
        public int PalletBreakdown
        {
            get { return m_intPalletBreakdown; }
            set
            {
                m_intPalletBreakdown = value;
                RaisePropertyChanged(nameof(PalletBreakdown));
            }
        }

        private Color m_colPalletBreakdownColour = Color.White;
        public Color PalletBreakdownColour
        {
            get { return m_colPalletBreakdownColour; }
            set
            {
                m_colPalletBreakdownColour = value;
                RaisePropertyChanged(nameof(PalletBreakdownColour));
            }
        }

        /// <summary>
        /// Direction of the page. False dispatches into the transit location and transit state.
        /// True receives into the selected destination, with a state named after that destination.
        /// </summary>
        private bool m_blnIsRecieve;
        public bool IsRecieve
        {
            get { return m_blnIsRecieve; }
            set
            {
                m_blnIsRecieve = value;
                RaisePropertyChanged(nameof(IsRecieve));
            }
        }

        /// <summary>
        /// True for scan-to-transfer. False only for IsCyreBex Stock Receive, where ProcessBarcode
        /// expects batch GUID barcodes instead of product barcodes.
        /// </summary>
        public bool IsStockTransfer
        {
            get { return m_blnIsStockStransfer; }
            set
            {
                m_blnIsStockStransfer = value;
                RaisePropertyChanged(nameof(IsStockTransfer));
            }
        }

        /// <summary>
        /// Whether the pallet breakdown control is shown. Only the direction setters and
        /// SetDispatchReceive change it.
        /// </summary>
        private bool m_blnIsPalletBreakdown;
        public bool IsPalletBreakdown
        {
            get { return m_blnIsPalletBreakdown; }
            set
            {
                m_blnIsPalletBreakdown = value;
                RaisePropertyChanged(nameof(IsPalletBreakdown));
            }
        }

        /// <summary>
        /// Rows of the current batch. After a reload it holds the query order; rows added without a
        /// reload are inserted at index 0, so the newest row comes first.
        /// </summary>
        private ObservableRangeCollection<StockTransfer> m_lstStockTransferList = new ObservableRangeCollection<StockTransfer>();
        public ObservableRangeCollection<StockTransfer> StockTransferList
        {
            get { return m_lstStockTransferList; }
            set
            {
                m_lstStockTransferList = value;
                RaisePropertyChanged(nameof(StockTransferList));
            }
        }

        /// <summary>
        /// Hidden for the GALNETRA customisation by Init.
        /// </summary>
        private bool m_blnIsTotalCarton = true;
        public bool IsTotalCarton
        {
            get { return m_blnIsTotalCarton; }
            set
            {
                m_blnIsTotalCarton = value;
                RaisePropertyChanged(nameof(IsTotalCarton));
            }
        }

        private string m_strPalletLocationsLabel = "Pallet Locations";
        public string PalletLocationsLabel
        {
            get { return m_strPalletLocationsLabel; }
            set
            {
                m_strPalletLocationsLabel = value;
                RaisePropertyChanged(nameof(PalletLocationsLabel));
            }
        }

        /// <summary>
        /// Serial typed in the serial popups or copied from the picker. ProcessSerialNo clears it
        /// afterwards, and Traceable clears it after a run that does not throw.
        /// </summary>
        private string m_strSerialNo = "";
        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged(nameof(SerialNo));
            }
        }

        /// <summary>
        /// Switches the serial popup between pallet and serial entry. The title follows it only
        /// while that popup is open. ShowPopup(PopupSerialNo) always resets the title to the serial
        /// text without changing this flag.
        /// </summary>
        private bool m_blnEnterPalletID;
        public bool EnterPalletID
        {
            get { return m_blnEnterPalletID; }
            set
            {
                m_blnEnterPalletID = value;

                if (m_blnIsPopupSerialNo == true)
                {
                    if (m_blnEnterPalletID == true)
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

        /// <summary>
        /// Entry control that ProcessSerialNo unfocuses when it finishes. It can be null, and the
        /// code checks for that.
        /// </summary>
        private Entry m_eSelectedEntry;
        public Entry SelectedEntry
        {
            get { return m_eSelectedEntry; }
            set
            {
                m_eSelectedEntry = value;
                RaisePropertyChanged(nameof(SelectedEntry));
            }
        }
        #endregion

        #region Transfer
        private List<Transfer> m_lstTransferList = new List<Transfer>();
        public List<Transfer> TransferList
        {
            get { return m_lstTransferList; }
            set
            {
                m_lstTransferList = value;
                RaisePropertyChanged(nameof(TransferList));
            }
        }

        /// <summary>
        /// Transfer order line matched to the current scan. In IsCyreBex mode ProcessBarcodeAsync
        /// reads its TransferID, and order number on receive, and then sets it to null, so each
        /// match links only one StockTransfer row.
        /// </summary>
        private Transfer m_SelectedTransfer;

        public Transfer SelectedTransfer
        {
            get { return m_SelectedTransfer; }
            set
            {
                m_SelectedTransfer = value;
                RaisePropertyChanged(nameof(SelectedTransfer));
            }
        }
        #endregion

        #region Command Permission

        /// <summary>
        /// CanExecute backing flag for NonTraceableCommand. It is false while NonTraceableQty runs,
        /// which prevents a double tap from transferring twice.
        /// </summary>
        private bool m_blnNonTraceableCommandCanExecute = true;

        /// <summary>
        /// CanExecute backing flag for ItemLookupCommand, false while the product page is being
        /// pushed.
        /// </summary>
        private bool m_blnItemLookupCommandCanExecute = true;

        /// <summary>
        /// CanExecute backing flag for TraceableCommand, false while a typed serial is processed.
        /// </summary>
        private bool m_blnTraceableCommandCanExecute = true;

        private bool m_blnSavePalletCommandCanExecute = true;

        /// <summary>
        /// CanExecute backing flag for PrintLabelCommand, false while a customer label job is being
        /// queued.
        /// </summary>
        private bool m_blnPrintLabelCommandCanExecute = true;

        #endregion

        #region Private Helpers
        /// <summary>
        /// Routes CurrentBarcode by product type. Traceable products with a serial go straight to
        /// transfer, or through the customer order transfer match for IsCyreBex. Traceable products
        /// without a serial open the serial picker, if the settings allow that. Non-traceable
        /// products open the quantity popup.
        /// </summary>
        private async Task ProcessStockTransfer()
        {
            if (CurrentBarcode != null)
            {
                // Kept in m_pSelectedProduct for Traceable, which resolves a typed serial against
                // this product. It is null when the code is not in the local database.
                m_pSelectedProduct = App.Database.GetProduct(CurrentBarcode.ProductCode);

                // A pallet carries no product code, so it goes to the transfer as a serial does.
                if (CurrentBarcode.ProductTraceble == true || CurrentBarcode.IsPallet == true)
                {
                    // HasSerialNo comes from barcode parsing. A carton barcode with an embedded
                    // serial can go straight to a transfer.
                    if (CurrentBarcode.HasSerialNo == true)
                    {
                        // Only cartons in IsCyreBex mode are matched against open transfer orders.
                        // Pallets always go straight to FixBarcodeAsync.
                        if (IsCyreBex == true && CurrentBarcode.IsPallet == false)
                        {
                            await CheckForCustomerOrderTransfer(CurrentBarcode);
                        }
                        else
                        {
                            await FixBarcodeAsync(CurrentBarcode);
                        }
                    }
                    else
                    {
                        // A traceable product scanned without a serial is only accepted when the
                        // AcceptTraceableNoSerial setting allows choosing one of its external
                        // serials.
                        if (AppSettings.Instance.AcceptTraceableNoSerial == true)
                        {
                            // Loads the external serials on record for the product, so the
                            // operator can pick one in the traceable popup.
                            SerialList = DBSQLTransaction.GetExternalSerialPickerList(CurrentBarcode.ProductCode);
                            FilteredSerialList = SerialList;

                            // Preselects the first serial so the popup opens with a usable value.
                            // An empty list leaves SerialNo blank, and Traceable then rejects it.
                            if (FilteredSerialList.Count> 0)
                            {
                                SerialNo = FilteredSerialList[0].Value;
                            }
                            else
                            {
                                SerialNo = "";
                            }

                            ShowPopup(PopUpForm.PopupTraceable);
                        }
                        else
                        {
                            // Thrown as an AlertException and caught by the general catch in
                            // ProcessBarcode, which shows it through ManageExceptions.
                            throw new AlertException("Product (" + CurrentBarcode.ProductCode + ") is traceable, requires a serial number!");
                        }
                    }
                }
                else
                {
                    // Non-traceable products ask for a quantity. NonTraceableCommand then
                    // continues the transfer with EANQty and CurrentBarcode.
                    ShowPopup(PopUpForm.PopupProductQty);
                }
            }
        }

        /// <summary>
        /// Entry point for one scan. In transfer mode it parses the barcode as a product. In
        /// IsCyreBex receive mode it treats the scan as a stock transfer batch GUID and replays
        /// that whole batch. For any other mode, the non-transfer branch does nothing.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // Paired with ScreenFinished in the finally below, so the loading state ends on
                // every exit path, including thrown alerts.
                await ScreenLoading("Please wait");

                #region Stock Transfer Receiving Scan

                if (IsStockTransfer == true)
                {
                    // ParseBarcode returns null for a barcode it cannot match. That case is
                    // reported as invalid below instead of being passed on.
                    CurrentBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);

                    if (CurrentBarcode != null)
                    {
                        if (IsCyreBex == true)
                        {
                            // IsCyreBex requires both a destination and a From location before any
                            // scan is processed.
                            if (m_intPalletLocationID < 0)
                            {
                                throw new AlertException("Please select Destination!");
                            }
                            else
                            {
                                if (PreviousLocation == null)
                                {
                                    throw new AlertException("Please select From Location!");
                                }
                                else
                                {
                                    if (AppSettings.Instance.MyLocationID > 0)
                                    {
                                        PreviousLocation = m_lstPalletLocations.Where(x => x.PalletLocationID == AppSettings.Instance.MyLocationID).FirstOrDefault();
                                    }

                                    await ProcessStockTransfer();
                                }
                            }
                        }
                        else
                        {
                            await ProcessStockTransfer();
                        }
                    }
                    else
                    {
                        throw new AlertException("Invalid Barcode. Please download data if needed.");
                    }
                }
                #endregion

                #region CyreBex Transfer Scan
                else
                {
                    if (IsCyreBex == true)
                    {
                        int intCount = 0;
                        // A value that converts to Guid.Empty is rejected below as not being a
                        // batch barcode.
                        Guid guidStockTransferBatchID = Converters.ConvertToGuid(strBarcode);

                        if (guidStockTransferBatchID != Guid.Empty)
                        {
                            // Rows of the scanned batch. An empty result is reported as already
                            // processed, since each row that is received is flagged processed
                            // further down.
                            List<StockTransfer> lstTransfers = DBSQLStockTransfer.GetStockTransfers(MyDeclaration.SQLConnectionString, guidStockTransferBatchID);

                            if (lstTransfers.Count > 0)
                            {
                                foreach (StockTransfer objStockTransfer in lstTransfers)
                                {
                                    // Snapshot of the list size before this row is handled, so the
                                    // check below can tell whether handling the row added a
                                    // StockTransfer row.
                                    intCount = StockTransferList.Count;

                                    StockTransferNote = objStockTransfer.StockTransferBatchNote;

                                    // Rebuilt from the batch row, so that ProcessBarcodeAsync
                                    // links the receipt to the same TransferID and sales order as
                                    // the dispatch.
                                    SelectedTransfer = new Transfer();
                                    SelectedTransfer.TransferID = objStockTransfer.TransferID;
                                    SelectedTransfer.SalesOrderNumber = objStockTransfer.SalesOrderNo;

                                    // The product code is parsed as a Code128 barcode only to
                                    // recover product flags such as traceability.
                                    ProductBarcodeEntity objProductBarcodeEntity = BarcodeHelper.ParseBarcode(objStockTransfer.ProductCode, "Code128");

                                    if (objProductBarcodeEntity.ProductTraceble == true)
                                    {
                                        // For traceable rows the original TransactionID becomes
                                        // the serial, so the same carton that was dispatched is
                                        // received.
                                        objProductBarcodeEntity.ProductSerialNo = objStockTransfer.TransactionID.ToString();
                                        await FixBarcodeAsync(objProductBarcodeEntity);
                                    }
                                    else
                                    {
                                        // A non-traceable row is received with its recorded
                                        // quantity. Rows with a quantity of zero or less are
                                        // skipped and stay unprocessed.
                                        decimal decQty = objStockTransfer.StockTransferQuantity;

                                        if (decQty > 0)
                                        {
                                            // The third argument keeps the stock check and its
                                            // prompt active for each replayed row.
                                            await ProcessNonTraceable(objProductBarcodeEntity, decQty, true);
                                        }
                                    }

                                    // A row is marked processed only when the list grew. For
                                    // example, a count of 3 before and 4 after marks it; a row
                                    // whose processing failed leaves the count at 3, so it stays
                                    // unprocessed and can be received by scanning the batch again.
                                    if (StockTransferList.Count > intCount)
                                    {
                                        DBSQLStockTransfer.SetStockTransferProcessed(MyDeclaration.SQLConnectionString, objStockTransfer.StockTransferID, true);
                                        intCount = StockTransferList.Count;
                                    }
                                }

                                // Closes the received batch by its grouping GUID, then starts a
                                // new GUID so the next scanned batch is recorded separately.
                                DBSQLStockTransfer.Complete(MyDeclaration.SQLConnectionString, m_guidGroupingID);
                                SetGroupID(DateTime.Now, Guid.NewGuid());
                            }
                            else
                            {
                                throw new AlertException("Stock Receival has already been processed.");
                            }
                        }
                        else
                        {
                            throw new AlertException("Invalid Barcode. Please scan Stock Transfer Batch Barcode.");
                        }
                    }
                }
                #endregion
            }
            catch (ProductNotFoundException ex)
            {
                // Operators may link an unknown barcode to a product only if they are master
                // operators or the AllowAllUsersToAssociate setting is on. Everyone else gets a
                // plain error.
                if (AppSettings.Instance.Operator.OperatorMaster == true || AppSettings.Instance.AllowAllUsersToAssociate == true)
                {
                    bool blnYesConfirmed = await Alert("Alert", ex.Message, "Yes", "No");

                    if (blnYesConfirmed == true)
                    {
                        await ScreenLoading("Loading...");

                        // Passes the raw barcode and symbology on, so the association page can
                        // parse the scan again.
                        FullBarcode objFullBarcode = new FullBarcode();
                        objFullBarcode.Barcode = strBarcode;
                        objFullBarcode.SymbolName = strSymbolName;
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objFullBarcode);
                    }
                }
                else
                {
                    await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception ex)
            {
                // Any other failure, including every AlertException thrown above, is shown through
                // ManageExceptions instead of being rethrown to BarcodeScanned.
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Writes one scan to the database on the caller's open connection. Pallets go to
        /// TransferPallet; cartons are validated, checked for an earlier scan, given a new state,
        /// recorded in StockTransfer, optionally in TransactionAdditional, offered removal from
        /// their pallet, optionally unsold, and then the list or totals are refreshed. Exceptions
        /// are reported here and not rethrown, so callers carry on with their next steps.
        /// </summary>
        private async Task ProcessBarcodeAsync(SqlConnection scConnection, ProductBarcodeEntity objProductBarcodeEntity)
        {
            try
            {
                // Dispatch branch. Cartons and pallets move to the transit location and transit
                // state.
                if (IsRecieve == false)
                {
                    if (objProductBarcodeEntity.IsPallet == true)
                    {
                        long lngPalletNo = objProductBarcodeEntity.PalletNo;

                        // Customer-specific: for "renvaria", sub-operations on the pallet are
                        // removed before it moves.
                        if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                        {
                            DBSQLStockTransfer.DeleteSubOpByPallet(scConnection, lngPalletNo);
                        }

                        // For a dispatched pallet, both location arguments are the transit pallet
                        // location and the state is the pallet transit state. Every unsold carton
                        // on the pallet is recorded as "DISPATCH" in the current batch.
                        await TransferPallet(scConnection, lngPalletNo, m_intPalletLocationTransitID, m_intPalletLocationTransitID, m_intPalletTransitID, "DISPATCH", m_guidGroupingID);
                    }
                    else
                    {
                        // A serial that does not convert to a non-negative number is rejected as
                        // invalid.
                        long lngTransactionID = Converters.ConvertToLong(objProductBarcodeEntity.ProductSerialNo);

                        if (lngTransactionID < 0)
                        {
                            throw new AlertException("Barcode Serial Number is Invalid!");
                        }

                        // Outside IsCyreBex, the From location is taken from the carton's own
                        // recorded location rather than from the user's selection. It stays null
                        // if the carton has none.
                        if (IsCyreBex == false)
                        {
                            PreviousLocation = null;

                            long lngLocationID = DBSQLTransactionAdditional.GetPalletLocationID(scConnection, lngTransactionID);

                            if (lngLocationID > -1)
                            {
                                PreviousLocation = m_lstPalletLocations.Where(x => x.PalletLocationID == lngLocationID).FirstOrDefault();
                            }
                        }

                        // Customer-specific: for "renvaria", the carton is returned to the Stock
                        // sold state, and its sub-operations are deleted only if that update
                        // changed a row.
                        if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                        {
                            if (DBSQLTransaction.SetTransactionSoldState(scConnection, lngTransactionID, objProductBarcodeEntity.ProductCode, "Stock", false) > 0)
                            {
                                DBSQLSubOperation.DeleteSubOpByTransactonID(scConnection, lngTransactionID);
                            }
                        }

                        // The check is made per transfer type, so a carton already dispatched can
                        // still be received, but cannot be dispatched twice.
                        bool blnPalletScan = DBSQLStockTransfer.CheckScanned(scConnection, lngTransactionID, "DISPATCH");

                        if (blnPalletScan == false)
                        {
                            // The call returns the number of rows changed. Less than 1 means no
                            // transaction matched this product code and ID.
                            if (DBSQLTransaction.SetTransactionStateID(scConnection, objProductBarcodeEntity.ProductCode, lngTransactionID, m_intTransitID) < 1)
                            {
                                throw new AlertException("Transaction ID not found (" + lngTransactionID.ToString() + ")!");
                            }

                            // Guid.Empty is stored when the row is not linked to a transfer order.
                            Guid guidTransferID = Guid.Empty;
                            if (IsCyreBex == true)
                            {
                                if (SelectedTransfer != null)
                                {
                                    guidTransferID = SelectedTransfer.TransferID;
                                    // Cleared so the next scan is not linked to the same transfer
                                    // line by accident.
                                    SelectedTransfer = null;
                                }
                            }

                            // With reload on, a plain insert is enough because the list is
                            // re-queried at the end. Otherwise InsertReturn gives the new row so
                            // it can be shown without a reload.
                            if (m_blnIsReloadScreen == true)
                            {
                                if (DBSQLStockTransfer.Insert(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationTransitID, 0, "DISPATCH", m_guidGroupingID, PreviousLocation, guidTransferID, StockTransferNote) < 1)
                                {
                                    throw new AlertException("Unable to insert Stock Transfer!");
                                }
                            }
                            else
                            {
                                StockTransfer objStockTransfer = DBSQLStockTransfer.InsertReturn(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationTransitID, 0, "DISPATCH", m_guidGroupingID, PreviousLocation, guidTransferID, objProductBarcodeEntity, StockTransferNote);

                                if (objStockTransfer == null)
                                {
                                    throw new AlertException("Unable to insert Stock Transfer!");
                                }

                                StockTransferList.Insert(0, objStockTransfer);
                            }

                            // The carton's new location is recorded in TransactionAdditional only
                            // when that table exists.
                            if (IsTransactionAdditional == true)
                            {
                                if (DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, m_intPalletLocationTransitID, DateTime.Now, DateTime.Now) < 1)
                                {
                                    throw new AlertException("Unable to insert TransactionAdditional row!");
                                }
                            }

                            // Returns the pallet the carton belongs to, or -1 when it is on none.
                            long lngPalletNo = DBSQLStockTransfer.CheckIfPallet(scConnection, lngTransactionID);

                            if (lngPalletNo > -1)
                            {
                                bool blnYesConfirmed = await Alert("Pallet", "Carton (" + lngTransactionID.ToString() + ") is part of pallet (" + lngPalletNo.ToString() + "), Do you wish to remove from pallet?", "Yes", "No");

                                // On Yes, the carton is detached from its pallet and its note gets
                                // "R", the pallet number and today's date in yyyy-MM-dd form,
                                // which records the removal.
                                if (blnYesConfirmed == true)
                                {
                                    DBSQLPalletDetail.DeletePalletDetailFull(scConnection, lngPalletNo, lngTransactionID);

                                    string strDescription = "R " + lngPalletNo.ToString() + " " + DateTime.Now.ToString("yyyy-MM-dd");
                                    DBSQLTransaction.AppendTransactionNote(scConnection, lngTransactionID, strDescription);
                                }
                            }

                            // With UnSellOnStockTransfer on, the carton's sold flag is reversed as
                            // part of the move.
                            if (AppSettings.Instance.UnSellOnStockTransfer == true)
                            {
                                DBSQLStockTransfer.UnSellTransferBySerial(scConnection, lngTransactionID);
                            }

                            EmitSuccess();
                        }
                        else
                        {
                            throw new AlertException("Serial No (" + lngTransactionID.ToString() + ") has already been scanned!");
                        }
                    }
                }
                else
                {
                    // Receive branch. A destination must have been chosen before anything is
                    // written.
                    if (m_intPalletLocationID < 0)
                    {
                        throw new AlertException("Please select Destination!");
                    }

                    // The new transaction state is the state whose name matches the destination
                    // description, so received stock takes on the destination's state.
                    int intTransactionStatusID = DBSQLTransactionState.CheckTransactionStateID(scConnection, SelectedPalletLocation.StockTakeLocationDescription);

                    if (objProductBarcodeEntity.IsPallet == true)
                    {
                        long lngPalletNo = objProductBarcodeEntity.PalletNo;

                        var objPalletLocation = m_lstPalletLocations.FirstOrDefault(c => c.PalletLocationDescription.ToUpper().Contains(SelectedPalletLocation.StockTakeLocationDescription.ToUpper()));

                        long lngPalletLocationID = -1;

                        if (objPalletLocation != null)
                        {
                            lngPalletLocationID = objPalletLocation.PalletLocationID;
                        }

                        if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                        {
                            DBSQLStockTransfer.DeleteSubOpByPallet(scConnection, lngPalletNo);
                        }

                        // For a received pallet, the chosen destination is used both as the
                        // StockTransfer location and as the pallet location, and the state comes
                        // from the destination description.
                        await TransferPallet(scConnection, lngPalletNo, m_intPalletLocationID, m_intPalletLocationID, intTransactionStatusID, "RECEIVED", m_guidGroupingID);
                    }
                    else
                    {
                        long lngTransactionID = -1;
                        lngTransactionID = Converters.ConvertToLong(objProductBarcodeEntity.ProductSerialNo);

                        if (lngTransactionID < 0)
                        {
                            throw new AlertException("Barcode Serial Number is Invalid!");
                        }

                        if (IsCyreBex == false)
                        {
                            PreviousLocation = null;

                            long lngLocationID = DBSQLTransactionAdditional.GetPalletLocationID(scConnection, lngTransactionID);

                            if (lngLocationID > -1)
                            {
                                PreviousLocation = m_lstPalletLocations.Where(x => x.PalletLocationID == lngLocationID).FirstOrDefault();
                            }
                        }

                        if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                        {
                            if (DBSQLTransaction.SetTransactionSoldState(scConnection, lngTransactionID, objProductBarcodeEntity.ProductCode, "Stock", false) > 0)
                            {
                                DBSQLSubOperation.DeleteSubOpByTransactonID(scConnection, lngTransactionID);
                            }
                        }

                        bool blnPalletScan = DBSQLStockTransfer.CheckScanned(scConnection, lngTransactionID, "RECEIVED");

                        if (blnPalletScan == false)
                        {
                            if (DBSQLTransaction.SetTransactionStateID(scConnection, objProductBarcodeEntity.ProductCode, lngTransactionID, intTransactionStatusID) < 1)
                            {
                                throw new AlertException("Transaction ID not found (" + lngTransactionID.ToString() + ")!");
                            }

                            Guid guidTransferID = Guid.Empty;
                            string strSalesOrderNo = string.Empty;

                            // In IsCyreBex mode the receipt is tied to the matched transfer line,
                            // and its sales order number is stored on the StockTransfer row.
                            if (IsCyreBex == true)
                            {
                                if (SelectedTransfer != null)
                                {
                                    guidTransferID = SelectedTransfer.TransferID;
                                    strSalesOrderNo = SelectedTransfer.SalesOrderNumber;

                                    if (IsStockTransfer == true)
                                    {
                                        // The picked quantity on the transfer is raised only in
                                        // scan-to-transfer mode and only when the sales order
                                        // still has this product. Status then shows order, product
                                        // and whole quantity, for example "(SO100 | ABC | 3)"; a
                                        // quantity of 2.7 shows as 2.
                                        if (DBSQLSMSOrder.OrderExists(strSalesOrderNo, objProductBarcodeEntity.ProductCode) == true)
                                        {
                                            DBSQLTransfer.UpdateTransferPickedQty(scConnection, guidTransferID, objProductBarcodeEntity.ProductQty);
                                            Status = "(" + SelectedTransfer.SalesOrderNumber + " | " + SelectedTransfer.ProductCode + " | " + ((int)objProductBarcodeEntity.ProductQty).ToString() + ")";
                                        }
                                    }

                                    SelectedTransfer = null;
                                }

                                // In IsCyreBex mode, the current note is written back onto the
                                // whole batch on every receive.
                                DBSQLStockTransfer.UpdateNote(scConnection, m_guidGroupingID, StockTransferNote);
                            }

                            // Same reload rule as the dispatch branch, with the destination ID and
                            // the sales order number added.
                            if (m_blnIsReloadScreen == true)
                            {
                                if (DBSQLStockTransfer.Insert(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationID, 0, "RECEIVED", m_guidGroupingID, PreviousLocation, guidTransferID, StockTransferNote, strSalesOrderNo) < 1)
                                {
                                    throw new AlertException("Unable to insert Stock Transfer!");
                                }
                            }
                            else
                            {
                                StockTransfer objStockTransfer = DBSQLStockTransfer.InsertReturn(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationID, 0, "RECEIVED", m_guidGroupingID, PreviousLocation, guidTransferID, objProductBarcodeEntity, StockTransferNote, strSalesOrderNo);

                                if (objStockTransfer == null)
                                {
                                    throw new AlertException("Unable to insert Stock Transfer!");
                                }

                                StockTransferList.Insert(0, objStockTransfer);
                            }

                            if (IsTransactionAdditional == true)
                            {
                                if (DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, m_intPalletLocationID, DateTime.Now, DateTime.Now) < 1)
                                {
                                    throw new AlertException("Unable to insert TransactionAdditional row!");
                                }
                            }

                            // Same pallet membership prompt as the dispatch branch.
                            long lngPalletNo = DBSQLStockTransfer.CheckIfPallet(scConnection, lngTransactionID);

                            if (lngPalletNo > -1)
                            {
                                bool blnYesConfirmed = await Alert("Pallet", "Carton (" + lngTransactionID.ToString() + ") is part of a Pallet (" + lngPalletNo.ToString() + "), Do you wish to remove from pallet?", "Yes", "No");

                                if (blnYesConfirmed == true)
                                {
                                    DBSQLPalletDetail.DeletePalletDetailFull(scConnection, lngPalletNo, lngTransactionID);

                                    string strDescription = "R " + lngPalletNo.ToString() + " " + DateTime.Now.ToString("yyyy-MM-dd");
                                    DBSQLTransaction.AppendTransactionNote(scConnection, lngTransactionID, strDescription);
                                }
                            }

                            if (AppSettings.Instance.UnSellOnStockTransfer == true)
                            {
                                DBSQLStockTransfer.UnSellTransferBySerial(scConnection, lngTransactionID);
                            }

                            EmitSuccess();
                        }
                        else
                        {
                            throw new AlertException("Serial No (" + lngTransactionID.ToString() + ") has already been scanned!");
                        }
                    }
                }

                // Pallet moves are always followed by a reload, because TransferPallet
                // bulk-inserts many rows and adds none to the list itself.
                if (m_blnIsReloadScreen == true || objProductBarcodeEntity.IsPallet == true)
                {
                    LoadStockTransferList(scConnection);
                }
                else
                {
                    Totals();
                }

                // In IsCyreBex mode the destination control is locked while the batch has rows, so
                // one batch keeps one destination.
                if (IsCyreBex == true)
                {
                    SetDestinationLockUnlock();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
        }
        
        /// <summary>
        /// Moves every unsold carton on a pallet with a few bulk statements instead of one call per
        /// carton. It first rejects a pallet already moved with this transfer type (unless multiple
        /// transfers are allowed), then builds one in-memory row per carton, then runs the bulk
        /// updates and the insert. Errors are reported through ManageExceptions and not rethrown.
        /// </summary>
        private async Task TransferPallet(SqlConnection scConnection, long lngPalletID, long lngStocktakeLocationID, long lngPalletLocationID, long lngTransactionStateID, string strStockTransferType, Guid gGroupingID)
        {
            try
            {
                // Remembers the pallet so that SavePallet can write ex-storage dates for it
                // afterwards.
                PalletID = lngPalletID.ToString();

                string strProductCode = string.Empty;
                long lngTransactionID = -1;
                long lngPreviousLocationID = -1;

                string strSQL = "";

                // Each DataTable is named after the table it is sent to, and its columns carry
                // that table's column names.
                DataTable dtPallet = new DataTable("Pallet");
                dtPallet.Columns.Add("fldPalletID", typeof(long));
                dtPallet.Columns.Add("fldPalletLocationID", typeof(long));

                DataTable dtTransaction = new DataTable("TRANSACTION");
                dtTransaction.Columns.Add("fldTransactionID", typeof(long));
                dtTransaction.Columns.Add("fldTransactionStateID", typeof(long));

                DataTable dtTransactionAdditional = new DataTable("TransactionAdditional");
                dtTransactionAdditional.Columns.Add("fldTransactionID", typeof(long));
                dtTransactionAdditional.Columns.Add("fldPreviousLocationID", typeof(long));
                dtTransactionAdditional.Columns.Add("fldPalletLocationID", typeof(long));
                dtTransactionAdditional.Columns.Add("ModifiedDateTime", typeof(DateTime));
                dtTransactionAdditional.Columns.Add("fldOperatorCode", typeof(int));

                DataTable dtStockTransfer = new DataTable("StockTransfer");
                dtStockTransfer.Columns.Add("StockTransferID", typeof(Guid));
                dtStockTransfer.Columns.Add("StockTransferDate", typeof(DateTime));
                dtStockTransfer.Columns.Add("fldTransactionID", typeof(long));
                dtStockTransfer.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtStockTransfer.Columns.Add("StockTransferType", typeof(string));
                dtStockTransfer.Columns.Add("PalletID", typeof(long));
                dtStockTransfer.Columns.Add("GroupingID", typeof(Guid));
                dtStockTransfer.Columns.Add("FromPalletLocationID", typeof(long));

                // Unless AllowMultipleStockTransfers is on, a pallet can be moved only once per
                // transfer type.
                if (AppSettings.Instance.AllowMultipleStockTransfers == false)
                {
                    bool blnPalletScan = DBSQLStockTransfer.CheckPalletScanned(scConnection, lngPalletID, strStockTransferType);

                    if (blnPalletScan == true)
                    {
                        throw new AlertException("Pallet (" + lngPalletID.ToString() + ") has already been transfered!");
                    }
                }

                // Parameterised query for the pallet's cartons. Cartons already marked sold on the
                // pallet are skipped, and because of the inner join, cartons with no
                // TransactionAdditional row are skipped too.
                strSQL = "SELECT t.[fldTransactionID], t.[fldProductCode], ta.[fldPalletLocationID] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0;";
                SqlParameter[] ssqlParams = new SqlParameter[1];
                ssqlParams[0] = new SqlParameter("@PalletID", lngPalletID);
                DataTable dtCartons = SQLHelper.GetDataTable(scConnection, strSQL, ssqlParams);

                // A pallet with no qualifying cartons is refused before any table is touched.
                if (dtCartons.Rows.Count == 0)
                {
                    throw new AlertException(string.Format("Pallet ID ({0}) has no valid cartons available. Either they are sold or removed!", lngPalletID));
                }

                foreach (DataRow drRow in dtCartons.Rows)
                {
                    strProductCode = drRow["fldProductCode"].ToString();
                    lngTransactionID = Converters.ConvertToLong(drRow["fldTransactionID"].ToString());
                    // Each carton's current location is recorded as its previous location and as
                    // the FromPalletLocationID of its StockTransfer row.
                    lngPreviousLocationID = Converters.ConvertToLong(drRow["fldPalletLocationID"].ToString());

                    DataRow drNewTransaction = dtTransaction.NewRow();
                    drNewTransaction["fldTransactionID"] = lngTransactionID;
                    drNewTransaction["fldTransactionStateID"] = lngTransactionStateID;
                    dtTransaction.Rows.Add(drNewTransaction);

                    DataRow drNewTransactionAdditional = dtTransactionAdditional.NewRow();
                    drNewTransactionAdditional["fldTransactionID"] = lngTransactionID;
                    drNewTransactionAdditional["fldPreviousLocationID"] = lngPreviousLocationID;
                    drNewTransactionAdditional["fldPalletLocationID"] = lngPalletLocationID;
                    drNewTransactionAdditional["ModifiedDateTime"] = DateTime.Now;
                    drNewTransactionAdditional["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                    dtTransactionAdditional.Rows.Add(drNewTransactionAdditional);

                    // StockTransferID is left unset here. The table returned by the bulk insert is
                    // read for the IDs further down.
                    DataRow drNewStockTransfer = dtStockTransfer.NewRow();
                    drNewStockTransfer["StockTransferDate"] = DateTime.Now;
                    drNewStockTransfer["fldTransactionID"] = lngTransactionID;
                    drNewStockTransfer["fldStockTakeLocationID"] = lngStocktakeLocationID;
                    drNewStockTransfer["StockTransferType"] = strStockTransferType;
                    drNewStockTransfer["PalletID"] = lngPalletID;
                    drNewStockTransfer["GroupingID"] = gGroupingID;
                    drNewStockTransfer["FromPalletLocationID"] = lngPreviousLocationID;
                    dtStockTransfer.Rows.Add(drNewStockTransfer);
                }

                // A single Pallet row moves the pallet itself to the new location.
                DataRow drPallet = dtPallet.NewRow();
                drPallet["fldPalletID"] = lngPalletID;
                drPallet["fldPalletLocationID"] = lngPalletLocationID;
                dtPallet.Rows.Add(drPallet);

                // Pallet, carton states and carton locations are updated before the StockTransfer
                // history rows are inserted.
                SqlBulkOperations.BulkUpdate(scConnection, "Pallet", new string[] { "fldPalletID" }, dtPallet);
                SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, dtTransaction);
                SqlBulkOperations.BulkUpdate(scConnection, "TransactionAdditional", new string[] { "fldTransactionID" }, dtTransactionAdditional);
                DataTable dtInserted = SqlBulkOperations.BulkInsert(scConnection, "StockTransfer", new string[] { "StockTransferID" }, new string[] { "StockTransferID" }, dtStockTransfer, false);

                // The IDs of the inserted rows are collected so that the unsell step works on
                // exactly the rows inserted by this call.
                if (AppSettings.Instance.UnSellOnStockTransfer == true)
                {
                    List<Guid> lstStockTransferIDs = new List<Guid>();

                    foreach (DataRow drInserted in dtInserted.Rows)
                    {
                        lstStockTransferIDs.Add(Guid.Parse(drInserted["StockTransferID"].ToString()));
                    }

                    DBSQLStockTransfer.UnSellTransferByIDs(scConnection, lstStockTransferIDs);
                }

                EmitSuccess();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet transfer!");
            }
        }

        /// <summary>
        /// Sets up a fresh session on one connection: a new batch GUID, the pallet breakdown mode,
        /// the direction, the transit IDs (creating them if missing) and the initial list. It
        /// expects SetConfigsAsync to have run first, because SetDispatchReceive reads
        /// StockTransferReceiveOnly.
        /// </summary>
        private async Task StockTransferLoad()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    try
                    {
                        scConnection.Open();

                        #region Grouping Id, Stock Transfer Date & Pallet Breakdown
                        SetGroupID(DateTime.Now, Guid.NewGuid());
                        // SetPalletBreakdown runs before SetDispatchReceive, so a "NONE" that
                        // SetDispatchReceive writes to AppSettings is picked up by the next
                        // SetPalletBreakdown call, not by this one.
                        SetPalletBreakdown();
                        SetDispatchReceive();
                        #endregion

                        #region Transit
                        // GetID returns -1 when the state does not exist, and the state is then
                        // created.
                        m_intTransitID = DBSQLTransactionState.GetID(scConnection, "Transit");

                        if (m_intTransitID == -1)
                        {
                            m_intTransitID = DBSQLTransactionState.Insert(scConnection, "Transit", true);
                        }
                        #endregion

                        #region Pallet Transit
                        // Uses the same "Transit" state name as above, so both IDs normally hold
                        // the same value.
                        m_intPalletTransitID = DBSQLTransactionState.GetID(scConnection, "Transit");

                        if (m_intPalletTransitID == -1)
                        {
                            m_intPalletTransitID = DBSQLTransactionState.Insert(scConnection, "Transit", true);
                        }
                        #endregion

                        #region Pallet Location Transit
                        // Pallet locations are a separate table from transaction states, so
                        // "Transit" is looked up and created there as well.
                        m_intPalletLocationTransitID = DBSQLPalletLocation.GetID(scConnection, "Transit");

                        if (m_intPalletLocationTransitID == -1)
                        {
                            m_intPalletLocationTransitID = DBSQLPalletLocation.Insert(scConnection, "Transit", true);
                        }
                        #endregion

                        #region Load StockTransfer - Default Screen Load
                        LoadStockTransferList(scConnection);
                        #endregion
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Loading stock transfer list has failed!");
            }
        }

        /// <summary>
        /// Replaces the list with the rows of the current batch, filtered by direction and date.
        /// The query also returns the carton, quantity and weight totals through ref parameters.
        /// The per-transaction query is used when NonTraceablePerTransaction is on.
        /// </summary>
        private void LoadStockTransferList(SqlConnection scConnection)
        {
            int intTotalCarton = 0;
            int intTotalQuantity = 0;
            decimal decTotalWeight = 0;

            if (AppSettings.Instance.NonTraceablePerTransaction == true)
            {
                StockTransferList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetStockTransfersPerTransaction(scConnection, m_guidGroupingID, IsRecieve, SelectedStockTransferDate, ref intTotalCarton, ref intTotalQuantity, ref decTotalWeight));
            }
            else
            {
                StockTransferList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetStockTransfers(scConnection, m_guidGroupingID, IsRecieve, SelectedStockTransferDate, ref intTotalCarton, ref intTotalQuantity, ref decTotalWeight));
            }

            TotalCarton = intTotalCarton;
            TotalQuantity = intTotalQuantity;
            TotalWeight = decTotalWeight;
        }

        /// <summary>
        /// Local alternative to a reload. For example, two rows with quantities 3 and 5 and weights
        /// 1.2 and 2.0 give 2 cartons, a quantity of 8 and a weight of 3.2. With an empty list the
        /// totals are left as they are.
        /// </summary>
        private void Totals()
        {
            if (StockTransferList.Count > 0)
            {
                TotalCarton = StockTransferList.Count;
                TotalQuantity = StockTransferList.Sum(s => s.StockTransferQuantity);
                TotalWeight = StockTransferList.Sum(s => s.StockTransferWeight);
            }
        }

        /// <summary>
        /// Chooses the starting direction. IsVisionCustom and receive-only setups are forced into
        /// receive with pallet breakdown off, and write "NONE" to the shared PalletBreakDownMethod.
        /// Otherwise DefaultStockTransfer decides, compared without regard to case.
        /// </summary>
        private void SetDispatchReceive()
        {
            if (IsVisionCustom == true)
            {
                DispatchRecieveText = "Dispatch";
                DispatchRecieveColour = Color.FromHex("#2196F3");
                DispatchRecieveTextColour = Color.White;
                IsRecieve = true;
                AppSettings.Instance.PalletBreakDownMethod = "NONE";
                IsPalletBreakdown = false;
            }
            else
            {
                if (StockTransferReceiveOnly == true)
                {
                    DispatchRecieveText = "Dispatch";
                    DispatchRecieveColour = Color.FromHex("#2196F3");
                    DispatchRecieveTextColour = Color.White;
                    IsRecieve = true;
                    AppSettings.Instance.PalletBreakDownMethod = "NONE";
                    IsPalletBreakdown = false;
                }
                else
                {
                    // Any value other than "DISPATCH" starts the page in receive mode, including
                    // an empty setting.
                    if (AppSettings.Instance.DefaultStockTransfer.ToUpper() == "DISPATCH")
                    {
                        DispatchRecieveText = "Dispatch";
                        DispatchRecieveColour = Color.Aqua;
                        DispatchRecieveTextColour = Color.Black;
                        IsRecieve = false;

                        if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            IsPalletBreakdown = false;
                        }
                        else
                        {
                            IsPalletBreakdown = false;
                        }
                    }
                    else
                    {
                        DispatchRecieveText = "Received";
                        DispatchRecieveColour = Color.FromHex("#2196F3");
                        DispatchRecieveTextColour = Color.White;
                        IsRecieve = true;

                        if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                        {
                            IsPalletBreakdown = false;
                        }
                        else
                        {
                            IsPalletBreakdown = true;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Toggles between dispatch and receive. Pallet breakdown is enabled only when receiving
        /// and when the customisation is not GALNETRA.
        /// </summary>
        private void ChangeDispatchReceive()
        {
            // Switches direction. Callers run Clear right after, so the new direction starts on a
            // new batch GUID.
            if (IsRecieve == true)
            {
                DispatchRecieveText = "Dispatch";
                DispatchRecieveColour = Color.Aqua;
                DispatchRecieveTextColour = Color.Black;
                IsRecieve = false;

                if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    IsPalletBreakdown = false;
                }
                else
                {
                    IsPalletBreakdown = false;
                }
            }
            else
            {
                DispatchRecieveText = "Receive";
                DispatchRecieveColour = Color.FromHex("#2196F3");
                DispatchRecieveTextColour = Color.White;
                IsRecieve = true;

                if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    IsPalletBreakdown = false;
                }
                else
                {
                    IsPalletBreakdown = true;
                }
            }
        }

        /// <summary>
        /// Maps the AppSettings string to the internal mode, label and colour. The comparison is
        /// exact, so a value not in upper case, or any other value, leaves the previous mode and
        /// label unchanged.
        /// </summary>
        private void SetPalletBreakdown()
        {
            if (AppSettings.Instance.PalletBreakDownMethod == "MIX")
            {
                PalletBreakdownText = "Pallet Breakdown For Mix Only";
                m_PalletBreakdown = _PalletBreakDown.MixOnly;
                PalletBreakdownColour = Color.Beige;

            }
            else
            {
                if (AppSettings.Instance.PalletBreakDownMethod == "NONE")
                {
                    PalletBreakdownText = "Pallet Breakdown None";
                    m_PalletBreakdown = _PalletBreakDown.None;
                    PalletBreakdownColour = Color.Aqua;
                }
                else
                {
                    if (AppSettings.Instance.PalletBreakDownMethod == "ALL")
                    {
                        PalletBreakdownText = "Pallet Breakdown All";
                        m_PalletBreakdown = _PalletBreakDown.All;
                        PalletBreakdownColour = Color.FromHex("#2196F3");
                    }
                }
            }
        }

        /// <summary>
        /// Cycles All, MixOnly, None and back to All, and stores the new string in AppSettings, so
        /// the choice persists for later SetPalletBreakdown calls.
        /// </summary>
        private void ChangePalletBreakdown()
        {
            if (m_PalletBreakdown == _PalletBreakDown.All)
            {
                PalletBreakdownText = "Pallet Breakdown For Mix Only";
                m_PalletBreakdown = _PalletBreakDown.MixOnly;
                PalletBreakdownColour = Color.Beige;
                AppSettings.Instance.PalletBreakDownMethod = "MIX";
            }
            else
            {
                if (m_PalletBreakdown == _PalletBreakDown.MixOnly)
                {
                    PalletBreakdownText = "Pallet Breakdown None";
                    m_PalletBreakdown = _PalletBreakDown.None;
                    PalletBreakdownColour = Color.Aqua;
                    AppSettings.Instance.PalletBreakDownMethod = "NONE";
                }
                else
                {
                    if (m_PalletBreakdown == _PalletBreakDown.None)
                    {
                        PalletBreakdownText = "Pallet Breakdown All";
                        m_PalletBreakdown = _PalletBreakDown.All;
                        PalletBreakdownColour = Color.FromHex("#2196F3");
                        AppSettings.Instance.PalletBreakDownMethod = "ALL";
                    }
                }
            }
        }

        /// <summary>
        /// Each key is read from the local config store. If it is missing, a default Config is
        /// built, inserted into the SQL Server config table, and its default value is used locally
        /// whether or not the insert worked. The first five failed inserts only show an error. The
        /// last two throw, which ends the method, so a failure on CartonCountIncrementEACH leaves
        /// the reload setting at its default of true.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            try
            {
                Config ConfigPalletMix = App.Database.GetConfig("DefaultPalletMixProductCode");

                if (ConfigPalletMix == null)
                {
                    ConfigPalletMix = new Config()
                    {
                        ConfigKey = "DefaultPalletMixProductCode",
                        ConfigValue = "PALLET-MIX",
                        ConfigDescription = "Pallet Build - Default pallet mix description"
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, ConfigPalletMix) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                // Either the stored value or, on first run, the "PALLET-MIX" default just created.
                m_strDefaultPalletMix = ConfigPalletMix.ConfigValue;

                Config cStockTransferReceiveOnly = App.Database.GetConfig("StockTransferReceiveOnly");

                if (cStockTransferReceiveOnly == null)
                {
                    cStockTransferReceiveOnly = new Config()
                    {
                        ConfigKey = "StockTransferReceiveOnly",
                        ConfigValue = "FALSE",
                        ConfigDescription = "StockTransferReceiveOnly - Sets if only receive for Stock Transfer."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, cStockTransferReceiveOnly) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                // ConvertToBoolean receives both "FALSE" and "False" defaults in this method, so
                // the conversion has to ignore case.
                StockTransferReceiveOnly = Converters.ConvertToBoolean(cStockTransferReceiveOnly.ConfigValue);

                // DefaultCustomerCustomization gets no default. If it is missing,
                // m_strDefaultCustomerCustomization stays "".
                Config objConfig = App.Database.GetConfig("DefaultCustomerCustomization");

                if (objConfig != null)
                {
                    m_strDefaultCustomerCustomization = objConfig.ConfigValue;
                }

                objConfig = App.Database.GetConfig("StockTransferPrintLabel");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "StockTransferPrintLabel",
                        ConfigValue = "False",
                        ConfigDescription = "PCS Mobile - Enable Stock Transfer Printing Label"
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                StockTransferPrintLabel = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("StockTransferPalletExStorage");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "StockTransferPalletExStorage",
                        ConfigValue = "False",
                        ConfigDescription = "PCS Mobile - Allows setting Ex Storage to a pallet during stock transfer"
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                IsSetExStorage = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("PCSMobileSalesOrderTransferAutomatic");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "PCSMobileSalesOrderTransferAutomatic",
                        ConfigValue = "False",
                        ConfigDescription = "PCS Mobile - Stock Transfer - Sales order transfer automatic."
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                m_blnSalesOrderTransferAutomatic = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("CartonCountIncrementEACH");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "CartonCountIncrementEACH",
                        ConfigValue = "FALSE",
                        ConfigDescription = "CartonCountIncrementEACH: increment carton count on each."
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }

                m_blnCartonCountIncrement = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("PCSMobileStockTransferReloadScreen");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "PCSMobileStockTransferReloadScreen",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCSMobileStockTransferReloadScreen: reload screen after each scan."
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }

                // Controls whether each scan re-queries the list or updates it locally. See
                // m_blnIsReloadScreen.
                m_blnIsReloadScreen = Converters.ConvertToBoolean(objConfig.ConfigValue);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "PCS Mobile Configurations failed to load");
            }
        }

        /// <summary>
        /// A batch is identified by the date and GUID pair. Both are replaced together so later
        /// queries see a consistent batch.
        /// </summary>
        private void SetGroupID(DateTime dteStockTransferDate, Guid guidGroupingID)
        {
            SelectedStockTransferDate = dteStockTransferDate;
            m_guidGroupingID = guidGroupingID;
        }

        /// <summary>
        /// Empties the screen and starts a new batch GUID dated now. It does not touch the
        /// database, so completion has to happen before this.
        /// </summary>
        private void Clear()
        {
            StockTransferList.Clear();
            TotalCarton = 0;
            TotalQuantity = 0;
            TotalWeight = 0;
            StockTransferNote = string.Empty;
            SetGroupID(DateTime.Now, Guid.NewGuid());
            Status = string.Empty;
        }

        #region Lookup
        private void Lookup()
        {
            // Open Popup Serial No
            ShowPopup(PopUpForm.PopupSerialNo);
        }
        #endregion

        #region Complete
        /// <summary>
        /// Closes the current batch. The TransactionIDs of the listed rows are sent as strings to
        /// complete the StockTransfer rows and, if the table exists, the TransactionAdditional
        /// rows. It then queues the label and manifest print jobs when enabled. An empty list does
        /// nothing. Failures are reported, and the note is cleared either way.
        /// </summary>
        private async Task Complete()
        {
            await ScreenLoading("Completing...");

            try
            {
                List<string> lstSerials = new List<string>();

                foreach (StockTransfer objStockTransfer in StockTransferList)
                {
                    lstSerials.Add(objStockTransfer.TransactionID.ToString());
                }

                if (lstSerials.Count > 0)
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        try
                        {
                            DBSQLStockTransfer.Complete(scConnection, lstSerials);

                            if (IsTransactionAdditional == true)
                            {
                                DBSQLTransactionAdditional.Complete(scConnection, lstSerials);
                            }

                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }

                    if (StockTransferPrintLabel == true)
                    {
                        if (IsStockTransfer == true)
                        {
                            // Prints only for transfers into a transit destination, matched
                            // case-insensitively. For example, "Location:\n(IN TRANSIT)"
                            // qualifies.
                            if (LocationText.ToUpper().Contains("TRANSIT") == true)
                            {
                                if (AppSettings.Instance.MobilePrintingAvailable == true)
                                {
                                    // Both jobs are keyed by the batch GUID, so the printer side
                                    // can find every row of this batch.
                                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, m_guidGroupingID.ToString(), "StockTransfer", 1) < 0)
                                    {
                                        throw new AlertException("SQL Error: Unable to insert mobile printer job for stock transfer!");
                                    }

                                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileReportPrinterID, m_guidGroupingID.ToString(), "BatchTransferManifest", 1) < 0)
                                    {
                                        throw new AlertException("SQL Error: Unable to insert mobile printer job for stock transfer!");
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to complete stock transfer!");
            }
            finally
            {
                ScreenFinished();

                StockTransferNote = "";
            }
        }

        /// <summary>
        /// Bound to CompleteCommand. It completes the batch, unlocks the destination in IsCyreBex
        /// mode, starts a new batch with Clear, closes the popup, and then confirms with the page
        /// title, for example "Stock Receive Complete!".
        /// </summary>
        private async void FullComplete()
        {
            try
            {
                await Complete();

                if (IsCyreBex == true)
                {
                    UnlockDestination();
                }
                Clear();
                IsPopup = false;

                string strCompleteType = Title + " Complete!";
                await Alert("Complete", strCompleteType, "Ok");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to fully complete stock transfer!");
            }
        }
        #endregion

        #region Serial
        private void OpenSerialPopup()
        {
            // Open Popup Serial No
            ShowPopup(PopUpForm.PopupSerialNo);
        }
        #endregion

        #region Non-Traceable
        /// <summary>
        /// Handles OK in the quantity popup. IsCyreBex first tries to match open transfer orders.
        /// Otherwise the quantity is moved either as existing per-transaction stock or as one new
        /// pooled transaction.
        /// </summary>
        private async void NonTraceableQty()
        {
            try
            {
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();

                if (CurrentBarcode != null)
                {
                    if (IsCyreBex == true)
                    {
                        await CheckForCustomerOrderTransfer(CurrentBarcode);
                    }
                    else
                    {
                        if (AppSettings.Instance.NonTraceablePerTransaction == true)
                        {
                            // Non-Traceable per pallet id/carton id

                            await ProcessNonTraceablePerTransaction(CurrentBarcode, EANQty);
                        }
                        else
                        {
                            await ProcessNonTraceable(CurrentBarcode, EANQty);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Non-Traceable barcode processed incorrectly!");
            }
            finally
            {
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region Item Lookup
        private async Task ProcessProduct(string strProductCode)
        {
            try
            {
                // An empty symbology is passed because a product code typed or looked up is not a
                // real scan.
                CurrentBarcode = BarcodeHelper.ParseBarcode(strProductCode, "");

                if (CurrentBarcode != null)
                {
                    // Only non-traceable products can be handled by code alone. Traceable ones
                    // need a serial.
                    if (CurrentBarcode.ProductTraceble == true)
                    {
                        throw new AlertException("Product (" + CurrentBarcode.ProductCode + ") is traceable, requires a serial number!");
                    }
                    else
                    {
                        ShowPopup(PopUpForm.PopupProductQty);
                    }
                }
                else
                {
                    throw new AlertException("Invalid Product Code.");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing product code!");
            }
            finally
            {
                // Cleared on every exit, so a later Traceable call cannot act on this product.
                m_pSelectedProduct = null;
            }
        }
        #endregion

        #region Select Stock Transfer
        /// <summary>
        /// IsCyreBex lists either completed batches, for reprint, or incomplete batches, restricted
        /// to the given locations. Other setups list all batches in the date range.
        /// </summary>
        private void GetStockTranferDateList(SqlConnection scConnection)
        {
            if (IsCyreBex == true)
            {
                if (IsReprintStockTransfer == true)
                {
                    StockTransferDateList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetCompleteStockTransferDateByDate(scConnection, StockTransferDate, StockTransferEndDate, IsRecieve, PalletLocationList));
                }
                else
                {
                    StockTransferDateList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetIncompleteStockTransferDateByDate(scConnection, StockTransferDate, StockTransferEndDate, IsRecieve, PalletLocationList));
                }
            }
            else
            {
                StockTransferDateList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetStockTransferDate(scConnection, StockTransferDate, StockTransferEndDate, IsRecieve));
            }
        }

        /// <summary>
        /// Queues one copy of a label. It does nothing unless both mobile printing and a mobile
        /// printer are available. A result below 1 is treated as a failed job.
        /// </summary>
        private async void PrintLabel(string strID, string strLabelName)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable == true && AppSettings.Instance.MobilePrinterAvailable == true)
                {
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, strID, strLabelName, 1) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }

        /// <summary>
        /// Same as the one-copy overload, with the copy count passed on.
        /// </summary>
        private async void PrintLabel(string strID, string strLabelName, int intCopies)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable == true && AppSettings.Instance.MobilePrinterAvailable == true)
                {
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, strID, strLabelName, intCopies) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }
        #endregion

        #region Locking
        /// <summary>
        /// Takes the destination from the first row of the loaded batch, matching its description
        /// case-insensitively, and disables changing it. LocationText gets the bare description. An
        /// empty list, or no match, leaves the destination as it was.
        /// </summary>
        private void LockDestination()
        {
            if (StockTransferList.Count > 0)
            {
                IsDestinationEnabled = false;

                SelectedPalletLocation = PalletLocationList.FirstOrDefault(p => p.StockTakeLocationDescription.ToUpper() == StockTransferList[0].StocktakeLocation.ToUpper());

                if (SelectedPalletLocation != null)
                {
                    m_intPalletLocationID = (int)SelectedPalletLocation.StockTakeLocationID;
                    LocationText = SelectedPalletLocation.StockTakeLocationDescription;
                }
            }
        }

        /// <summary>
        /// Re-enables the destination picker. FullComplete and NewStockTransfer call it before
        /// starting a new IsCyreBex batch.
        /// </summary>
        private void UnlockDestination()
        {
            IsDestinationEnabled = true;
        }

        /// <summary>
        /// In IsCyreBex mode the destination is locked exactly while the batch has rows, so
        /// deleting the last row frees it again.
        /// </summary>
        private void SetDestinationLockUnlock()
        {
            if (StockTransferList.Count > 0)
            {
                IsDestinationEnabled = false;
            }
            else
            {
                IsDestinationEnabled = true;
            }
        }
        #endregion

        #region NonTraceable and Traceable
        /// <summary>
        /// Picks a non-traceable quantity against a customer order. It uses two connections: SMS
        /// for the order and PCS for stock. A missing product throws, while a missing order,
        /// missing order line or refused pick returns without a message. When the quantity exceeds
        /// stock at the From location, the pick is forced without asking.
        /// </summary>
        public async Task ProcessOrderNonTraceable(ProductBarcodeEntity pbeBarcode, string strOrderNo, long lngFromLocationID, int intQty)
        {
            using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
            {
                await scConnectionSMS.OpenAsync();

                using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnectionPCS.OpenAsync();

                    // The loading state starts only after both connections are open, so a failure
                    // to open either one never reaches ScreenFinished in the finally.
                    await ScreenLoading("Loading...");

                    try
                    {
                        #region Products
                        Product product = App.Database.GetProduct(pbeBarcode.ProductCode);

                        if (product == null)
                        {
                            throw new AlertException("The Product could not be found, Please download data if needed.");
                        }

                        decimal decProductWeight = 0;
                        if (product.ProductWeightBase.HasValue == true)
                        {
                            decProductWeight = Convert.ToDecimal(product.ProductWeightBase.Value);
                        }

                        #endregion

                        #region Order & Order Detail
                        SMSOrder objOrderInfo = DBSQLSMSOrder.GetPickOrder(scConnectionSMS, strOrderNo);

                        if (objOrderInfo == null)
                        {
                            return;
                        }

                        SMSOrderDetail objOrderDetail = DBSQLSMSOrderDetail.GetPickOrderDetailByID(scConnectionSMS, objOrderInfo.OrderID, pbeBarcode.ProductCode);

                        if (objOrderDetail == null)
                        {
                            return;
                        }
                        #endregion  

                        // Weight: if the barcode has none, the fixed weight times the quantity is
                        // used. For example, a fixed weight of 2.5 and a quantity of 4 give 10.
                        // Melrelin always records 0.
                        pbeBarcode.ProductQty = intQty;

                        // The weight comes from the fixed weight per unit times the quantity, only
                        // when the barcode has no positive weight.
                        if (IsMelrelin == false)
                        {
                            if (pbeBarcode.ProductWeight <= 0)
                            {
                                if (product.ProductFixWeight.HasValue == true)
                                {
                                    pbeBarcode.ProductWeight = product.ProductFixWeight.Value * pbeBarcode.ProductQty;
                                }
                            }
                        }
                        else
                        {
                            pbeBarcode.ProductWeight = 0;
                        }

                        bool blnOverride = false;
                        // Stock of this product at the given From location. For example, stock 3
                        // and quantity 5 set the override flag, so PickCarton is asked to pick
                        // despite the shortfall.
                        int intCurrentStock = NonTraceable.GetCurrentStock(scConnectionPCS, pbeBarcode.ProductCode, lngFromLocationID);

                        if (intQty > intCurrentStock)
                        {
                            blnOverride = true;
                        }

                        // A false result from PickCarton ends the pick quietly, before the order
                        // line is saved.
                        if (NonTraceable.PickCarton(scConnectionPCS, pbeBarcode, objOrderInfo, objOrderDetail, lngFromLocationID, blnOverride) == false)
                        {
                            return;
                        }

                        // The line and the order's carton counts are saved only after the pick
                        // succeeded.
                        if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, objOrderDetail) < 1)
                        {
                            throw new AlertException("Unable to update Order Detail row!");
                        }

                        if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, objOrderInfo) < 1)
                        {
                            throw new AlertException("Unable to update carton counts!");
                        }

                        #region Order & Order Detail
                        objOrderInfo = null;
                        objOrderDetail = null;
                        #endregion

                        #region Barcode

                        CurrentBarcode = null;

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!");
                    }
                    finally
                    {
                        scConnectionPCS.Close();
                        scConnectionSMS.Close();
                        ScreenFinished();
                    }
                }
            }
        }

        /// <summary>
        /// Picks one traceable carton onto a customer order. It warns on a short use-by date, loads
        /// the order and its line, raises quantity and weight, adds the serial to the line note,
        /// marks the carton sold to the customer, and saves the carton counts. A missing order or
        /// line returns without a message.
        /// </summary>
        private async Task ProcessOrderProductAsync(ProductBarcodeEntity barcodeEntity, string strOrderNo, long TransactionID)
        {
            using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
            {
                await scConnectionSMS.OpenAsync();

                using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnectionPCS.OpenAsync();

                    try
                    {
                        await ScreenLoading("Please wait");

                        string strProductCode = barcodeEntity.ProductCode;
                        string strFullBarcode = barcodeEntity.FullBarcode;
                        long lngSerialNo = Converters.ConvertToLong(barcodeEntity.ProductSerialNo);
                        decimal decProductWeight = barcodeEntity.ProductWeight;
                        decimal decProductQty = barcodeEntity.Pieces;
                        // The use-by date is read only when warning days apply. A missing date is
                        // then reported by the catch.
                        DateTime? dteUsebyDate = barcodeEntity.UseBy;
                        int intDefaultPickQty = 1;
                        Product prodProductInfo = App.Database.GetProduct(barcodeEntity.ProductCode);

                        // Warning days for the product. A value of 0 or less skips the use-by
                        // check below.
                        int intExpiryOffset = prodProductInfo.ProductWarningDays;

                        decimal ProductWeightBase = 0;
                        if (barcodeEntity.ProductWeightBase.HasValue == true)
                        {
                            ProductWeightBase = Convert.ToDecimal(barcodeEntity.ProductWeightBase.Value);
                        }

                        DateTime dteToday = DateTime.Now;
                        DateTime dteProductPackedDate = dteToday;

                        if (barcodeEntity.PackedDate.HasValue == true)
                        {
                            dteProductPackedDate = barcodeEntity.PackedDate.Value;
                        }
                        else
                        {
                            if (barcodeEntity.ProductionDate.HasValue == true)
                            {
                                dteProductPackedDate = barcodeEntity.ProductionDate.Value;
                            }
                        }

                        // Days left until use-by are compared with the warning days. For example,
                        // a use-by 3 days away with 5 warning days prompts; answering No stops the
                        // pick.
                        if (intExpiryOffset > 0)
                        {
                            System.TimeSpan ts = dteUsebyDate.Value - DateTime.Now;
                            if (ts.TotalDays < intExpiryOffset)
                            {
                                bool blnPickOrderAnyway = await YesNoError("WARNING : Carton Expiry Date", "Carton expiry date is less than permitted. Do you want to proceed?", "Yes", "No");

                                if (blnPickOrderAnyway == false)
                                {
                                    return;
                                }
                            }
                        }

                        #region Order/Order Detail
                        SMSOrder objOrderInfo = DBSQLSMSOrder.GetPickOrder(scConnectionSMS, strOrderNo);

                        if (objOrderInfo == null)
                        {
                            return;
                        }

                        SMSOrderDetail objOrderDetail = DBSQLSMSOrderDetail.GetPickOrderDetailByID(scConnectionSMS, objOrderInfo.OrderID, barcodeEntity.ProductCode);

                        if (objOrderDetail == null)
                        {
                            return;
                        }

                        string strCompanyName = "Order No: " + objOrderInfo.OrderID.ToString() + " / Customer: " + objOrderInfo.CompanyName;
                        string strCartonNote = objOrderInfo.CompanyName;
                        // The item type decides how many units one carton adds to the line.
                        string strItemType = ReturnItemType(objOrderDetail);

                        // PCS lines take the piece count from the barcode when it is above 1, and
                        // otherwise from the carton's transaction. For example, a barcode quantity
                        // of 6 adds 6, while a quantity of 1 adds the stored pieces.
                        if (strItemType == "PCS")
                        {
                            if (barcodeEntity.ProductQty > 1)
                            {
                                intDefaultPickQty = (int)barcodeEntity.ProductQty;
                            }
                            else
                            {
                                intDefaultPickQty = DBSQLSMSOrderDetail.TransactionPieces(scConnectionPCS, strProductCode, lngSerialNo);
                            }
                        }
                        else
                        {
                            intDefaultPickQty = 1;
                        }

                        objOrderDetail.OrderItemQuantity = objOrderDetail.OrderItemQuantity + intDefaultPickQty;
                        objOrderDetail.OrderItemWeight = objOrderDetail.OrderItemWeight + decProductWeight;

                        // Carton lines and weight lines always count a carton. PCS lines count one
                        // only when CartonCountIncrementEACH is on.
                        if (strItemType != "PCS" || m_blnCartonCountIncrement == true)
                        {
                            objOrderDetail.OrdersDetailCartonCount = objOrderDetail.OrdersDetailCartonCount + 1;
                            objOrderDetail.OrdersDetailCartonPicked = objOrderDetail.OrdersDetailCartonPicked + 1;

                            objOrderInfo.OrderCartonCount = objOrderInfo.OrderCartonCount + 1;
                        }

                        string strSerialNo = barcodeEntity.ProductSerialNo;

                        // A carton picked under a replacement code is noted with an "S" prefix, so
                        // serial 1234 is recorded as "S1234".
                        if (objOrderDetail.ProductReplacementCodes.Contains(strProductCode) == true)
                        {
                            strSerialNo = "S" + strSerialNo;
                        }

                        // The serial is added to the line note under the SERIAL NO: key. See
                        // AppendSerialNoteByKey.
                        objOrderDetail.OrderItemNote = AppendSerialNoteByKey("SERIAL NO:", objOrderDetail.OrderItemNote, strSerialNo);

                        objOrderDetail.Changed();
                        objOrderDetail.SetDescription();

                        DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, objOrderDetail);

                        // Marks the carton sold, stores the customer name and an order and
                        // customer note, and moves it to the sold state looked up in Init.
                        DBSQLTransaction.Update(scConnectionPCS, lngSerialNo, strProductCode,
                            new SqlParameter("@fldTransactionSold", true),
                            new SqlParameter("@fldTransactionCustomer", strCartonNote),
                            new SqlParameter("@fldTrasnactionNote", strCompanyName),
                            new SqlParameter("@fldTransactionStateID", m_lngSoldStateID)
                            );

                        DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, objOrderInfo);
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!");
                    }
                    finally
                    {
                        scConnectionPCS.Close();
                        scConnectionSMS.Close();
                        ScreenFinished();
                    }
                }
            }
        }

        /// <summary>
        /// Normalises an order item type. It upper-cases the type and maps kilo and carton
        /// spellings to "KG" and "CTN", returning early on those. Otherwise it applies the
        /// abbreviated type found by full or short text, normalises again, and turns any other type
        /// into "PCS" only for piece-dependent products. For example, "Kilo" gives "KG", and "BOX"
        /// with no mapping on a product that is not piece-dependent stays "BOX".
        /// </summary>
        private string ReturnItemType(SMSOrderDetail objOrderDetail)
        {
            string strType = objOrderDetail.OrderItemType.ToUpper();

            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
            }

            if (strType.Equals("CTN"))
            {
                return strType;
            }

            if (strType.Equals("KG"))
            {
                return strType;
            }

            // Matches either the full or the abbreviated string, both upper-cased, so the mapping
            // works whichever form the order used.
            xAbbreviatedType objxAbbreviatedType = m_lstAbbreviatedTypes.FirstOrDefault(c => c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);

            if (objxAbbreviatedType != null)
            {
                // A blank AbbreviatedType leaves the type unchanged instead of clearing it.
                if (string.IsNullOrWhiteSpace(objxAbbreviatedType.AbbreviatedType) == false)
                {
                    strType = objxAbbreviatedType.AbbreviatedType;
                }
            }

            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
                default:
                    if (objOrderDetail.ProductPiecesDependant == true)
                    {
                        strType = "PCS";
                    }
                    break;
            }

            return strType;
        }

        /// <summary>
        /// Adds a value under a key in a free-text note. If the key is present, the value is
        /// inserted right after the key and its following space. For example, "SERIAL NO: 111"
        /// gains "222, " at index 11 and becomes "SERIAL NO: 222, 111". If the key is absent,
        /// "Urgent" becomes "Urgent SERIAL NO: 222", and an empty note becomes "SERIAL NO: 222".
        /// </summary>
        private string AppendSerialNoteByKey(string strKey, string strOrderNote, string strValue)
        {
            string strNote = strOrderNote;
            int intIndex = strNote.IndexOf(strKey) + (strKey.Length + 1);

            if (strNote.Contains(strKey) == true)
            {
                return strNote.Insert(intIndex, strValue + ", ");
            }
            else
            {
                if (strNote.Length> 0)
                {
                    return strNote + " " + strKey + " " + strValue;
                }
                else
                {
                    return strNote + strKey + " " + strValue;
                }
            }
        }

        /// <summary>
        /// Spreads a picked quantity over the given transfer lines in list order. Each line whose
        /// sales order still has the product takes up to its QtyToTransfer, and whatever is left is
        /// transferred without a link. For example, 10 units over lines of 4 and 3 process 4, then
        /// 3, then 3 unlinked. Lines whose order no longer exists are skipped.
        /// </summary>
        private async Task ProcessTransfers(ProductBarcodeEntity pbeBarcode, List<Transfer> lstTransfers, decimal decPickQty)
        {
            decimal decQtyLeft = decPickQty;

            foreach (Transfer objTransfer in lstTransfers)
            {
                // When the quantity is used up, the method returns at once and skips the unlinked
                // remainder step below.
                if (decQtyLeft <= 0)
                {
                    return;
                }

                decimal decQtyToPick = decQtyLeft;

                if (DBSQLSMSOrder.OrderExists(objTransfer.SalesOrderNumber, objTransfer.ProductCode))
                {
                    // Set before processing, so that ProcessBarcodeAsync links the resulting
                    // StockTransfer row to this line and then clears it.
                    SelectedTransfer = objTransfer;

                    if (decQtyToPick > SelectedTransfer.QtyToTransfer)
                    {
                        decQtyToPick = SelectedTransfer.QtyToTransfer;
                    }

                    if (pbeBarcode.ProductTraceble == true)
                    {
                        await FixBarcodeAsync(pbeBarcode);
                    }
                    else
                    {
                        // The stock check is turned off here, so a linked quantity is transferred
                        // without prompting.
                        await ProcessNonTraceable(pbeBarcode, decQtyToPick, false);
                    }

                    decQtyLeft = decQtyLeft - decQtyToPick;
                }
            }

            if (decQtyLeft > 0)
            {
                if (pbeBarcode.ProductTraceble == true)
                {
                    await FixBarcodeAsync(pbeBarcode);
                }
                else
                {
                    await ProcessNonTraceable(pbeBarcode, decQtyLeft, false);
                }
            }
        }

        /// <summary>
        /// IsCyreBex order matching. The quantity comes from EANQty with a floor of 1, so traceable
        /// scans count as one unit. The source is PreviousLocation's description, and the
        /// destination is LocationText with its label fragments removed. For example, "Destination:
        /// (In Transit to Store 4)" becomes "Store 4". With no open transfers, the scan is
        /// processed normally.
        /// </summary>
        private async Task CheckForCustomerOrderTransfer(ProductBarcodeEntity pbeBarcode)
        {
            decimal decPickQty = Converters.ConvertToDecimal(EANQty);

            if (decPickQty < 1)
            {
                decPickQty = 1;
            }

            string strFromLocation = PreviousLocation.PalletLocationDescription;
            string strToLocation = LocationText.Replace("Destination:", "").Replace("In Transit to", "").Replace(")", "").Replace("(", "").Trim();
            // Open transfers for this product between the two locations. ProcessTransfers uses
            // them in the order returned.
            List<Transfer> lstTransfers = DBSQLTransfer.GetOldestTransfers(pbeBarcode.ProductCode, strFromLocation, strToLocation);

            if (lstTransfers.Count > 0)
            {
                await ProcessTransfers(pbeBarcode, lstTransfers, decPickQty);
            }
            else
            {
                if (pbeBarcode.ProductTraceble == true)
                {
                    await FixBarcodeAsync(pbeBarcode);
                }
                else
                {
                    // These are not in a Transfer List. Process as normal.
                    await ProcessNonTraceable(pbeBarcode, decPickQty);
                }
            }
        }

        /// <summary>
        /// Transfers a list of already identified transactions one by one on the caller's
        /// connection, using each entity's SerialNo as the transaction ID. Unlike
        /// ProcessBarcodeAsync it does no duplicate check, pallet prompt or unsell step. It
        /// refreshes the list or the totals once at the end.
        /// </summary>
        private void TransferMultiple(SqlConnection scConnection, List<ProductBarcodeEntity> lstBarcodes)
        {
            foreach (ProductBarcodeEntity objProductBarcodeEntity in lstBarcodes)
            {
                if (IsRecieve == false)
                {
                    long lngTransactionID = objProductBarcodeEntity.SerialNo;

                    if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                    {
                        if (DBSQLTransaction.SetTransactionSoldState(scConnection, lngTransactionID, objProductBarcodeEntity.ProductCode, "Stock", false) > 0)
                        {
                            DBSQLSubOperation.DeleteSubOpByTransactonID(scConnection, lngTransactionID);
                        }
                    }

                    if (DBSQLTransaction.SetTransactionStateID(scConnection, objProductBarcodeEntity.ProductCode, lngTransactionID, m_intTransitID) < 1)
                    {
                        throw new AlertException("Transaction ID not found (" + lngTransactionID.ToString() + ")!");
                    }

                    if (m_blnIsReloadScreen == true)
                    {
                        if (DBSQLStockTransfer.Insert(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationTransitID, 0, "DISPATCH", m_guidGroupingID, PreviousLocation) < 1)
                        {
                            throw new AlertException("Unable to insert Stock Transfer!");
                        }
                    }
                    else
                    {
                        StockTransfer stockTransfer = DBSQLStockTransfer.InsertReturn(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationTransitID, 0, "DISPATCH", m_guidGroupingID, PreviousLocation, Guid.Empty, objProductBarcodeEntity);

                        if (stockTransfer == null)
                        {
                            throw new AlertException("Unable to insert Stock Transfer!");
                        }

                        StockTransferList.Insert(0, stockTransfer);
                    }

                    if (IsTransactionAdditional == true)
                    {
                        if (DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, m_intPalletLocationTransitID, DateTime.Now, DateTime.Now) < 1)
                        {
                            throw new AlertException("Unable to insert TransactionAdditional row!");
                        }
                    }
                }
                else
                {
                    // The receive state is looked up again for every barcode, from the same
                    // destination description.
                    int intTransactionStatusID = DBSQLTransactionState.CheckTransactionStateID(scConnection, SelectedPalletLocation.StockTakeLocationDescription);

                    long lngTransactionID = objProductBarcodeEntity.SerialNo;

                    if (m_strDefaultCustomerCustomization.ToLower() == "renvaria")
                    {
                        if (DBSQLTransaction.SetTransactionSoldState(scConnection, lngTransactionID, objProductBarcodeEntity.ProductCode, "Stock", false) > 0)
                        {
                            DBSQLSubOperation.DeleteSubOpByTransactonID(scConnection, lngTransactionID);
                        }
                    }

                    if (DBSQLTransaction.SetTransactionStateID(scConnection, objProductBarcodeEntity.ProductCode, lngTransactionID, intTransactionStatusID) < 1)
                    {
                        throw new AlertException("Transaction ID not found (" + lngTransactionID.ToString() + ")!");
                    }

                    if (m_blnIsReloadScreen == true)
                    {
                        if (DBSQLStockTransfer.Insert(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationID, 0, "RECEIVED", m_guidGroupingID, PreviousLocation) < 1)
                        {
                            throw new AlertException("Unable to insert Stock Transfer!");
                        }
                    }
                    else
                    {
                        StockTransfer stockTransfer = DBSQLStockTransfer.InsertReturn(scConnection, DateTime.Now, lngTransactionID, m_intPalletLocationID, 0, "RECEIVED", m_guidGroupingID, PreviousLocation, Guid.Empty, objProductBarcodeEntity);

                        if (stockTransfer == null)
                        {
                            throw new AlertException("Unable to insert Stock Transfer!");
                        }

                        StockTransferList.Insert(0, stockTransfer);
                    }

                    if (IsTransactionAdditional == true)
                    {
                        if (DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, m_intPalletLocationID, DateTime.Now, DateTime.Now) < 1)
                        {
                            throw new AlertException("Unable to insert TransactionAdditional row!");
                        }
                    }
                }
            }

            if (m_blnIsReloadScreen == true)
            {
                LoadStockTransferList(scConnection);
            }
            else
            {
                Totals();
            }
        }

        /// <summary>
        /// Bulk transfer for per-transaction non-traceable stock. Every barcode becomes a state
        /// update, a location update and a StockTransfer row, and all of them share the From
        /// location PreviousLocation and one destination and state chosen by direction. Unlike
        /// TransferPallet it writes no PalletID and touches no Pallet row. Errors are reported and
        /// not rethrown.
        /// </summary>
        private async Task TransferBulk(SqlConnection scConnection, List<ProductBarcodeEntity> lstBarcodes)
        {
            try
            {
                string strProductCode = string.Empty;
                string strTransferType = "";
                long lngTransactionID = -1;
                // PreviousLocation is read before the try body does anything else, so a missing
                // From location fails here before any table is built.
                long lngPreviousLocationID = PreviousLocation.PalletLocationID;
                long lngNewLocationID = 0;
                int intTransactionStateID = 0;

                if (IsRecieve == false)
                {
                    strTransferType = "DISPATCH";
                    intTransactionStateID = m_intTransitID;
                    lngNewLocationID = m_intPalletLocationTransitID;
                }
                else
                {
                    strTransferType = "RECEIVED";
                    // On receive, the state is the one named after the destination, as in
                    // ProcessBarcodeAsync.
                    intTransactionStateID = DBSQLTransactionState.CheckTransactionStateID(scConnection, SelectedPalletLocation.StockTakeLocationDescription);
                    lngNewLocationID = m_intPalletLocationID;
                }

                DataTable dtTransaction = new DataTable("TRANSACTION");
                dtTransaction.Columns.Add("fldTransactionID", typeof(long));
                dtTransaction.Columns.Add("fldTransactionStateID", typeof(long));

                DataTable dtTransactionAdditional = new DataTable("TransactionAdditional");
                dtTransactionAdditional.Columns.Add("fldTransactionID", typeof(long));
                dtTransactionAdditional.Columns.Add("fldPreviousLocationID", typeof(long));
                dtTransactionAdditional.Columns.Add("fldPalletLocationID", typeof(long));
                dtTransactionAdditional.Columns.Add("ModifiedDateTime", typeof(DateTime));
                dtTransactionAdditional.Columns.Add("fldOperatorCode", typeof(int));

                DataTable dtStockTransfer = new DataTable("StockTransfer");
                dtStockTransfer.Columns.Add("StockTransferID", typeof(Guid));
                dtStockTransfer.Columns.Add("StockTransferDate", typeof(DateTime));
                dtStockTransfer.Columns.Add("fldTransactionID", typeof(long));
                dtStockTransfer.Columns.Add("fldStockTakeLocationID", typeof(long));
                dtStockTransfer.Columns.Add("StockTransferType", typeof(string));
                dtStockTransfer.Columns.Add("GroupingID", typeof(Guid));
                dtStockTransfer.Columns.Add("FromPalletLocationID", typeof(long));

                foreach (ProductBarcodeEntity objProductBarcodeEntity in lstBarcodes)
                {
                    strProductCode = objProductBarcodeEntity.ProductCode;
                    lngTransactionID = objProductBarcodeEntity.SerialNo;

                    DataRow drNewTransaction = dtTransaction.NewRow();
                    drNewTransaction["fldTransactionID"] = lngTransactionID;
                    drNewTransaction["fldTransactionStateID"] = intTransactionStateID;
                    dtTransaction.Rows.Add(drNewTransaction);

                    DataRow drNewTransactionAdditional = dtTransactionAdditional.NewRow();
                    drNewTransactionAdditional["fldTransactionID"] = lngTransactionID;
                    drNewTransactionAdditional["fldPreviousLocationID"] = lngPreviousLocationID;
                    drNewTransactionAdditional["fldPalletLocationID"] = lngNewLocationID;
                    drNewTransactionAdditional["ModifiedDateTime"] = DateTime.Now;
                    drNewTransactionAdditional["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                    dtTransactionAdditional.Rows.Add(drNewTransactionAdditional);

                    DataRow drNewStockTransfer = dtStockTransfer.NewRow();
                    drNewStockTransfer["StockTransferDate"] = DateTime.Now;
                    drNewStockTransfer["fldTransactionID"] = lngTransactionID;
                    drNewStockTransfer["fldStockTakeLocationID"] = lngNewLocationID;
                    drNewStockTransfer["StockTransferType"] = strTransferType;
                    drNewStockTransfer["GroupingID"] = m_guidGroupingID;
                    drNewStockTransfer["FromPalletLocationID"] = lngPreviousLocationID;
                    dtStockTransfer.Rows.Add(drNewStockTransfer);
                }

                // Transaction states and locations are updated before the history rows are
                // inserted, the same order TransferPallet uses.
                SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new string[] { "fldTransactionID" }, dtTransaction);
                SqlBulkOperations.BulkUpdate(scConnection, "TransactionAdditional", new string[] { "fldTransactionID" }, dtTransactionAdditional);
                DataTable dtInserted = SqlBulkOperations.BulkInsert(scConnection, "StockTransfer", new string[] { "StockTransferID" }, new string[] { "StockTransferID" }, dtStockTransfer, false);

                // Only the StockTransfer rows this call inserted are passed to the unsell step.
                if (AppSettings.Instance.UnSellOnStockTransfer == true)
                {
                    List<Guid> lstStockTransferIDs = new List<Guid>();

                    foreach (DataRow drInserted in dtInserted.Rows)
                    {
                        lstStockTransferIDs.Add(Guid.Parse(drInserted["StockTransferID"].ToString()));
                    }

                    DBSQLStockTransfer.UnSellTransferByIDs(scConnection, lstStockTransferIDs);
                }

                EmitSuccess();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing transfer!");
            }
        }

        #endregion

        /// <summary>
        /// Clears every panel flag, the reprint flag and the full-screen flag first, so exactly one
        /// panel shows for each listed value. Then it sets that panel's flag, title and height, and
        /// finally IsPopup. The reprint value reuses the stock transfer panel and only adds the
        /// reprint flag.
        /// </summary>
        public void ShowPopup(PopUpForm p)
        {
            IsPopupPalletLocation = false;
            IsPopupStockTransfer = false;
            IsPopupSerialNo = false;
            IsPopupProductQty = false;
            IsPopupTraceable = false;
            IsPopupAdditionalInfo = false;
            IsPopupSalesOrder = false;
            IsPopupPrintQty = false;
            IsReprintStockTransfer = false;
            IsPopupFullScreen = false;

            switch (p)
            {
                case PopUpForm.PopupStockTransfer:
                    IsPopupStockTransfer = true;
                    PopupTitle = "Stock Transfer Select";
                    PopupHeight = 550;
                    IsPopupFullScreen = true;
                    break;
                case PopUpForm.PopupReprint:
                    IsPopupStockTransfer = true;
                    PopupTitle = "Print Stock Transfer";
                    PopupHeight = 550;
                    IsPopupFullScreen = true;
                    IsReprintStockTransfer = true;
                    break;
                case PopUpForm.PopupPalletLocation:
                    IsPopupPalletLocation = true;

                    // IsVisionCustom setups call the chosen location a destination, matching the
                    // LocationText that Init sets for them.
                    if (IsVisionCustom == true)
                    {
                        PopupTitle = "Select Destination";
                    }
                    else
                    {
                        PopupTitle = "Select Location";
                    }

                    PopupHeight = 400;
                    break;
                case PopUpForm.PopupSerialNo:
                    IsPopupSerialNo = true;
                    PopupTitle = "Enter Internal Serial No";
                    PopupHeight = 200;
                    break;
                case PopUpForm.PopupProductQty:
                    IsPopupProductQty = true;

                    if (CurrentBarcode != null)
                    {
                        PopupTitle = "Non-Traceable (" + CurrentBarcode.ProductCode + ") Product";
                    }
                    else
                    {
                        PopupTitle = "Non-Traceable Product";
                    }

                    PopupHeight = 250;
                    break;
                case PopUpForm.PopupTraceable:
                    IsPopupTraceable = true;
                    PopupTitle = "Select Serial No";
                    PopupHeight = 250;
                    break;
                case PopUpForm.PopupAdditionalInfo:
                    IsPopupAdditionalInfo = true;
                    PopupTitle = "Additional Info";
                    PopupHeight = 300;
                    break;
                case PopUpForm.PopupSalesOrder:
                    IsPopupSalesOrder = true;
                    PopupTitle = "Select Sales Order" + "\r\n" + "(" + CurrentBarcode.ProductCode + ") Product";
                    PopupHeight = 500;
                    IsPopupFullScreen = true;
                    break;
                case PopUpForm.PopupPrintQty:
                    IsPopupPrintQty = true;
                    PopupTitle = "Print Customer Label";
                    PopupHeight = 200;
                    break;
                default:
                    break;
            }

            IsPopup = true;
        }
        #endregion

        #region Public Helpers
        /// <summary>
        /// Fills the batch select list. Batches still without a grouping GUID are first given one
        /// through UpdateGroupingID and the list is queried again, so every listed batch can be
        /// opened by GUID. Because this is async void, callers such as SelectTransfer return before
        /// the list is filled.
        /// </summary>
        public async void LoadStockTransferSelectList()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        GetStockTranferDateList(scConnection);

                        // A batch with Guid.Empty as its grouping ID could not be reopened by
                        // SelectStockTransfer, which uses that ID as the batch key.
                        if (StockTransferDateList.Where(x => x.GroupingID == Guid.Empty).FirstOrDefault() != null)
                        {
                            DBSQLStockTransfer.UpdateGroupingID(scConnection, SelectedStockTransferDate, IsRecieve);
                            GetStockTranferDateList(scConnection);
                        }
                    }
                    finally
                    {
                        ScreenFinished();
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Loading selected stock transfer records has failed!");
            }
        }

        /// <summary>
        /// Turns a parsed carton barcode into a known transaction and then hands it to
        /// ProcessBarcodeAsync on the same connection. It checks the EAN, the product code and the
        /// local product; creates a transaction when the barcode has no serial or the transaction
        /// is unknown; refuses sold or deleted cartons; and fills in production and use-by dates.
        /// Pallet barcodes skip all of this.
        /// </summary>
        public async Task FixBarcodeAsync(ProductBarcodeEntity barcode)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        await ScreenLoading("Please wait");

                        if (barcode.IsPallet == false)
                        {
                            if (string.IsNullOrWhiteSpace(barcode.ProductEANBarcode))
                            {
                                throw new AlertException("The barcode does not contain a valid Product EAN!");
                            }

                            // A blank product code means the EAN is not linked to any product.
                            // ProductNotFoundException is the exception ProcessBarcode catches
                            // separately to offer barcode association.
                            if (string.IsNullOrWhiteSpace(barcode.ProductCode))
                            {
                                throw new ProductNotFoundException("Product (" + barcode.FullBarcode + ") could not be found on your system, would you like to associate the barcode to a product?");
                            }

                            if (App.Database.GetProduct(barcode.ProductCode) == null)
                            {
                                throw new AlertException("The Product could not be found, Please download data if needed.");
                            }

                            DateTime dteProductPackedDate = DateTime.Now;
                            DateTime dtNow = DateTime.Now;

                            if (barcode.PackedDate != null)
                            {
                                DateTime barcodeDate = (DateTime)barcode.PackedDate;
                                // Keeps the year, month and day from the barcode and takes the
                                // hour, minute and second from the clock, so a new transaction
                                // gets a packed time on its day.
                                dteProductPackedDate = new DateTime(barcodeDate.Year, barcodeDate.Month, barcodeDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
                            }
                            else
                            {
                                if (barcode.ProductionDate != null)
                                {
                                    DateTime barcodeDate = (DateTime)barcode.ProductionDate;
                                    dteProductPackedDate = new DateTime(barcodeDate.Year, barcodeDate.Month, barcodeDate.Day, dtNow.Hour, dtNow.Minute, dtNow.Second);
                                }
                            }

                            long lngDefaultBatch = 0;
                            lngDefaultBatch = DBSQLBatch.CheckForDefaultBatch(scConnection);

                            // A carton barcode without a serial gets a new transaction in the
                            // default batch. Its ID becomes the serial, and the creation is
                            // logged.
                            if (string.IsNullOrWhiteSpace(barcode.ProductSerialNo))
                            {
                                barcode.ProductSerialNo = DBSQLTransaction.InsertNewTransaction(scConnection, barcode.ProductCode, barcode.ProductWeight, lngDefaultBatch, "", dteProductPackedDate);
                                await DBSQLLog.LogTransactionAsync(scConnection, barcode.ProductSerialNo, "Order Picking", "No Serial No in barcode " + barcode.FullBarcode + ".");
                                await DBSQLTransactionAdditional.InsertNew(scConnection, barcode.ProductSerialNo);
                            }

                            long lngTransactionID = Converters.ConvertToLong(barcode.ProductSerialNo);

                            // The transaction is looked up from the barcode. If it is missing it
                            // is inserted, logged and read again, so the code from here on always
                            // has a row.
                            Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, barcode);

                            if (objTransaction == null)
                            {
                                if (DBSQLTransaction.InsertTransaction(scConnection, barcode, lngDefaultBatch) < 1)
                                {
                                    throw new AlertException("Unable to insert Transaction row!");
                                }

                                await DBSQLLog.LogTransactionAsync(scConnection, barcode.ProductSerialNo, "Order Picking", "No Serial No in barcode " + barcode.FullBarcode + ".");

                                objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, barcode);

                                if (objTransaction == null)
                                {
                                    throw new AlertException("Transaction returns a null!");
                                }

                                await DBSQLTransactionAdditional.InsertNew(scConnection, objTransaction.TransactionID);
                            }

                            // The serial is replaced with the internal TransactionID, so later
                            // steps use the database key and not the barcode value.
                            barcode.ProductSerialNo = objTransaction.TransactionID.ToString();

                            lngTransactionID = Converters.ConvertToLong(barcode.ProductSerialNo);

                            // Compared after upper-casing, so any casing of Sold or Delete is
                            // refused.
                            string strState = objTransaction.TransactionStateDescription.ToUpper();

                            switch (strState)
                            {
                                case "SOLD":
                                case "DELETE":
                                    throw new AlertException("The transaction (" + barcode.ProductSerialNo + ") state has been set as Sold or Delete!");
                            }

                            DateTime? dteProductionDate = null;

                            if (barcode.ProductionDate != null)
                            {
                                dteProductionDate = barcode.ProductionDate;
                            }
                            else
                            {
                                dteProductionDate = barcode.PackedDate;
                            }

                            DateTime? dteBarcodeUseBy = barcode.UseBy;

                            // Date fill. With only a production or packed date, use-by is that
                            // date plus the expiry offset, so an offset of 10 gives ten days
                            // later. With only a use-by date, production is use-by minus the
                            // offset. When neither is present, and also when both are present, the
                            // final else applies and the transaction's recorded dates are used.
                            if (dteProductionDate != null && dteBarcodeUseBy != null)
                            {
                                barcode.ProductionDate = dteProductionDate.GetValueOrDefault();
                            }

                            if (dteProductionDate != null && dteBarcodeUseBy == null)
                            {
                                barcode.ProductionDate = dteProductionDate.GetValueOrDefault();
                                barcode.UseBy = dteProductionDate.GetValueOrDefault().AddDays(objTransaction.TransactionExpiryOffset);
                            }
                            else if (dteProductionDate == null && dteBarcodeUseBy != null)
                            {
                                barcode.UseBy = dteBarcodeUseBy.GetValueOrDefault();
                                barcode.ProductionDate = dteBarcodeUseBy.GetValueOrDefault().AddDays(-objTransaction.TransactionExpiryOffset);
                            }
                            else
                            {
                                barcode.UseBy = objTransaction.TransactionExpiryDate;
                                barcode.ProductionDate = objTransaction.TransactionDateTime;
                            }

                            dteProductionDate = null;
                            dteBarcodeUseBy = null;
                        }

                        // Pallets reach this call unchanged. Cartons reach it with a database
                        // serial and filled-in dates.
                        await ProcessBarcodeAsync(scConnection, barcode);
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Processing barcode has failed!");
            }
        }

        /// <summary>
        /// Handles entry from the serial popup. A pallet number is checked and wrapped as a pallet
        /// entity. A serial is resolved to its transaction and product and built into a carton
        /// entity from stored values. Either one is then processed as if it had been scanned.
        /// SerialNo is cleared and the entry unfocused in every case.
        /// </summary>
        public async void ProcessSerialNo(string strSerialNo, bool blnIsPallet = false)
        {
            await ScreenLoading("Loading...");

            try
            {
                ProductBarcodeEntity objProductBarcodeEntity = null;

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        if (blnIsPallet == true)
                        {
                            long lngPalletNo = Converters.ConvertToLong(strSerialNo);

                            // ConvertToLong results below zero are treated as unreadable numbers.
                            if (lngPalletNo < 0)
                            {
                                throw new AlertException("Pallet No is invalid!");
                            }

                            Pallet objPallet = await DBSQLPallet.GetPalletAsync(scConnection, lngPalletNo);

                            if (objPallet == null)
                            {
                                throw new AlertException("Pallet No (" + strSerialNo + ") not found!");
                            }

                            // A pallet entity carries only the pallet number and the IsPallet
                            // flag. ProcessBarcodeAsync passes it straight to TransferPallet.
                            objProductBarcodeEntity = new ProductBarcodeEntity
                            {
                                PalletNo = (int)objPallet.PalletID,
                                ProductCode = "",
                                ProductEANBarcode = "",
                                ProductQty = 1,
                                ProductWeight = 0,
                                IsPallet = true
                            };
                        }
                        else
                        {
                            long lngSerialNo = Converters.ConvertToLong(strSerialNo);

                            if (lngSerialNo < 0)
                            {
                                throw new AlertException("Serial No is invalid!");
                            }

                            Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, lngSerialNo);

                            if (objTransaction == null)
                            {
                                throw new AlertException("Serial No (" + strSerialNo + ") not found!");
                            }

                            Product objProduct = App.Database.GetProduct(objTransaction.ProductCode);

                            if (objProduct == null)
                            {
                                throw new AlertException("Product Code (" + objTransaction.ProductCode + ") not found!");
                            }

                            // Every field comes from the stored transaction and product, since
                            // nothing was scanned. The serial stays the text the operator typed.
                            objProductBarcodeEntity = new ProductBarcodeEntity
                            {
                                ProductCode = objProduct.ProductCode,
                                ProductEANBarcode = objProduct.ProductEANBarcode,
                                ProductDescription = objProduct.ProductDescription,
                                UseBy = objTransaction.TransactionExpiryDate,
                                ProductQty = objTransaction.TransactionPieces,
                                ProductWeight = objTransaction.TransactionNetWeight,
                                ProductSerialNo = strSerialNo,
                                PackedDate = objTransaction.TransactionDateTime,
                                ProductionDate = objTransaction.TransactionDateTime,
                                IsPallet = false,
                                ProductFixedWeight = objProduct.ProductFixWeight,
                                ProductMinWeight = objProduct.ProductMinWeight,
                                ProductTraceble = objProduct.ProductTraceble
                            };
                        }

                        // In IsCyreBex mode a serial goes through the order transfer match and
                        // leaves the popup open on success.
                        if (IsCyreBex == true && objProductBarcodeEntity.IsPallet == false)
                        {
                            await CheckForCustomerOrderTransfer(objProductBarcodeEntity);
                        }
                        else
                        {
                            await ProcessBarcodeAsync(scConnection, objProductBarcodeEntity);
                            IsPopup = false;
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to find serial number!");
                // On failure the popup is closed too, so the operator is not left on a stale
                // entry.
                IsPopup = false;
            }
            finally
            {
                ScreenFinished();
                SerialNo = "";
                if (SelectedEntry != null)
                {
                    SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// Moves a typed quantity of a non-traceable product. It checks the destination (on
        /// receive), the From location and the quantity, and checks stock with a prompt.
        /// NonTraceable.Transfer creates a transaction for the moved quantity, and that transaction
        /// is then processed like a scanned serial. Returning from a prompt leaves the popup open
        /// and EANQty as entered.
        /// </summary>
        public async Task ProcessNonTraceable(ProductBarcodeEntity pbeBarcode, string strQty, bool blnPromptOverride = true)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        await ScreenLoading("Loading...");

                        if (IsRecieve == true)
                        {
                            if (m_intPalletLocationID < 0)
                            {
                                throw new AlertException("Please select Destination!");
                            }
                        }

                        if (PreviousLocation == null)
                        {
                            throw new AlertException("Please select From Location!");
                        }

                        // Text that does not convert to a positive integer is rejected. For
                        // example, "0", "-2" and "abc" all throw.
                        int intQty = Converters.ConvertToInteger(strQty);

                        if (intQty < 1)
                        {
                            throw new AlertException("Quantity is invalid!");
                        }

                        pbeBarcode.ProductQty = intQty;
                        // Weight is zeroed, so the quantity alone defines the transfer.
                        pbeBarcode.ProductWeight = 0;

                        bool blnOverride = false;

                        if (blnPromptOverride == true)
                        {
                            int intCurrentStock = NonTraceable.GetCurrentStock(scConnection, pbeBarcode.ProductCode, PreviousLocation.PalletLocationID);

                            // For example, with stock 2 and quantity 5, AllowOverNonTraceable asks
                            // whether to continue, and a Yes is passed on as the override. Without
                            // that setting the operator is told and nothing is moved.
                            if (intQty > intCurrentStock)
                            {
                                if (AllowOverNonTraceable == true)
                                {
                                    blnOverride = await Alert("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to transfer! Do you wish to continue?", "Yes", "No");

                                    if (blnOverride == false)
                                    {
                                        return;
                                    }
                                }
                                else
                                {
                                    await Alert("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to transfer!", "Ok");
                                    return;
                                }
                            }
                        }

                        // Returns the ID of the transaction that now represents the moved
                        // quantity, or a negative value on failure.
                        long lngTransactionID = NonTraceable.Transfer(scConnection, pbeBarcode, AppSettings.Instance.Operator.OperatorCode, AppSettings.Instance.DeviceName, PreviousLocation.PalletLocationID, blnOverride);

                        if (lngTransactionID < 0)
                        {
                            throw new AlertException("Unable to transfer product!");
                        }

                        // The new ID becomes both serial numbers and HasSerialNo is set, so
                        // ProcessBarcodeAsync handles it as a carton.
                        pbeBarcode.ProductSerialNo = lngTransactionID.ToString();
                        pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
                        pbeBarcode.HasSerialNo = true;

                        await ProcessBarcodeAsync(scConnection, pbeBarcode);

                        // These reset steps run even when ProcessBarcodeAsync reported an error,
                        // because that method does not rethrow.
                        EANQty = "1";
                        IsPopup = false;
                    }
                    finally
                    {
                        scConnection.Close();
                        ScreenFinished();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to process Non-Traceable barcode!");
            }
        }

        /// <summary>
        /// Moves a quantity as existing per-transaction stock instead of creating a new
        /// transaction. It takes the oldest matching transactions at the From location, confirms
        /// when the count found differs from the request, bulk-transfers them, and reloads the
        /// list.
        /// </summary>
        public async Task ProcessNonTraceablePerTransaction(ProductBarcodeEntity pbeBarcode, string strQty)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        await ScreenLoading("Loading...");

                        if (IsRecieve == true)
                        {
                            if (m_intPalletLocationID < 0)
                            {
                                throw new AlertException("Please select Destination!");
                            }
                        }

                        if (PreviousLocation == null)
                        {
                            throw new AlertException("Please select From Location!");
                        }

                        int intQty = Converters.ConvertToInteger(strQty);

                        if (intQty < 1)
                        {
                            throw new AlertException("Quantity is invalid!");
                        }

                        pbeBarcode.ProductQty = intQty;

                        // The entity's ProductQty, set just above, is the requested count; the
                        // call returns the matching transactions at the From location.
                        List<ProductBarcodeEntity> lstTransactions = pbeBarcode.GetOldestBarcodes(scConnection, PreviousLocation.PalletLocationID);

                        if (lstTransactions.Count < 1)
                        {
                            throw new AlertException("Product (" + pbeBarcode.ProductCode + ") is out of stock in selected location (" + PreviousLocation.PalletLocationDescription + ")!");
                        }

                        // For example, a request for 5 with only 3 found asks before moving the 3.
                        // Answering No leaves everything unchanged.
                        if (lstTransactions.Count != intQty)
                        {
                            bool blnYesConfirmed = await YesNoMessage("Non Traceable (" + pbeBarcode.ProductCode + ")", "Product (" + pbeBarcode.ProductCode + ") only has stock (" + lstTransactions.Count + ") in selected location (" + PreviousLocation.PalletLocationDescription + "), Do you wish to transfer?");

                            if (blnYesConfirmed == false)
                            {
                                return;
                            }
                        }

                        await TransferBulk(scConnection, lstTransactions);

                        // Always reloads, because TransferBulk adds nothing to the list itself.
                        LoadStockTransferList(scConnection);

                        EANQty = "1";
                        IsPopup = false;
                    }
                    finally
                    {
                        scConnection.Close();
                        ScreenFinished();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to process Non-Traceable barcode!");
            }
        }

        /// <summary>
        /// Decimal-quantity form used by batch replay and transfer matching. The quantity is not
        /// validated here. The stock comparison truncates, so 2.9 units are checked as 2. Passing
        /// false for the prompt flag skips the stock check, and the transfer is then made without
        /// an override.
        /// </summary>
        public async Task ProcessNonTraceable(ProductBarcodeEntity pbeBarcode, decimal decQty, bool blnPromptOverride = true)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        await ScreenLoading("Loading...");

                        if (IsRecieve == true)
                        {
                            if (m_intPalletLocationID < 0)
                            {
                                throw new AlertException("Please select Destination!");
                            }
                        }

                        if (PreviousLocation == null)
                        {
                            throw new AlertException("Please select From Location!");
                        }

                        // Unlike the string overload, any quantity is accepted here, including
                        // zero or a fraction.
                        pbeBarcode.ProductQty = decQty;
                        pbeBarcode.ProductWeight = 0;

                        bool blnOverride = false;

                        if (blnPromptOverride == true)
                        {
                            int intCurrentStock = NonTraceable.GetCurrentStock(scConnection, pbeBarcode.ProductCode, PreviousLocation.PalletLocationID);

                            if ((int)decQty > intCurrentStock)
                            {
                                if (AllowOverNonTraceable == true)
                                {
                                    blnOverride = await Alert("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to transfer! Do you wish to continue?", "Yes", "No");

                                    if (blnOverride == false)
                                    {
                                        return;
                                    }
                                }
                                else
                                {
                                    await Alert("Alert", "Product (" + pbeBarcode.ProductCode + ") does not have enough stock to transfer!", "Ok");
                                    return;
                                }
                            }
                        }

                        long lngTransactionID = NonTraceable.Transfer(scConnection, pbeBarcode, AppSettings.Instance.Operator.OperatorCode, AppSettings.Instance.DeviceName, PreviousLocation.PalletLocationID, blnOverride);

                        if (lngTransactionID < 0)
                        {
                            throw new AlertException("Unable to transfer product!");
                        }

                        pbeBarcode.ProductSerialNo = lngTransactionID.ToString();
                        pbeBarcode.ProductExternalSerialNo = pbeBarcode.ProductSerialNo;
                        pbeBarcode.HasSerialNo = true;

                        await ProcessBarcodeAsync(scConnection, pbeBarcode);

                        EANQty = "1";
                        IsPopup = false;
                    }
                    finally
                    {
                        scConnection.Close();
                        ScreenFinished();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to process Non-Traceable barcode!");
            }
        }
        #endregion

        #region Commands
        #region UpdateNote
        public Command UpdateNoteCommand { get; }

        /// <summary>
        /// Saves the current note onto every row of the batch identified by the current grouping
        /// GUID.
        /// </summary>
        private void UpdateNote()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        DBSQLStockTransfer.UpdateNote(scConnection, m_guidGroupingID, StockTransferNote);
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region NewStockTransfer
        public Command NewStockTransferCommand { get; }

        /// <summary>
        /// Starts a new batch. Outside IsCyreBex the current one is completed first.
        /// </summary>
        private async void NewStockTransfer()
        {
            try
            {
                if (IsCyreBex == false)
                {
                    await Complete();
                }

                if (IsCyreBex == true)
                {
                    UnlockDestination();
                }
                // Clear switches to a new grouping GUID, so scans after this start a separate
                // batch.
                Clear();
                IsPopup = false;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
                SelectedStockTransferTemp = null;
            }
        }
        #endregion

        #region SelectStockTransfer
        public Command SelectStockTransferCommand { get; }

        /// <summary>
        /// Switches to a chosen earlier batch. Outside IsCyreBex, the current batch is completed
        /// before it is replaced.
        /// </summary>
        private async void SelectStockTransfer()
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    if (SelectedStockTransferTemp != null)
                    {
                        if (IsCyreBex == false)
                        {
                            await Complete();
                        }

                        // The batch key has to be switched before LoadStockTransferList, which
                        // queries by the current GUID and date.
                        SetGroupID(SelectedStockTransferTemp.StockTransferDate, SelectedStockTransferTemp.GroupingID);
                        StockTransferNote = SelectedStockTransferTemp.StockTransferBatchNote;
                        LoadStockTransferList(scConnection);

                        if (IsCyreBex == true)
                        {
                            LockDestination();
                        }
                        IsPopup = false;
                    }
                    else
                    {
                        throw new AlertException("Please select a Stock Transfer Date!");
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
                SelectedStockTransferTemp = null;
            }
        }
        #endregion

        #region SelectTransfer
        public Command SelectTransferCommand { get; }

        /// <summary>
        /// Opens the batch picker in continue mode. The list is filled by the async void loader,
        /// which can finish after this method returns.
        /// </summary>
        private async void SelectTransfer()
        {
            try
            {
                ShowPopup(PopUpForm.PopupStockTransfer);
                LoadStockTransferSelectList();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region SelectSalesOrder
        public Command SelectSalesOrderCommand { get; }

        /// <summary>
        /// Re-runs routing for the last scan. When a sales order line was chosen in
        /// SelectedTransfer, ProcessBarcodeAsync links the resulting row to it.
        /// </summary>
        private async void SelectSalesOrder()
        {
            try
            {
                await ProcessStockTransfer();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region SkipSalesOrder
        public Command SkipSalesOrderCommand { get; }

        private async void SkipSalesOrder()
        {
            try
            {
                // Clears the order link first, so the same scan is transferred without a sales
                // order.
                SelectedTransfer = null;
                await ProcessStockTransfer();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region Dispatch
        public Command DispatchCommand { get; }

        /// <summary>
        /// Toggles direction. Outside IsCyreBex the current batch is completed first. Receive-only
        /// pages ignore the command.
        /// </summary>
        private async void Dispatch()
        {
            try
            {
                if (StockTransferReceiveOnly == false)
                {
                    if (IsCyreBex == false)
                    {
                        await Complete();
                    }

                    ChangeDispatchReceive();
                    Clear();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region Pallet Breakdown
        public Command LocationCommand { get; }

        /// <summary>
        /// Opens the destination picker. The choice is applied by SelectPalletLocationCommand.
        /// </summary>
        private void Location()
        {
            ShowPopup(PopUpForm.PopupPalletLocation);
        }

        public Command PalletBreakdownCommand { get; }

        /// <summary>
        /// Cycles the breakdown mode and saves it to AppSettings through ChangePalletBreakdown.
        /// </summary>
        private void PalletBreakdownMethod()
        {
            ChangePalletBreakdown();
        }
        #endregion

        #region SelectLocation
        public Command SelectPalletLocationCommand { get; }

        /// <summary>
        /// Applies the destination choice. The stocktake location ID becomes the receive
        /// destination. The label is the bare description for IsVisionCustom, and otherwise a
        /// two-line form such as "Location:\n(Cold Room)". With nothing selected, the popup stays
        /// open.
        /// </summary>
        private async void SelectPalletLocation()
        {
            try
            {
                if (SelectedPalletLocation != null)
                {
                    m_intPalletLocationID = (int)SelectedPalletLocation.StockTakeLocationID;

                    if (IsVisionCustom == true)
                    {
                        LocationText = SelectedPalletLocation.StockTakeLocationDescription;
                    }
                    else
                    {
                        LocationText = "Location:" + "\n" + "(" + SelectedPalletLocation.StockTakeLocationDescription + ")";
                    }
                    IsPopup = false;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region Lookup
        public Command LookupCommand { get; }
        #endregion

        #region Complete
        public Command CompleteCommand { get; }
        #endregion

        #region Serial
        public Command SerialCommand { get; }
        #endregion

        #region Non-Traceable
        public Command NonTraceableCommand { get; }
        #endregion

        #region Item Lookup
        public Command ItemLookupCommand { get; }

        /// <summary>
        /// The lookup flag is set before navigation, so ViewIsDisappearing, which runs as the
        /// product page is pushed, does not complete the current batch.
        /// </summary>
        private async void ItemLookup()
        {
            m_blnItemLookupCommandCanExecute = false;
            ItemLookupCommand.ChangeCanExecute();

            try
            {
                m_blnIsItemLookup = true;
                await CoreMethods.PushPageModel<ProductPageModel>(true);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                m_blnItemLookupCommandCanExecute = true;
                ItemLookupCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region Traceable
        public Command TraceableCommand { get; }

        /// <summary>
        /// Handles OK in the traceable popup. The chosen external serial is resolved against
        /// m_pSelectedProduct, and the carton is built with its internal TransactionID as the
        /// serial and the typed value as the external serial, so it is processed like a scanned
        /// carton.
        /// </summary>
        private async void Traceable()
        {
            m_blnTraceableCommandCanExecute = false;
            TraceableCommand.ChangeCanExecute();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        ProductBarcodeEntity objProductBarcodeEntity = null;

                        if (string.IsNullOrWhiteSpace(SerialNo) == true)
                        {
                            throw new AlertException("Serial No is invalid!");
                        }

                        // m_pSelectedProduct comes from the last scan. Without it, the serial
                        // cannot be tied to a product.
                        if (m_pSelectedProduct == null)
                        {
                            throw new AlertException("Product Code not found!");
                        }

                        Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnection, m_pSelectedProduct.ProductCode, SerialNo);

                        if (objTransaction == null)
                        {
                            throw new AlertException("Serial No (" + SerialNo + ") not found!");
                        }

                        objProductBarcodeEntity = new ProductBarcodeEntity
                        {
                            ProductCode = m_pSelectedProduct.ProductCode,
                            ProductEANBarcode = m_pSelectedProduct.ProductEANBarcode,
                            ProductDescription = m_pSelectedProduct.ProductDescription,
                            UseBy = objTransaction.TransactionExpiryDate,
                            ProductQty = objTransaction.TransactionPieces,
                            ProductWeight = objTransaction.TransactionNetWeight,
                            ProductSerialNo = objTransaction.TransactionID.ToString(),
                            FullBarcode = SerialNo,
                            ProductExternalSerialNo = SerialNo,
                            HasSerialNo = true,
                            PackedDate = objTransaction.TransactionDateTime,
                            ProductionDate = objTransaction.TransactionDateTime,
                            IsPallet = false,
                            ProductFixedWeight = m_pSelectedProduct.ProductFixWeight,
                            ProductMinWeight = m_pSelectedProduct.ProductMinWeight,
                            ProductTraceble = m_pSelectedProduct.ProductTraceble
                        };

                        await ProcessBarcodeAsync(scConnection, objProductBarcodeEntity);
                        SerialNo = string.Empty;
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                m_blnTraceableCommandCanExecute = true;
                TraceableCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region SavePallet
        public Command SavePalletCommand { get; }

        /// <summary>
        /// Writes the ex-storage in and out flags for the pallet in PalletID. A date is sent only
        /// when its flag is ticked; otherwise null goes in its place.
        /// </summary>
        private async void SavePallet()
        {
            await ScreenLoading("Loading...");

            try
            {
                long lngPalletID = Converters.ConvertToLong(PalletID);

                if (lngPalletID < 0)
                {
                    throw new AlertException("Pallet ID (" + PalletID + ") is invalid!");
                }

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        DateTime? dteExStorageInDate = null;
                        DateTime? dteExStorageOutDate = null;

                        if (IsExStorageIn == true)
                        {
                            dteExStorageInDate = ExStorageInDate;
                        }

                        if (IsExStorageOut == true)
                        {
                            dteExStorageOutDate = ExStorageOutDate;
                        }

                        if (DBSQLPallet.UpdatePalletExStorage(scConnection, lngPalletID, IsExStorageIn, dteExStorageInDate, IsExStorageOut, dteExStorageOutDate) > 0)
                        {
                            throw new AlertException("Pallet ID (" + PalletID + ") has been updated!");
                        }
                    }
                    finally
                    {
                        scConnection.Close();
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
        #endregion

        #region Search
        public Command SearchCommand { get; }

        /// <summary>
        /// A blank search falls back to the date-range listing. Any other text searches completed
        /// or incomplete batches, chosen by the reprint flag, within PalletLocationList.
        /// </summary>
        private async void Search()
        {
            await ScreenLoading("Loading...");

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        if (string.IsNullOrWhiteSpace(SearchText) == true)
                        {
                            GetStockTranferDateList(scConnection);
                        }
                        else
                        {
                            if (IsReprintStockTransfer == true)
                            {
                                StockTransferDateList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetCompleteStockTransferDateBySearch(scConnection, SearchText, IsRecieve, PalletLocationList));
                            }
                            else
                            {
                                StockTransferDateList = new ObservableRangeCollection<StockTransfer>(DBSQLStockTransfer.GetIncompleteStockTransferDateBySearch(scConnection, SearchText, IsRecieve, PalletLocationList));
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured during searching!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region Delete
        public Command DeleteCommand { get; }

        /// <summary>
        /// Reverses one row of the batch. The carton's TransactionAdditional location is set back
        /// to the row's From location, a linked transfer's picked quantity is reduced by the row
        /// quantity, and the row is deleted. The list is then reloaded or the row removed locally,
        /// and the IsCyreBex destination lock is recalculated.
        /// </summary>
        private async void Delete()
        {
            await ScreenLoading("Loading...");

            try
            {
                if (ItemIndex > -1 && ItemIndex < StockTransferList.Count)
                {
                    SelectedStockTransfer = StockTransferList[ItemIndex];

                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        scConnection.Open();

                        try
                        {
                            // The product code is parsed only to get the product flags, and the
                            // row quantity is copied onto the result.
                            ProductBarcodeEntity barcodeEntity = BarcodeHelper.ParseBarcode(SelectedStockTransfer.ProductCode, "Code128");
                            barcodeEntity.ProductQty = SelectedStockTransfer.StockTransferQuantity;

                            long lngTransactionID = -1;
                            long lngPalletLocationID = SelectedStockTransfer.FromPalletLocationID;
                            long lngStockTakeLocationID = (long)SelectedStockTransfer.StocktakeLocationID;

                            if (barcodeEntity.ProductTraceble == false)
                            {
                                lngTransactionID = (long)SelectedStockTransfer.TransactionID;
                                DBSQLTransactionAdditional.UpdateLocation(scConnection, lngTransactionID, lngPalletLocationID);
                            }
                            else
                            {
                                lngTransactionID = (long)SelectedStockTransfer.TransactionID;
                                DBSQLTransactionAdditional.UpdateLocation(scConnection, lngTransactionID, lngPalletLocationID);
                            }

                            // Only rows linked to a transfer order have a picked quantity to give
                            // back.
                            if (SelectedStockTransfer.TransferID != Guid.Empty)
                            {
                                DBSQLTransfer.ReduceTransferPickedQty(scConnection, SelectedStockTransfer.TransferID, SelectedStockTransfer.StockTransferQuantity);
                            }

                            DBSQLStockTransfer.DeleteStockTransfer(scConnection, SelectedStockTransfer.StockTransferID);

                            await Alert("Deleted", "Transfer removed!", "Ok");

                            if (m_blnIsReloadScreen == true)
                            {
                                LoadStockTransferList(scConnection);
                            }
                            else
                            {
                                StockTransferList.Remove(SelectedStockTransfer);
                            }

                            if (IsCyreBex == true)
                            {
                                SetDestinationLockUnlock();
                            }
                        }
                        finally
                        {
                            scConnection.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured during removal!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region PrintLabel
        public Command PrintLabelCommand { get; }

        /// <summary>
        /// Queues a customer label for the chosen row with PrintQty copies. The label key is the
        /// order number and product code joined by "|", for example "SO100|ABC". Rows without a
        /// sales order are refused.
        /// </summary>
        private async void PrintLabel()
        {
            m_blnPrintLabelCommandCanExecute = false;
            PrintLabelCommand.ChangeCanExecute();

            try
            {
                if (ItemIndex > -1 && ItemIndex < StockTransferList.Count)
                {
                    SelectedStockTransfer = StockTransferList[ItemIndex];

                    if (SelectedStockTransfer != null)
                    {
                        if (string.IsNullOrWhiteSpace(SelectedStockTransfer.SalesOrderNo))
                        {
                            throw new AlertException("No Customer Order Allocated for " + SelectedStockTransfer.ProductCode);
                        }

                        string strID = SelectedStockTransfer.SalesOrderNo + "|" + SelectedStockTransfer.ProductCode;
                        
                        // This overload is async void, so the confirmation below is shown without
                        // waiting for the job insert or its outcome.
                        PrintLabel(strID, "CustomerOrder", PrintQty);
                        
                        await Alert("Customer Label", "Customer (" + strID + ") label Printed.", "Ok");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured during printing!");
            }
            finally
            {
                m_blnPrintLabelCommandCanExecute = true;
                PrintLabelCommand.ChangeCanExecute();

                PrintQty = 1;
            }
        }
        #endregion

        #region PrintLabelQty
        public Command PrintLabelQtyCommand { get; }

        private void PrintLabelQty()
        {
            ShowPopup(PopUpForm.PopupPrintQty);
        }
        #endregion

        #region RePrintStockTransfer
        public Command RePrintStockTransferCommand { get; }

        /// <summary>
        /// Opens the batch picker in reprint mode. ShowPopup sets the reprint flag before the list
        /// loads, so the loader queries completed batches.
        /// </summary>
        private async void RePrintStockTransfer()
        {
            try
            {
                ShowPopup(PopUpForm.PopupReprint);
                LoadStockTransferSelectList();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "");
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

        #region RePrintBatch
        public Command RePrintBatchCommand { get; }

        /// <summary>
        /// Reprints a chosen batch. After an available-printing check and a copy count from the
        /// operator, both the stock transfer label and the manifest are queued with that many
        /// copies, keyed by the batch GUID. A count of zero or less cancels without a message.
        /// </summary>
        private async void RePrintBatch()
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable == true)
                {
                    if (SelectedStockTransferTemp != null)
                    {
                        int intPrintQty = await InputNumber("Print Stock Transfer", "Please enter the print qty...", "", "Ok", "Cancel");

                        if (intPrintQty > 0)
                        {
                            if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, SelectedStockTransferTemp.GroupingID.ToString(), "StockTransfer", intPrintQty) < 0)
                            {
                                throw new AlertException("SQL Error: Unable to insert mobile printer job for stock transfer!");
                            }

                            if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileReportPrinterID, SelectedStockTransferTemp.GroupingID.ToString(), "BatchTransferManifest", intPrintQty) < 0)
                            {
                                throw new AlertException("SQL Error: Unable to insert mobile printer job for stock transfer!");
                            }

                            await Alert("Re-Print", "Stock transfer re-printed!", "Ok");
                        }
                    }
                    else
                    {
                        throw new AlertException("Stock transfer not selected!");
                    }
                }
                else
                {
                    throw new AlertException("Mobile Printing is not available!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured trying to reprint!");
            }
        }
        #endregion
        #endregion

        #region Constructor
        /// <summary>
        /// Wires each bound command to its handler. NonTraceable, Traceable, ItemLookup, SavePallet
        /// and PrintLabel also get CanExecute predicates backed by the m_bln*CommandCanExecute
        /// flags.
        /// </summary>
        public StockTransferPageModel()
        {
            DeleteCommand = new Command(Delete);
            UpdateNoteCommand = new Command(UpdateNote);
            LookupCommand = new Command(Lookup);
            CompleteCommand = new Command(FullComplete);
            SerialCommand = new Command(OpenSerialPopup);
            NonTraceableCommand = new Command(NonTraceableQty, () => m_blnNonTraceableCommandCanExecute);
            TraceableCommand = new Command(Traceable, () => m_blnTraceableCommandCanExecute);
            NewStockTransferCommand = new Command(NewStockTransfer);
            SelectStockTransferCommand = new Command(SelectStockTransfer);
            SelectTransferCommand = new Command(SelectTransfer);
            SelectSalesOrderCommand = new Command(SelectSalesOrder);
            SkipSalesOrderCommand = new Command(SkipSalesOrder);
            DispatchCommand = new Command(Dispatch);
            LocationCommand = new Command(Location);
            PalletBreakdownCommand = new Command(PalletBreakdownMethod);
            SelectPalletLocationCommand = new Command(SelectPalletLocation);
            ItemLookupCommand = new Command(ItemLookup, () => m_blnItemLookupCommandCanExecute);
            SavePalletCommand = new Command(SavePallet, () => m_blnSavePalletCommandCanExecute);
            SearchCommand = new Command(Search);
            PrintLabelCommand = new Command(PrintLabel, () => m_blnPrintLabelCommandCanExecute);
            PrintLabelQtyCommand = new Command(PrintLabelQty);
            RePrintStockTransferCommand = new Command(RePrintStockTransfer);
            RePrintBatchCommand = new Command(RePrintBatch);
        }
        #endregion

        #region Init
        /// <summary>
        /// Loads configs and lookups. IsCyreBex receives a bool for IsStockTransfer, and false
        /// turns the page into Stock Receive with default From and destination locations. It then
        /// starts a new batch.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                if (IsCyreBex == true)
                {
                    if (initData != null)
                    {
                        if (initData is bool)
                        {
                            IsStockTransfer = Converters.ConvertToBoolean(initData.ToString());
                        }
                    }
                }

                // Configs are loaded before StockTransferLoad, whose SetDispatchReceive reads
                // StockTransferReceiveOnly.
                await SetConfigsAsync();

                Title = "Stock Transfer";
                // The batch picker lists the last seven days by default.
                StockTransferDate = DateTime.Now.AddDays(-7);
                StockTransferEndDate = DateTime.Now;

                if (AppSettings.Instance.DefaultCustomerCustomization.Equals("GALNETRA"))
                {
                    IsTotalCarton = false;
                    // GALNETRA also forces the shared breakdown setting to "NONE" before
                    // StockTransferLoad reads it.
                    AppSettings.Instance.PalletBreakDownMethod = "NONE";
                    PalletLocationsLabel = "Locations";
                    IsGALNETRA = true;
                    IsDefault = false;
                }
                else
                {
                    IsTotalCarton = true;
                    PalletLocationsLabel = "Pallet Locations";
                    IsGALNETRA = false;
                    IsDefault = true;
                }

                if (IsVisionCustom)
                {
                    PalletLocationsLabel = "Locations";
                    LocationText = "Destination";
                }

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    try
                    {
                        // The result decides whether the single-row paths and Complete write
                        // TransactionAdditional rows.
                        IsTransactionAdditional = DBSQLGeneral.TableExists(scConnection, "TransactionAdditional");
                        // Runs the embedded UpdateStockTransferTable SQL resource on every Init,
                        // before any StockTransfer query runs.
                        await DBSQLGeneral.RunSQLResource(scConnection, "UpdateStockTransferTable");
                        m_lngSoldStateID = DBSQLTransactionState.GetID(scConnection, "sold");
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }

                m_lstAbbreviatedTypes = await App.Database.GetxAbbreviatedTypes();
                PalletLocationList = App.Database.GetStocktakeLocations();
                // Sorting by description gives the destination picker a stable alphabetical order.
                PalletLocationList = PalletLocationList.OrderBy(x => x.StockTakeLocationDescription).ToList();
                m_lstPalletLocations = App.Database.GetPalletLocations();

                if (IsCyreBex == true)
                {
                    if (IsStockTransfer == true)
                    {
                        if (AppSettings.Instance.MyLocationID > 0)
                        {
                            // In IsCyreBex transfer mode the From location defaults to the
                            // device's own location; ProcessBarcode also resets it to that
                            // location on each scan.
                            PreviousLocation = m_lstPalletLocations.Where(x => x.PalletLocationID == AppSettings.Instance.MyLocationID).FirstOrDefault();
                        }
                    }
                    else
                    {
                        // In receive mode goods arrive from the device's transit location and go
                        // into its own location. Because of that, the destination is preset and
                        // scans can run without the location popup.
                        Title = "Stock Receive";

                        if (AppSettings.Instance.MyTransitLocationID > 0)
                        {
                            PreviousLocation = m_lstPalletLocations.Where(x => x.PalletLocationID == AppSettings.Instance.MyTransitLocationID).FirstOrDefault();
                        }

                        if (AppSettings.Instance.MyLocationID > 0)
                        {
                            // MyLocationID serves both as a stocktake location ID, for the picker,
                            // and as the receive destination ID.
                            SelectedPalletLocation = PalletLocationList.Where(x => x.StockTakeLocationID == AppSettings.Instance.MyLocationID).FirstOrDefault();
                            m_intPalletLocationID = (int)AppSettings.Instance.MyLocationID;
                        }
                    }

                    // IsCyreBex destinations are limited to descriptions containing one of these
                    // words, whatever their case.
                    PalletLocationList = PalletLocationList.Where(x => x.StockTakeLocationDescription.ToUpper().Contains("TRANSIT") == true || x.StockTakeLocationDescription.ToUpper().Contains("ONLINE") == true || x.StockTakeLocationDescription.ToUpper().Contains("PROJECT") == true || x.StockTakeLocationDescription.ToUpper().Contains("WANGARA") == true).ToList();
                }

                // Loading finishes with a new batch, the transit IDs and the first list query.
                await StockTransferLoad();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Loading initial data for Stock Transfer has failed!");
            } 
            finally
            {
                ScreenFinished();
            }
        }

        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);
        }
        #endregion

        #region Whatever
        /// <summary>
        /// Coming back into view re-enables scanning. If an item lookup has finished, the chosen
        /// product is replayed as a scan after a short delay.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
            m_blnIsItemLookup = false;

            if (m_pSelectedProduct != null && m_blnIsItemLookupFinished == true)
            {
                // A 500 ms pause before the replayed scan.
                await Task.Delay(500);
                await ProcessBarcode(m_pSelectedProduct.ProductCode, "");

                m_blnIsItemLookupFinished = false;
            }
        }

        /// <summary>
        /// Blocks scans while hidden. Leaving the page completes the batch, except during item
        /// lookup or in IsCyreBex mode.
        /// </summary>
        protected override async void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            // Blocks scanning at once, before any await, so no scan starts while the page is
            // leaving.
            m_blnScannerBusy = true;

            if (m_blnIsItemLookup == false)
            {
                if (IsCyreBex == false)
                {
                    await Complete();
                }
            }
        }
        #endregion
    }
}
