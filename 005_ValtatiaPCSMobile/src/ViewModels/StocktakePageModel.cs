/*
 * Runs a stocktake count screen. Barcodes come from the hardware scanner (BarcodeScanned) or from
 * typed entry (BarcodeEnteredCommand). They are parsed and routed by kind (pallet, serialised
 * GS1-128, short EAN, broken carton or unknown). Each accepted item is staged in the shared
 * Product* properties, may be adjusted in a popup, and is then turned by InsertRecord into a
 * StocktakeDetail that is saved locally and put at the top of two lists: the full list and a
 * display list capped at a configured length. A group of bound flags picks which popup panel is
 * shown, and ShowPopup clears them all before the caller sets one. Init must run first, because it
 * reads the configuration flags and loads the saved details. Upload expands the details according
 * to configuration and bulk-inserts them to SQL Server in one transaction, reporting through two
 * progress bars.
 */
namespace Valtatia.PCS.Mobile.ViewModels
{
    using Acr.UserDialogs;
    using Valtatia.PCS.Mobile.Custom_Classes;
    using Valtatia.PCS.Mobile.Databases.Models;
    using Valtatia.PCS.Mobile.Databases.SQLServer;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using Valtatia.PCS.Mobile.Exceptions;
    using Valtatia.PCS.Mobile.Helpers;
    using Valtatia.PCS.Mobile.Helpers.Barcode;
    using Valtatia.PCS.Mobile.Interfaces;
    using Valtatia.PCS.Mobile.Models;
    using FreshMvvm;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using global::Xamarin.Forms;

    /// <summary>
    /// Implements IBarcodeListener, whose BarcodeScanned method below receives each scan together
    /// with its symbology name.
    /// </summary>
    public class StocktakePageModel : BasePageModel, IBarcodeListener
    {
        #region Constant
        /// <summary>
        /// Used as the description of every pallet line created by ProcessPalletBarcode and
        /// ProcessPalletID.
        /// </summary>
        private const string PALLET_DESC = "Weight will be calculated on PCS (Backoffice)";
        /// <summary>
        /// Used as the ProductCode of lines that ProcessUnknownBarcode records for barcodes that
        /// match no product.
        /// </summary>
        private const string UNKNOWN_CODE = "UNKNOWN";
        private const string UNKNOWN_DESC = "UNKNOWN BARCODE";
        #endregion Constant

        #region Private Properties
        /// <summary>
        /// Re-entry guard for BarcodeScanned. It is true while a scan is being processed and the
        /// whole time the view is hidden, so scans that arrive then are dropped, not queued.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Set by ViewIsDisappearing and cleared by ViewIsAppearing. BarcodeScanned copies it into
        /// the busy flag when it finishes, so a scan that completes after the page was hidden
        /// leaves the scanner blocked until the page reappears.
        /// </summary>
        private bool m_blnViewHidden;
        /// <summary>
        /// CanExecute backing flags. Each handler clears its own flag while it runs and restores it
        /// in finally, calling ChangeCanExecute each time so bound buttons grey out and re-enable.
        /// </summary>
        private bool m_blnUploadStocktakeCommandCanExecute = true;
        private bool m_blnReUploadCommandCanExecute = true;
        private bool m_blnReUploadNoClearCommandCanExecute = true;
        private bool m_blnTraceableCommandCanExecute = true;
        private bool m_blnAbortCommandCanExecute = true;
        /// <summary>
        /// Total shown on the second progress bar. UpdateProgressBar writes it on the main thread
        /// and OnSqlRowsCopied reads it, so the second bar's maximum follows the total last
        /// reported by the record-processing callback.
        /// </summary>
        private int m_intBulkTotal;
        /// <summary>
        /// Defaults to true, but the constructor overwrites it from
        /// AppSettings.StocktakeIsSingleWeight.
        /// </summary>
        private bool m_blnIsSingleWeight = true;
        /// <summary>
        /// Replaced as soon as the constructor assigns IsSingleWeight, because that setter always
        /// writes the text that matches the chosen mode.
        /// </summary>
        private string m_strWeightTypeText = "Entered Weight is total of the qty.";
        private bool m_blnIsWeightTypeVisible;
        private List<string> m_lstBarcodes = new List<string>();
        /// <summary>
        /// Starting height only. The panel flag setters and IsScanBrokenCarton overwrite it
        /// whenever a popup is shown.
        /// </summary>
        private int m_intPopupHeight = 350;
        private string m_strSerialNo = string.Empty;
        private List<PickerValue> m_lstSerialList = new List<PickerValue>();
        private List<PickerValue> m_lstFilteredSerialList = new List<PickerValue>();
        private string m_strViewTitle = "Stocktake";
        /// <summary>
        /// Product code elected for a single stocktake. The first product accepted by
        /// CheckSingleStocktake sets it, or LoadStocktakeDetail sets it from the first loaded
        /// detail.
        /// </summary>
        private string m_strSingleStocktakeCode = "";
        /// <summary>
        /// The detail row created for the broken carton being counted. InsertRecord stores it while
        /// IsScanBrokenCarton is true. ResetProductValue clears it only when BrokenCartonStocktake
        /// is on.
        /// </summary>
        private StocktakeDetail m_sdBrokenCarton;
        private bool m_blnIsScanBrokenCarton;
        private bool m_blnBrokenCartonStocktake = false;
        /// <summary>
        /// Read from the PCSMobileStocktakeUseFixedWeight config. When it is true,
        /// ProcessShortBarcode replaces the scanned weight with a positive fixed product weight.
        /// </summary>
        private bool m_blnUseFixedWeight = false;
        /// <summary>
        /// Read from the DisableTracebleField config. It decides whether traceable lines may be
        /// edited in InsertRecord and whether ProcessGS1128Code may open the quantity popup.
        /// </summary>
        private bool m_blnDisableTracebleField = false;
        private string m_strEnteredProductCode = "";
        /// <summary>
        /// Password value taken from the ShowUploadedStocktakePasswordCheck config. ReUpload and
        /// ReUploadNoClear compare it with the text the user typed into StocktakePassCheck.
        /// </summary>
        private string m_strShowStocktakePass = "";
        private string m_strStocktakePassCheck = "";
        private string m_strScannedBarcode = "";
        private string m_strScannedProductCode = "";
        private string m_strScannedProductDesc = "";
        private string m_strScannedProductSerialNo = "";
        private string m_strPopupTitle = "Information";
        private string m_strScannedFullBarcode = "";
        /// <summary>
        /// Set from the parsed production date or else the packed date. ResetProductValue does not
        /// clear it, so a barcode that carries neither date keeps the previous scan's date.
        /// </summary>
        private DateTime m_dtScannedBarcodeDate = DateTime.Now;
        /// <summary>
        /// Starts at 1 so a scan without a prompt counts as one unit. ResetProductValue restores it
        /// to 1.
        /// </summary>
        private decimal m_decScannedProductQty = 1;
        /// <summary>
        /// EndDate and StartDate bound the server-side delete done by ReUpload. The Clear choice in
        /// UploadStocktake sets them to today's DayMin/DayMax range.
        /// </summary>
        private DateTime m_dteEndDate = DateTime.Now.AddDays(1);
        private DateTime m_dteStartDate = DateTime.Now;
        private bool m_blnProductTraceable;
        private bool m_blnIsPopupTraceable;
        private PickerValue m_pvPickerSerialNo;
        private CustomSelectAllEntry m_objSelectedEntry;
        private Stocktake m_stocktake;
        /// <summary>
        /// Every detail of the current stocktake, newest first. Upload, the totals and the
        /// duplicate checks use this list.
        /// </summary>
        private ObservableRangeCollection<StocktakeDetail> m_lstStocktakeDetail;
        /// <summary>
        /// Display list: the same newest-first rows, trimmed to
        /// AppSettings.StocktakeListRecordLimit entries. ItemIndex refers to a position in this
        /// list, not in the full one.
        /// </summary>
        private ObservableRangeCollection<StocktakeDetail> m_lstLimitStocktakeDetailList;
        private bool m_blnPiecesDependant;
        private int m_intScannedProductPieces = 0;
        private decimal m_decScannedProductWeight;
        private decimal m_decProductFixedWeight = 0;
        private bool m_blnIsPopupCountInfo;
        private bool m_blnIsUploadingData;
        private bool m_blnIsItemLookup;
        private bool m_blnIsReUpload;
        private bool m_blnIsPromptQty;
        private bool m_blnIsEnteringQtyOnly;
        private bool m_blnIsEnteringWeight;
        private bool m_blnIsItemEdit;
        private bool m_blnIsItemLookupFinished;
        private bool m_blnIsPalletLookup;
        private bool m_blnIsManualEntry; // A configurable feature to set whether or not manual entry is allowed in stocktake.
        private string m_strPlaceholder = "Enter Barcode/Product Code";
        private string m_strHeplerText = "Scan/Enter Barcode or Product Code.";
        private string m_strHint = "Barcode/Product Code";
        private int m_intTotalScannedProduct;
        private bool m_blnProductQtyMakeFocus;
        private bool m_blnProductWgtMakeFocus;
        /// <summary>
        /// Read from the StocktakeAccumulativeQuantities config. During upload it splits traceable
        /// lines that are not pieces-dependent into one record per unit.
        /// </summary>
        private bool m_blnStocktakeAccumulativeQuantities;
        /// <summary>
        /// Read from the StocktakeFixedWeightCalculation config. It hides the weight-type toggle,
        /// changes how ProcessGS1128Code and ProcessShortBarcode stage weight, and makes
        /// CalcFixedWeight always multiply when a fixed weight exists.
        /// </summary>
        private bool m_blnStocktakeFixedWeightCalculation;
        /// <summary>
        /// Index of the swiped row in LimitStocktakeDetailList. Delete, Edit and EditOK read it,
        /// and a stale or out-of-range value throws inside their try blocks.
        /// </summary>
        private int m_intItemIndex;
        private bool m_blnIsSerialLookup;
        #endregion Private Properties

        #region Public Properties
        public enum PromptWeightType
        {
            TotalWeight = 0,
            SingleWeight = 1
        }

        /// <summary>
        /// Shows or hides the single/total weight toggle. Only the IsItemEdit setter drives it.
        /// </summary>
        public bool IsWeightTypeVisible
        {
            get
            {
                return m_blnIsWeightTypeVisible;
            }
            set
            {
                m_blnIsWeightTypeVisible = value;
                RaisePropertyChanged("IsWeightTypeVisible");
            }
        }

        /// <summary>
        /// Selects how CalcFixedWeight treats the entered weight: true means per unit (multiplied
        /// by qty), false means already the total.
        /// </summary>
        public bool IsSingleWeight
        {
            get { return m_blnIsSingleWeight; }
            set
            {
                m_blnIsSingleWeight = value;
                if (m_blnIsSingleWeight)
                {
                    WeightTypeText = "Entered Weight is multiplied by the qty.";
                }
                else
                {
                    WeightTypeText = "Entered Weight is total of the qty.";
                }
                RaisePropertyChanged("IsSingleWeight");
            }
        }

        public string WeightTypeText
        {
            get
            {
                return m_strWeightTypeText;
            }
            set
            {
                m_strWeightTypeText = value;
                RaisePropertyChanged("WeightTypeText");
            }
        }

        /// <summary>
        /// Every assignment, true or false, sets PopupHeight to 300.
        /// </summary>
        public bool IsScanBrokenCarton
        {
            get { return m_blnIsScanBrokenCarton; }
            set
            {
                m_blnIsScanBrokenCarton = value;
                // ShowPopup always sets this flag to false, so each ShowPopup leaves the height at
                // 300 until the caller's own panel flag setter changes it again.
                PopupHeight = 300;
                RaisePropertyChanged("IsScanBrokenCarton");
            }
        }

        public bool BrokenCartonStocktake
        {
            get { return m_blnBrokenCartonStocktake; }
            set
            {
                m_blnBrokenCartonStocktake = value;
                RaisePropertyChanged("BrokenCartonStocktake");
            }
        }

        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged("PopupHeight");
            }
        }

        /// <summary>
        /// Set by ReverseInit, ProcessGS1128Code and ScanBrokenBarcode, and read by InsertRecord
        /// and ViewIsAppearing. ResetProductValue does not clear it.
        /// </summary>
        public bool ProductTraceable
        {
            get { return m_blnProductTraceable; }
            set
            {
                m_blnProductTraceable = value;
                RaisePropertyChanged("ProductTraceable");
            }
        }

        /// <summary>
        /// Setting it true sets the serial picker panel's height to 250. Setting it false leaves
        /// the height unchanged.
        /// </summary>
        public bool IsPopupTraceable
        {
            get { return m_blnIsPopupTraceable; }
            set
            {
                m_blnIsPopupTraceable = value;
                if (value)
                {
                    PopupHeight = 250;
                }
                RaisePropertyChanged("IsPopupTraceable");
            }
        }

        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged("SerialNo");
            }
        }

        /// <summary>
        /// Copies the picked entry's Value into SerialNo. A null pick leaves SerialNo as it was.
        /// </summary>
        public PickerValue PickerSerialNo
        {
            get { return m_pvPickerSerialNo; }
            set
            {
                m_pvPickerSerialNo = value;
                // Null is skipped so that clearing the picker does not erase a serial already
                // chosen or found by SearchSerial.
                if (m_pvPickerSerialNo != null)
                {
                    SerialNo = m_pvPickerSerialNo.Value;
                }
                RaisePropertyChanged("PickerSerialNo");
            }
        }

        public List<PickerValue> SerialList
        {
            get { return m_lstSerialList; }
            set
            {
                m_lstSerialList = value;
                RaisePropertyChanged("SerialList");
            }
        }

        /// <summary>
        /// Subset of SerialList shown in the picker. SearchSerial rebuilds it, and ViewIsAppearing
        /// and ProcessBarcode reset it to the full list.
        /// </summary>
        public List<PickerValue> FilteredSerialList
        {
            get { return m_lstFilteredSerialList; }
            set
            {
                m_lstFilteredSerialList = value;
                RaisePropertyChanged("FilteredSerialList");
            }
        }

        public string ViewTitle
        {
            get { return m_strViewTitle; }
            set
            {
                m_strViewTitle = value;
                RaisePropertyChanged("ViewTitle");
            }
        }

        public string SingleStocktakeCode
        {
            get { return m_strSingleStocktakeCode; }
            set
            {
                m_strSingleStocktakeCode = value;
                RaisePropertyChanged("SingleStocktakeCode");
            }
        }

        public string Placeholder
        {
            get { return m_strPlaceholder; }
            set
            {
                m_strPlaceholder = value;
                RaisePropertyChanged("Placeholder");
            }
        }

        public string HeplerText
        {
            get { return m_strHeplerText; }
            set
            {
                m_strHeplerText = value;
                RaisePropertyChanged("HeplerText");
            }
        }

        public string Hint
        {
            get { return m_strHint; }
            set
            {
                m_strHint = value;
                RaisePropertyChanged("Hint");
            }
        }

        /// <summary>
        /// Loaded from the StocktakeManualEntryActive config. ProcessBarcode rejects non-traceable
        /// products when it is false, and SetConfigsAsync chooses the entry prompt texts from it.
        /// </summary>
        public bool IsManualEntry
        {
            get { return m_blnIsManualEntry; }
            set
            {
                m_blnIsManualEntry = value;
                RaisePropertyChanged("IsManualEntry");
            }
        }

        /// <summary>
        /// CalcFixedWeight reads the backing field directly, so it only multiplies when this value
        /// is above zero.
        /// </summary>
        public decimal ProductFixedWeight
        {
            get { return m_decProductFixedWeight; }
            set
            {
                m_decProductFixedWeight = value;
                RaisePropertyChanged("ProductFixedWeight");
            }
        }

        /// <summary>
        /// Besides storing the flag, the setter decides whether the weight-type toggle appears.
        /// </summary>
        public bool IsItemEdit
        {
            get
            {
                return m_blnIsItemEdit;
            }
            set
            {
                m_blnIsItemEdit = value;

                // The toggle is visible only when fixed-weight calculation is off and no line is
                // being edited. For example, with the config off and IsItemEdit false it becomes
                // visible, and with IsItemEdit true it is hidden.
                if (m_blnStocktakeFixedWeightCalculation == true)
                {
                    IsWeightTypeVisible = false;
                }
                else
                {
                    if (m_blnIsItemEdit == true)
                    {
                        IsWeightTypeVisible = false;
                    }
                    else
                    {
                        IsWeightTypeVisible = true;
                    }
                }

                RaisePropertyChanged("IsItemEdit");
            }
        }

        /// <summary>
        /// Entry that has focus in the popup. Ok, ClosePopUp and EditOK unfocus it when they finish
        /// so the soft keyboard closes.
        /// </summary>
        public CustomSelectAllEntry SelectedEntry
        {
            get { return m_objSelectedEntry; }
            set
            {
                m_objSelectedEntry = value;
                RaisePropertyChanged("SelectedEntry");
            }
        }

        /// <summary>
        /// Bound focus requests for the qty and weight entries. Popup openers set the qty one, and
        /// the closing paths clear both.
        /// </summary>
        public bool ProductQtyMakeFocus
        {
            get { return m_blnProductQtyMakeFocus; }
            set
            {
                m_blnProductQtyMakeFocus = value;
                RaisePropertyChanged("ProductQtyMakeFocus");
            }
        }

        public bool ProductWgtMakeFocus
        {
            get { return m_blnProductWgtMakeFocus; }
            set
            {
                m_blnProductWgtMakeFocus = value;
                RaisePropertyChanged("ProductWgtMakeFocus");
            }
        }

        /// <summary>
        /// Text the user types in the re-upload popup. It is compared with the configured
        /// ShowStocktakePass value.
        /// </summary>
        public string StocktakePassCheck
        {
            get { return m_strStocktakePassCheck; }
            set
            {
                m_strStocktakePassCheck = value;
                RaisePropertyChanged("StocktakePassCheck");
            }
        }

        public string ShowStocktakePass
        {
            get { return m_strShowStocktakePass; }
            set
            {
                m_strShowStocktakePass = value;
                RaisePropertyChanged("ShowStocktakePass");
            }
        }

        public DateTime EndDate
        {
            get { return m_dteEndDate; }
            set
            {
                m_dteEndDate = value;
                RaisePropertyChanged("EndDate");
            }
        }

        public DateTime StartDate
        {
            get { return m_dteStartDate; }
            set
            {
                m_dteStartDate = value;
                RaisePropertyChanged("StartDate");
            }
        }

        /// <summary>
        /// Position of the swiped row in LimitStocktakeDetailList. Delete, Edit and EditOK all
        /// index that list with it.
        /// </summary>
        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        public Stocktake Stocktake
        {
            get { return m_stocktake; }
            set
            {
                m_stocktake = value;
                RaisePropertyChanged("Stocktake");
            }
        }

        public ObservableRangeCollection<StocktakeDetail> StocktakeDetailList
        {
            get { return m_lstStocktakeDetail; }
            set
            {
                m_lstStocktakeDetail = value;
                RaisePropertyChanged("StocktakeDetailList");
            }
        }

        /// <summary>
        /// Stays null until LoadStocktakeDetail creates it, so InsertRecord and the swipe commands
        /// expect Init to have loaded a stocktake.
        /// </summary>
        public ObservableRangeCollection<StocktakeDetail> LimitStocktakeDetailList
        {
            get { return m_lstLimitStocktakeDetailList; }
            set
            {
                m_lstLimitStocktakeDetailList = value;
                RaisePropertyChanged("LimitStocktakeDetailList");
            }
        }

        public DateTime BarcodeDate
        {
            get { return m_dtScannedBarcodeDate; }
            set
            {
                m_dtScannedBarcodeDate = value;
                RaisePropertyChanged("BarcodeDate");
            }
        }

        /// <summary>
        /// Cleared at the end of ProcessBarcode and ProcessPalletID so the entry box is empty for
        /// the next code.
        /// </summary>
        public string EnteredProductCode
        {
            get { return m_strEnteredProductCode; }
            set
            {
                m_strEnteredProductCode = value;
                RaisePropertyChanged("EnteredProductCode");
            }
        }

        public string ProductCode
        {
            get { return m_strScannedProductCode; }
            set
            {
                m_strScannedProductCode = value;
                RaisePropertyChanged("ProductCode");
            }
        }

        public string ProductBarcode
        {
            get { return m_strScannedBarcode; }
            set
            {
                m_strScannedBarcode = value;
                RaisePropertyChanged("ProductBarcode");
            }
        }

        public string ProductFullBarcode
        {
            get { return m_strScannedFullBarcode; }
            set
            {
                m_strScannedFullBarcode = value;
                RaisePropertyChanged("ProductFullBarcode");
            }
        }

        public string ProductDesc
        {
            get { return m_strScannedProductDesc; }
            set
            {
                m_strScannedProductDesc = value;
                RaisePropertyChanged("ProductDesc");
            }
        }

        /// <summary>
        /// Decimal, so fractional quantities can be entered. UploadAsync rounds each line up with
        /// Math.Ceiling before sending it.
        /// </summary>
        public decimal ProductQty
        {
            get { return m_decScannedProductQty; }
            set
            {
                m_decScannedProductQty = value;
                RaisePropertyChanged("ProductQty");
            }
        }

        public bool PiecesDependant
        {
            get { return m_blnPiecesDependant; }
            set
            {
                m_blnPiecesDependant = value;
                RaisePropertyChanged("PiecesDependant");
            }
        }

        public int ProductPieces
        {
            get { return m_intScannedProductPieces; }
            set
            {
                m_intScannedProductPieces = value;
                RaisePropertyChanged("ProductPieces");
            }
        }

        public decimal ProductWeight
        {
            get { return m_decScannedProductWeight; }
            set
            {
                m_decScannedProductWeight = value;
                RaisePropertyChanged("ProductWeight");
            }
        }

        public string ProductSerialNo
        {
            get { return m_strScannedProductSerialNo; }
            set
            {
                m_strScannedProductSerialNo = value;
                RaisePropertyChanged("ProductSerialNo");
            }
        }

        /// <summary>
        /// Always reassigned from StocktakeDetailList.Count after an insert, delete, cancel or
        /// load, never incremented.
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
                RaisePropertyChanged("TotalScannedProduct");
            }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        /// <summary>
        /// Master visibility of the popup. ShowPopup sets it true, and the closing, Ok and edit
        /// paths set it false.
        /// </summary>
        public bool IsPopupCountInfo
        {
            get { return m_blnIsPopupCountInfo; }
            set
            {
                m_blnIsPopupCountInfo = value;
                RaisePropertyChanged("IsPopupCountInfo");
            }
        }

        /// <summary>
        /// Opening the qty/weight panel sets the height to 250 when IsVisionCustom is true and to
        /// 300 otherwise.
        /// </summary>
        public bool IsItemLookup
        {
            get { return m_blnIsItemLookup; }
            set
            {
                m_blnIsItemLookup = value;
                if (value)
                {
                    if (IsVisionCustom)
                    {
                        PopupHeight = 250;
                    }
                    else
                    {
                        PopupHeight = 300;
                    }
                }
                RaisePropertyChanged("IsItemLookup");
            }
        }

        /// <summary>
        /// Setting it true sets the height for the password and date-range panel.
        /// </summary>
        public bool IsReUpload
        {
            get { return m_blnIsReUpload; }
            set
            {
                m_blnIsReUpload = value;
                if (value)
                {
                    PopupHeight = 350;
                }
                RaisePropertyChanged("IsReUpload");
            }
        }

        /// <summary>
        /// Setting it true sets the height of the upload progress panel. ShowUpload sets it and
        /// ShowPopup clears it.
        /// </summary>
        public bool IsUploadingData
        {
            get { return m_blnIsUploadingData; }
            set
            {
                m_blnIsUploadingData = value;
                if (value)
                {
                    PopupHeight = 200;
                }
                RaisePropertyChanged("IsUploadingData");
            }
        }

        /// <summary>
        /// When true, ProcessShortBarcode and ProcessGS1128Code open the qty/weight popup instead
        /// of inserting at once. SetConfigsAsync forces it on for IsVisionCustom.
        /// </summary>
        public bool IsPromptQty
        {
            get { return m_blnIsPromptQty; }
            set
            {
                m_blnIsPromptQty = value;
                RaisePropertyChanged("IsPromptQty");
            }
        }

        public bool IsEnteringQtyOnly
        {
            get { return m_blnIsEnteringQtyOnly; }
            set
            {
                m_blnIsEnteringQtyOnly = value;
                RaisePropertyChanged("IsEnteringQtyOnly");
            }
        }

        public bool IsEnteringWeight
        {
            get { return m_blnIsEnteringWeight; }
            set
            {
                m_blnIsEnteringWeight = value;
                RaisePropertyChanged("IsEnteringWeight");
            }
        }

        /// <summary>
        /// Set by ReverseInit after a product is picked on the lookup page. ViewIsAppearing reads
        /// it to open the follow-up popup and then clears it.
        /// </summary>
        public bool IsItemLookupFinished
        {
            get { return m_blnIsItemLookupFinished; }
            set
            {
                m_blnIsItemLookupFinished = value;
                RaisePropertyChanged("IsItemLookupFinished");
            }
        }

        /// <summary>
        /// When set, BarcodeEnteredCommand treats typed text as a pallet ID.
        /// </summary>
        public bool IsPalletLookup
        {
            get { return m_blnIsPalletLookup; }
            set
            {
                m_blnIsPalletLookup = value;
                RaisePropertyChanged("IsPalletLookup");
            }
        }

        /// <summary>
        /// When set, and IsPalletLookup is not, BarcodeEnteredCommand treats typed text as a serial
        /// number.
        /// </summary>
        public bool IsSerialLookup
        {
            get { return m_blnIsSerialLookup; }
            set
            {
                m_blnIsSerialLookup = value;
                RaisePropertyChanged("IsSerialLookup");
            }
        }
        #endregion Public Properties

        #region Event Handler
        /// <summary>
        /// 1
        /// Method that listens for the barcode to be scanned
        /// </summary>
        /// <param name="strBarcode">Barcode that was scanned</param>
        /// <param name="strSymbologyName">Symbology of hte barcode, the scanner dosen't work without it</param>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // Because the handler is async void, a scan that arrives while another is still
            // awaiting finds the flag set and is dropped.
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    if (!IsVisionCustom)
                    {
                        // Scans shorter than 8 characters are refused outside IsVisionCustom. The
                        // AlertException is caught below and shown as a scanner event error.
                        if (strBarcode.Length < 8) // For barcodes like EAN13, EAN8
                        {
                            throw new AlertException("Partial Barcode Scan Error!");
                        }
                    }

                    // The symbology name is passed on so BarcodeHelper.ParseBarcode can read the
                    // barcode by its type.
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                catch (Exception ex)
                {
                    await Error("Error", "Scanner Event Error: " + ex.Message, "Ok");
                }
                finally
                {
                    // The flag is cleared in finally, unless the page was hidden meanwhile, so a
                    // failed scan does not block the scanner for good.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }//if (!m_blnScannerBusy)
        }
        #endregion Event Handler

        #region Commands
        /// <summary>
        /// 2
        /// Command when storer manually enters the barcode in the entry
        /// </summary>
        public Command<string> BarcodeEnteredCommand
        {
            get
            {
                // A new Command is created on each get, so each binding read gets its own
                // instance.
                return new Command<string>(async (strBarcode) =>
                {
                    try
                    {
                        // Typed entries skip the length check that BarcodeScanned applies. A null
                        // parameter throws on Trim and ends up in the catch below.
                        if (strBarcode.Trim() == "")
                        {
                            await Error("Error", "Please enter Barcode or Product Code!", "OK");
                            return;
                        }

                        // Typed text is routed by the lookup mode: pallet ID, then serial number,
                        // otherwise a barcode or product code with an empty symbology name.
                        if (IsPalletLookup)
                        {
                            await ProcessPalletID(strBarcode);
                        }
                        else if (IsSerialLookup)
                        {
                            await EnterSerial(strBarcode);
                        }
                        else
                        {
                            await ProcessBarcode(strBarcode, "");
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured processing barcode!", true);
                    }
                });
            }
        }

        /// <summary>
        /// 3
        /// Command to upload stocktake
        /// </summary>
        public Command UploadStocktakeCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 4
        /// Command to upload stocktake
        /// </summary>
        public Command OKCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 5
        /// Commmand to clsoe the popup
        /// </summary>
        public Command ClosePopUpCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 6
        /// Command to lookup for a new product item
        /// </summary>
        public Command ItemLookupCommand
        {
            get
            {
                return new Command(async () =>
                    {
                        try
                        {
                            // IsPopupCountInfo is passed as init data. The chosen Product comes
                            // back through ReverseInit, which sets IsItemLookupFinished again.
                            await CoreMethods.PushPageModel<ProductPageModel>(this.IsPopupCountInfo);
                            // Clears any stale flag so ViewIsAppearing opens the popup only after
                            // ReverseInit has returned a product.
                            this.IsItemLookupFinished = false;
                        }
                        catch (Exception ex)
                        {
                            await Error("Error", ex.Message, "OK");
                        }
                    });
            }
        }

        /// <summary>
        /// 7
        /// Command to prompt for re-upload of stocktake if they have uploaded more than once
        /// </summary>
        public Command ReUploadCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 8
        /// Command to re-upload stocktake without clearing previous uploads
        /// </summary>
        public Command ReUploadNoClearCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 9
        /// Command to delete Stocktake Item
        /// </summary>
        public Command<object> DeleteStocktakeCommand
        {
            get
            {
                // Deletes the swiped line after confirmation. ScreenFinished in finally runs even
                // when the user answers No.
                return new Command<object>(async (object obj) =>
                {
                    try
                    {
                        StocktakeDetail sdDetail;

                        if (await Alert("Confirmation", "Are you sure you want to delete it?", "Yes", "No"))
                        {
                            await ScreenLoading("Please Wait ...");
                            // The row is taken from the display list by ItemIndex and matched to
                            // the full list by ID, because the two lists differ in length and
                            // order of trimming.
                            var objStocktakeDetailList = LimitStocktakeDetailList[this.ItemIndex];

                            sdDetail = this.StocktakeDetailList.Where(c => c.ID == objStocktakeDetailList.ID).FirstOrDefault<StocktakeDetail>();

                            LimitStocktakeDetailList.Remove(objStocktakeDetailList);

                            // Removal from the full list and the local database happens only when
                            // the ID is found there. The display row has already been removed
                            // either way.
                            if (sdDetail != null)
                            {
                                this.StocktakeDetailList.Remove(sdDetail);
                                await App.Database.DeleteStocktakeDetail(sdDetail);
                            }

                            // The total is reread from the full list, so it reflects the
                            // database-backed rows, not the capped display list.
                            this.TotalScannedProduct = this.StocktakeDetailList.Count;
                        }

                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured deleting stocktake!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// 10
        /// Command to Edit Stocktake Item
        /// </summary>
        public Command<object> EditStocktakeCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 11
        /// Command for Edit OK Button
        /// </summary>
        public Command EditOKCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// 12
        /// Search serial numbers
        /// </summary>
        public Command<string> SearchSerialCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// Case-insensitive substring filter over SerialList. Empty text matches every entry,
        /// because every string contains "". The first match becomes SerialNo, or SerialNo becomes
        /// "" when nothing matches.
        /// </summary>
        private async void SearchSerial(string strText)
        {
            await ScreenLoading("Loading...");
            try
            {
                FilteredSerialList = SerialList.Where(s => s.Value.ToUpper().Contains(strText.ToUpper())).ToList();
                if (FilteredSerialList.Count > 0)
                {
                    SerialNo = FilteredSerialList[0].Value;
                }
                else
                {
                    SerialNo = "";
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to filter serial numbers!", true);
                ScreenFinished();
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// 13
        /// Command to insert traceable item
        /// </summary>
        public Command TraceableCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// Finishes the serial picker popup. It looks up SerialNo on SQL Server, builds a barcode
        /// entity from the transaction and the local product, stages it, and inserts it as one
        /// line.
        /// </summary>
        private async void Traceable()
        {
            await ScreenLoading("Loading...");

            // The command is disabled for the whole lookup and re-enabled in finally, so a double
            // tap cannot insert the same serial twice.
            m_blnTraceableCommandCanExecute = false;
            TraceableCommand.ChangeCanExecute();
            try
            {
                ProductBarcodeEntity pbeEntity = null;

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        // Checked after the connection is opened. The finally block below still
                        // closes the connection when this check throws.
                        if (string.IsNullOrWhiteSpace(this.SerialNo))
                        {
                            throw new AlertException("Serial No is invalid!");
                        }

                        // The serial is looked up with the string overload, unlike EnterSerial,
                        // which converts it to a long first.
                        Transaction transaction = DBSQLTransaction.GetTransactionByID(scConnection, this.SerialNo);

                        if (transaction == null)
                        {
                            throw new AlertException("Serial No (" + this.SerialNo + ") not found!");
                        }

                        // The product must exist locally with the transaction's code. Otherwise
                        // the user is told which code is missing.
                        Product productDetails = App.Database.GetProduct(transaction.ProductCode, true);
                        if (productDetails == null)
                        {
                            throw new AlertException("Product Code (" + transaction.ProductCode + ") not found!");
                        }

                        // FullBarcode is rebuilt from the product EAN, the transaction's net
                        // weight and its ID. That string is the line's duplicate key and its
                        // stored barcode.
                        pbeEntity = new ProductBarcodeEntity()
                        {
                            ProductCode = productDetails.ProductCode,
                            ProductEANBarcode = productDetails.ProductEANBarcode,
                            ProductDescription = productDetails.ProductDescription,
                            FullBarcode = Converters.MergetoEANBarcode(productDetails.ProductEANBarcode, transaction.TransactionNetWeight, transaction.TransactionID.ToString()),
                            UseBy = transaction.TransactionExpiryDate,
                            ProductQty = transaction.TransactionPieces,
                            ProductWeight = transaction.TransactionNetWeight,
                            ProductSerialNo = transaction.TransactionID.ToString(),
                            ProductExternalSerialNo = this.SerialNo,
                            PackedDate = transaction.TransactionDateTime,
                            ProductionDate = transaction.TransactionDateTime,
                            IsPallet = false,
                            ProductFixedWeight = productDetails.ProductFixWeight,
                            ProductMinWeight = productDetails.ProductMinWeight,
                            ProductTraceble = productDetails.ProductTraceble
                        };
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }

                if (pbeEntity != null)
                {
                    string strFullBarcode = pbeEntity.FullBarcode;
                    int intBarcodeLength = strFullBarcode.Length;

                    if (!string.IsNullOrWhiteSpace(pbeEntity.ProductSerialNo))
                    {
                        // A serial already counted is detected by comparing the rebuilt barcode
                        // with OriginalBarcode of every line, and the insert is skipped.
                        if (StocktakeDetailList.Where(c => c.OriginalBarcode == strFullBarcode).FirstOrDefault<StocktakeDetail>() != null)
                        {
                            await Error("Error", "This barcode is already scanned!", "OK");
                            return;
                        }
                    }

                    this.ProductCode = pbeEntity.ProductCode;
                    this.ProductDesc = pbeEntity.ProductDescription;
                    this.ProductBarcode = pbeEntity.ProductEANBarcode;
                    this.ProductSerialNo = pbeEntity.ProductSerialNo;
                    this.ProductWeight = pbeEntity.ProductWeight;
                    if (pbeEntity.ProductFixedWeight.HasValue)
                    {
                        this.ProductFixedWeight = pbeEntity.ProductFixedWeight.Value;
                    }
                    else
                    {
                        this.ProductFixedWeight = 0;
                    }
                    this.PiecesDependant = pbeEntity.PiecesDependant;
                    this.ProductPieces = pbeEntity.Pieces;
                    // With fixed-weight calculation on, ProductQty is not touched here, so the
                    // line keeps whatever qty is currently staged.
                    if (m_blnStocktakeFixedWeightCalculation)
                    {
                        await InsertRecord(strFullBarcode);
                    }
                    else
                    {
                        // Otherwise a transaction with more than one piece is counted as that many
                        // units (for example, 6 pieces gives qty 6), and anything else counts as
                        // 1.
                        if (pbeEntity.ProductQty > 1)
                        {
                            this.ProductQty = Converters.ConvertToInteger(pbeEntity.ProductQty.ToString());
                        }
                        else
                        {
                            this.ProductQty = 1;
                        }
                        await InsertRecord(strFullBarcode);
                    }
                }
                else
                {
                    throw new AlertException("Failed to process serial no!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Failed to enter a serial no!", true);
            }
            finally
            {
                // Runs even after the duplicate return above, so the command is always re-enabled
                // and the loading screen closed.
                m_blnTraceableCommandCanExecute = true;
                TraceableCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        /// <summary>
        /// 14
        /// Command for Abort
        /// </summary>
        public Command AbortCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// The setter also refreshes AbortCommand. The null check covers assignment before the
        /// constructor has created the command.
        /// </summary>
        public bool AbortCommandCanExecute
        {
            get
            {
                return m_blnAbortCommandCanExecute;
            }
            set
            {
                m_blnAbortCommandCanExecute = value;
                if (AbortCommand != null)
                {
                    AbortCommand.ChangeCanExecute();
                }
                RaisePropertyChanged("AbortCommandCanExecute");
            }
        }

        /// <summary>
        /// Only raises flags. OnProcessingRecords and OnSqlRowsCopied read them on their next
        /// callback, and OnSqlRowsCopied turns them into a bulk-copy abort. HideUpload re-enables
        /// the button.
        /// </summary>
        private void Abort()
        {
            AbortCommandCanExecute = false;
            AbortProgressBar = true;
            AbortSecondProgressBar = true;
        }
        #endregion Commands

        #region Constructor
        /// <summary>
        /// 15
        /// Constructor
        /// </summary>
        public StocktakePageModel()
    : base()
        {
            // Scanning starts unblocked. ViewIsDisappearing and ViewIsAppearing then toggle this
            // flag with the page's visibility.
            m_blnScannerBusy = false;

            // Setting up config for Stocktake page

            IsSingleWeight = AppSettings.Instance.StocktakeIsSingleWeight;

            // Only the full list exists after construction. The display list is created by
            // LoadStocktakeDetail in Init.
            m_lstStocktakeDetail = new ObservableRangeCollection<StocktakeDetail>();
            EditStocktakeCommand = new Command<object>(EditStocktake);
            EditOKCommand = new Command(EditOK);
            OKCommand = new Command(Ok);
            ClosePopUpCommand = new Command(ClosePopUp);
            // The upload, re-upload and abort commands get CanExecute predicates that read the
            // flags their handlers toggle while running.
            UploadStocktakeCommand = new Command(UploadStocktake, () => m_blnUploadStocktakeCommandCanExecute);
            ReUploadCommand = new Command(ReUpload, () => m_blnReUploadCommandCanExecute);
            ReUploadNoClearCommand = new Command(ReUploadNoClear, () => m_blnReUploadNoClearCommandCanExecute);
            SearchSerialCommand = new Command<string>(SearchSerial);
            TraceableCommand = new Command(Traceable, () => m_blnTraceableCommandCanExecute);
            CompleteBrokenCartonCommand = new Command(CompleteBrokenCarton);
            CancelBrokenCartonCommand = new Command(CancelBrokenCarton);
            AbortCommand = new Command(Abort, () => m_blnAbortCommandCanExecute);
        }
        #endregion Constructor

        #region Overrides
        /// <summary>
        /// 16
        /// Method called when the ViewModel gets loaded.
        /// </summary>
        /// <param name="initData">Data paassed in when initialize</param>
        public override async void Init(object initData)
        {
            // The loading screen covers both the config reads and the detail load, and finally
            // always dismisses it.
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                // Configs are read first so every feature flag and prompt text is set before any
                // detail is loaded or scanned.
                await SetConfigsAsync();

                // Only a Stocktake argument loads data. With anything else, Stocktake and the
                // display list stay unset.
                if (initData is Stocktake)
                {
                    Stocktake = initData as Stocktake;

                    if (Stocktake.SingleStocktake)
                    {
                        ViewTitle = "Single Stocktake";
                    }
                    else
                    {
                        ViewTitle = "Stocktake";
                    }


                    await LoadStocktakeDetail();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial loading data!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Method called that gets that calls back into the ViewModel the results of the search
        /// </summary>
        /// <param name="returnedData"></param>
        public override async void ReverseInit(object returnedData)
        {
            // Receives the Product chosen on the lookup page and stages it with qty 1 and weight
            // 0. The popup itself opens later, in ViewIsAppearing.
            base.ReverseInit(returnedData);
            try
            {
                // For a single stocktake, a product other than the elected one throws here. The
                // catch shows the message and nothing is staged.
                if (returnedData is Product)
                {
                    Product p = returnedData as Product;

                    //Single Stocktake
                    CheckSingleStocktake(p.ProductCode);

                    this.ProductCode = p.ProductCode;
                    this.ProductBarcode = p.ProductEANBarcode;
                    this.ProductDesc = p.ProductDescription;
                    this.ProductQty = 1;
                    this.ProductWeight = 0;
                    this.PiecesDependant = p.ProductPiecesDependent;
                    this.ProductPieces = p.ProductPieces;
                    if (p.ProductFixWeight.HasValue)
                    {
                        this.ProductFixedWeight = p.ProductFixWeight.Value;
                    }
                    else
                    {
                        this.ProductFixedWeight = 0;
                    }
                    this.ProductTraceable = p.ProductTraceble;
                    this.IsItemLookupFinished = true;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting product data!", true);
            }
        }

        /// <summary>
        /// 17
        /// Method that overides the base view is appearing event
        /// </summary>
        /// <param name="sender">Object sent to the method</param>
        /// <param name="e">Event Arguments</param>
        protected async override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Returning to the page unblocks the scanner, which ViewIsDisappearing had blocked.
            base.ViewIsAppearing(sender, e);
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
            // True only after ReverseInit has staged a looked-up product. In that case the
            // follow-up popup is opened here.
            if (this.IsItemLookupFinished)
            {
                await ScreenLoading("Loading...");

                await Task.Delay(1500);

                // A traceable product is given a serial picker filled from SQL Server when
                // serial-less traceable items are accepted. Otherwise the qty/weight panel opens
                // with the qty entry focused.
                if (ProductTraceable && AppSettings.Instance.AcceptTraceableNoSerial)
                {
                    this.SerialList = DBSQLTransaction.GetExternalSerialPickerList(ProductCode);
                    this.FilteredSerialList = this.SerialList;
                    if (FilteredSerialList.Count > 0)
                    {
                        this.SerialNo = this.FilteredSerialList[0].Value;
                    }
                    else
                    {
                        this.SerialNo = "";
                    }
                    // ShowPopup clears every panel flag, so the wanted panel flag must be set
                    // after it, as here.
                    ShowPopup("Serial Number");
                    this.IsPopupTraceable = true;
                    this.IsUploadingData = false;
                    this.IsItemLookupFinished = false;
                }
                else
                {
                    ShowPopup("Information");
                    this.IsItemLookup = true;
                    this.IsUploadingData = false;
                    this.IsItemLookupFinished = false;
                    this.ProductQtyMakeFocus = true;
                }
                ScreenFinished();
            }
        }

        /// <summary>
        /// Method that override the base view is disappearing event
        /// </summary>
        /// <param name="sender">Object sent to the method</param>
        /// <param name="e">Event Arguments</param>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Blocks scans while the page is hidden. ViewIsAppearing unblocks them.
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        public delegate void ProgressHandler(object sender, ProgressEventArgs e);

        // Your own EventArgs type.
        public class ProgressEventArgs : EventArgs
        {
            /// <summary>
            /// Current step and total reported by the bulk insert through OnProcessingRecords.
            /// </summary>
            public int Progress { get; private set; }
            public int Total { get; private set; }

            public ProgressEventArgs(int intProgress, int intTotal)
            {
                this.Progress = intProgress;
                this.Total = intTotal;
            }
        }
        #endregion Overrides

        #region Methods
        /// <summary>
        /// 18
        /// Ok operation
        /// </summary>
        private async void Ok()
        {
            // Confirms the qty/weight popup: validates both values, applies CalcFixedWeight,
            // builds the stored barcode from the final weight and inserts the line.
            try
            {
                await ScreenLoading("Please wait...");

                string strQty = this.ProductQty.ToString();
                string strWeight = this.ProductWeight.ToString();

                // Both numbers are checked by formatting them as strings and testing them with
                // GeneralMethods.IsDecimal.
                if (strQty.Length == 0 || !GeneralMethods.IsDecimal(this.ProductQty.ToString()))
                {
                    throw new AlertException("Invalid Qty!");
                }

                if (strWeight.Length == 0 || !GeneralMethods.IsDecimal(this.ProductWeight.ToString()))
                {
                    throw new AlertException("Invalid Weight!");
                }

                //Calculate final weight
                CalcFixedWeight();

                // Called after CalcFixedWeight so the barcode carries the final weight. For
                // example, with single weight on, 2.5 entered and qty 4, the line and its barcode
                // get 10.0.
                string strReprintedBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductWeight, this.ProductSerialNo);

                // The Homestyle form encodes qty and weight and leaves out the serial.
                if (IsHomestyle == true) // Regenerate a new Homestyle barcode
                {
                    strReprintedBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductQty, this.ProductWeight, "");
                }

                await InsertRecord(strReprintedBarcode);

                // The popup closes and staging is cleared only after a successful insert. A
                // failure leaves the values for another try.
                this.IsPopupCountInfo = false;
                ResetProductValue();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing qty and weight!", true);
            }
            finally
            {
                ScreenFinished();
                this.ProductQtyMakeFocus = false;
                this.ProductWgtMakeFocus = false;
                if (this.SelectedEntry != null)
                {
                    this.SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// 19
        /// Closes the popup action
        /// </summary>
        private async void ClosePopUp()
        {
            // Also called at the start of ProcessBarcode, so a new scan closes any open popup
            // before it is handled.
            try
            {
                this.ProductQtyMakeFocus = false;
                this.ProductWgtMakeFocus = false;
                this.IsPopupCountInfo = false;
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
            finally
            {
                if (this.SelectedEntry != null)
                {
                    this.SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// Uploads Stocktake, asking how to handle a stocktake that was already uploaded
        /// </summary>
        private async void UploadStocktake()
        {
            // Disabling the command first stops a second tap from starting a parallel upload.
            // Finally re-enables it on every path.
            try
            {
                m_blnUploadStocktakeCommandCanExecute = false;
                UploadStocktakeCommand.ChangeCanExecute();

                //Check network connection before uploading
                if (!NetworkConnection.CheckNetwork())
                {
                    throw new AlertException("Unable to connect to SQL Server, Please check Wifi...");
                }

                ProgressFinished = false;
                ProgressProcess = 0;

                // An empty stocktake is refused with a message and nothing is sent. The return
                // still passes through finally.
                if (this.StocktakeDetailList.Count == 0)
                {
                    await Error("Error", "There is no item in the stocktake list.\r\n\r\nPlease scan/enter it!", "OK");

                    return;
                }

                // A stocktake already uploaded is checked on the server for an existing stocktake
                // at the same location within the DayMin/DayMax range of its DateEntered.
                if (this.Stocktake.IsUploaded)
                {
                    DateTime dteDayMax = this.Stocktake.DateEntered.Value.DayMax();
                    DateTime dteDayMin = this.Stocktake.DateEntered.Value.DayMin();

                    if (DBSQLStocktake.CheckStocktake(MyDeclaration.SQLConnectionString, dteDayMin, dteDayMax, this.Stocktake.StocktakeLocationID))
                    {
                        // The user chooses Append (upload again alongside the existing rows) or
                        // Clear (open the password and date-range popup for ReUpload). Cancel or
                        // dismissing the sheet does nothing.
                        string strAction = await CoreMethods.DisplayActionSheet("Stocktake Detected!", "Cancel", null, "Append", "Clear");

                        if (strAction == "Clear")
                        {
                            // Clear starts the delete range at today's bounds and blanks the
                            // password field before showing the re-upload panel.
                            this.EndDate = DateTime.Now.DayMax();
                            this.StartDate = DateTime.Now.DayMin();
                            this.StocktakePassCheck = "";
                            ShowPopup("Clear Duplicate Stocktake!");
                            this.IsReUpload = true;
                        }
                        else if (strAction == "Append")
                        {
                            await UploadAsync();
                        }
                    }
                    else
                    {
                        await UploadAsync();
                    }
                }
                else
                {
                    await UploadAsync();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured uploading stocktake!", true);
            }
            finally
            {
                m_blnUploadStocktakeCommandCanExecute = true;
                UploadStocktakeCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// 20
        /// Re-uploads Stocktake if they have not uploaded before
        /// </summary>
        private async void ReUpload()
        {
            try
            {
                m_blnReUploadCommandCanExecute = false;
                ReUploadCommand.ChangeCanExecute();

                // The typed password must equal the configured value exactly. A mismatch is
                // reported as "Password Invalid!".
                if (this.ShowStocktakePass == this.StocktakePassCheck)
                {
                    // Deletes the server stocktakes for this location in the chosen date range
                    // before the upload command runs again.
                    DBSQLStocktake.DeleteStocktakes(MyDeclaration.SQLConnectionString, StartDate.DayMin(), EndDate.DayMax(), this.Stocktake.StocktakeLocationID);
                    this.IsPopupCountInfo = false;
                    // Runs the upload command again with all its checks. Because UploadStocktake
                    // is async void, this method's finally runs before that upload finishes.
                    this.UploadStocktakeCommand.Execute(this);
                }
                else
                {
                    throw new AlertException("Password Invalid!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured re-uploading stocktake!", true);
            }
            finally
            {
                m_blnReUploadCommandCanExecute = true;
                ReUploadCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// 21
        /// Re-uploads Stocktake without clearing previous stocktake
        /// </summary>
        private async void ReUploadNoClear()
        {
            try
            {
                m_blnReUploadNoClearCommandCanExecute = false;
                ReUploadNoClearCommand.ChangeCanExecute();

                // Same password rule as ReUpload, but nothing is deleted and the server duplicate
                // prompt is skipped, going straight to UploadAsync after the network and
                // empty-list checks.
                if (this.ShowStocktakePass == this.StocktakePassCheck)
                {
                    this.IsPopupCountInfo = false;

                    //Check network connection before uploading
                    if (!NetworkConnection.CheckNetwork())
                    {
                        throw new AlertException("Unable to connect to SQL Server, Please check Wifi...");
                    }

                    ProgressFinished = false;
                    ProgressProcess = 0;


                    if (this.StocktakeDetailList.Count == 0)
                    {
                        await Error("Error", "There is no item in the stocktake list.\r\n\r\nPlease scan/enter it!", "OK");

                        return;
                    }

                    await UploadAsync();
                }
                else
                {
                    throw new AlertException("Password Invalid!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured re-uploading stocktake!", true);
            }
            finally
            {
                m_blnReUploadNoClearCommandCanExecute = true;
                ReUploadNoClearCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// 22
        /// Checks the product code against the elected single stocktake product code
        /// </summary>
        private void CheckSingleStocktake(string strProductCode)
        {
            // Only for a single stocktake: the first code checked becomes the elected code, and
            // any later code that is not exactly equal (case-sensitive) throws. For example, after
            // "A100" is elected, "a100" is rejected.
            if (this.Stocktake.SingleStocktake)
            {
                if (string.IsNullOrWhiteSpace(SingleStocktakeCode))
                {
                    this.SingleStocktakeCode = strProductCode;
                }
                else
                {
                    if (strProductCode != this.SingleStocktakeCode)
                    {
                        throw new AlertException("Product Code (" + strProductCode + ") is different to the elected Product Code (" + this.SingleStocktakeCode + ")");
                    }
                }
            }
        }

        /// <summary>
        /// 23
        /// Method to edit stocktake
        /// </summary>
        private async void EditStocktake(object obj)
        {
            // Opens the edit panel for the swiped line with its description, qty and weight.
            // Staging is reset first, so ProductBarcode and serial stay blank while editing.
            StocktakeDetail sdDetail;

            try
            {
                (obj as Syncfusion.ListView.XForms.SfListView).ResetSwipe(false);

                ResetProductValue();

                var objStocktakeDetailList = LimitStocktakeDetailList[this.ItemIndex];

                sdDetail = this.StocktakeDetailList.Where(c => c.ID == objStocktakeDetailList.ID).FirstOrDefault<StocktakeDetail>();

                if (sdDetail == null)
                {
                    throw new AlertException("Unable to find Stocktake item");
                }
                else
                {
                    this.ProductDesc = sdDetail.ProductDescription;
                    this.ProductQty = sdDetail.Qty;
                    this.ProductWeight = sdDetail.Weight;
                    ShowPopup("Edit");
                    this.IsItemLookup = true;
                    this.IsItemEdit = true;
                    this.ProductQtyMakeFocus = true;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured editing stocktake line item!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// 24
        /// Method to Edit OK
        /// </summary>
        private async void EditOK()
        {
            // Saves the edited qty and weight, rebuilds the line's barcode from its stored EAN and
            // serial, and updates the database row.
            StocktakeDetail sdDetail;
            try
            {
                await ScreenLoading("Please Wait ...");

                var objStocktakeDetailList = LimitStocktakeDetailList[this.ItemIndex];

                sdDetail = this.StocktakeDetailList.Where(c => c.ID == objStocktakeDetailList.ID).FirstOrDefault<StocktakeDetail>();

                if (sdDetail == null)
                {
                    throw new AlertException("Unable to find Stocktake item");
                }
                else
                {
                    // InsertRecord and LoadStocktakeDetail put the same instance into both lists,
                    // so these paired writes normally set one object.
                    objStocktakeDetailList.Qty = this.ProductQty;
                    sdDetail.Qty = this.ProductQty;

                    objStocktakeDetailList.Weight = this.ProductWeight;
                    sdDetail.Weight = this.ProductWeight;

                    // Broken-carton lines keep qty, weight and carton serial in their barcode.
                    // Other lines use weight and serial, or the Homestyle qty-and-weight form
                    // without serial.
                    if (objStocktakeDetailList.BrokenCarton)
                    {
                        string strBarcode = Converters.MergetoEANBarcode(sdDetail.ProductBarcode, sdDetail.Qty, sdDetail.Weight, sdDetail.SerialNo);

                        objStocktakeDetailList.BarcodeScanned = strBarcode;
                        objStocktakeDetailList.OriginalBarcode = strBarcode;
                        sdDetail.BarcodeScanned = strBarcode;
                        sdDetail.OriginalBarcode = strBarcode;
                    }
                    else
                    {
                        string strRegeneratedBarcode = Converters.MergetoEANBarcode(sdDetail.ProductBarcode, sdDetail.Weight, sdDetail.SerialNo);

                        if (IsHomestyle == true) // Regenerate a new Homestyle barcode
                        {
                            strRegeneratedBarcode = Converters.MergetoEANBarcode(sdDetail.ProductBarcode, sdDetail.Qty, sdDetail.Weight, "");
                        }

                        objStocktakeDetailList.BarcodeScanned = strRegeneratedBarcode;
                        objStocktakeDetailList.OriginalBarcode = strRegeneratedBarcode;
                        sdDetail.BarcodeScanned = strRegeneratedBarcode;
                        sdDetail.OriginalBarcode = strRegeneratedBarcode;
                    }

                    await App.Database.UpdateStocktakeDetail(sdDetail);
                }

                this.IsPopupCountInfo = false;
                ResetProductValue();

                this.ProductQtyMakeFocus = false;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured editing stocktake line item!", true);
            }
            finally
            {
                ScreenFinished();
                if (this.SelectedEntry != null)
                {
                    this.SelectedEntry.Unfocus();
                }
            }
        }

        /// <summary>
        /// 25
        /// Uploads Stocktake to the SQL Server Database
        /// </summary>
        private async Task UploadAsync()
        {
            // Confirms with the user, expands the details into the list to send, then bulk-inserts
            // that list and a log entry in one SQL transaction. Only when all of it commits is the
            // stocktake marked uploaded and the page popped.
            List<StocktakeDetail> lstDetail;
            SqlConnection scConnection = null;
            SqlTransaction stTransaction = null;

            try
            {
                lstDetail = new List<StocktakeDetail>();
                bool blnError = false;
                bool blnUpload;

                // Answering NO returns without showing progress, but finally still runs
                // HideUpload.
                blnUpload = await Alert("Confirmation", "Are you sure you want to finish and upload this stocktake", "YES", "NO");
                if (blnUpload == true)
                {
                    await ShowUpload();

                    for (int i = 0, loopTo = this.StocktakeDetailList.Count; i < loopTo; i++)
                    {
                        var sdDetail = this.StocktakeDetailList[i];

                        bool blnProductTraceable = true;
                        bool blnPiecesDependent = false;

                        // A product missing from the local database is treated as traceable and
                        // not pieces-dependent.
                        Product objProduct = App.Database.GetProduct(sdDetail.ProductCode, true);
                        if (objProduct != null)
                        {
                            blnProductTraceable = objProduct.ProductTraceble;
                            blnPiecesDependent = objProduct.ProductPiecesDependent;
                        }

                        // Fractional quantities are rounded up on the in-memory detail itself: for
                        // example, 2.3 becomes 3.
                        sdDetail.Qty = Math.Ceiling(sdDetail.Qty);

                        // Non-traceable lines are always split per unit. Traceable lines are split
                        // only when accumulative quantities are on and the product is not
                        // pieces-dependent. All other lines are sent whole.
                        if (blnProductTraceable == false)
                        {
                            UploadPerRecord(lstDetail, sdDetail);
                        }
                        else
                        {
                            if ((m_blnStocktakeAccumulativeQuantities == true) && (blnPiecesDependent == false))
                            {
                                UploadPerRecord(lstDetail, sdDetail);
                            }
                            else
                            {
                                UploadOneRecord(lstDetail, sdDetail);
                            }
                        }
                    }

                    scConnection = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString);
                    using (scConnection)
                    {
                        await scConnection.OpenAsync();
                        // Everything sent, including the log row, shares this transaction, so a
                        // failure at any step can be rolled back as one.
                        stTransaction = scConnection.BeginTransaction("UploadStocktakeTransaction");
                        try
                        {
                            if (AppSettings.Instance.UploadFullStocktake == true)
                            {
                                // The bulk insert runs on a worker thread. Its two callbacks
                                // therefore marshal their UI updates through
                                // Device.BeginInvokeOnMainThread.
                                await Task.Run(async () =>
                                {
                                    await DBSQLStocktake.FullInsertStocktakeBulk(scConnection, stTransaction, Stocktake, lstDetail, 100, OnSqlRowsCopied, OnProcessingRecords);
                                });
                            }
                            else
                            {
                                await Task.Run(async () =>
                                {
                                    await DBSQLStocktake.InsertStocktakeBulk(scConnection, stTransaction, Stocktake, lstDetail, 100, OnSqlRowsCopied, OnProcessingRecords);
                                });
                            }

                            await DBSQLLog.LogStocktakeAsync(scConnection, stTransaction, Stocktake);

                            stTransaction.Commit();

                        }
                        catch (Exception ex)
                        {
                            // blnError keeps the stocktake from being marked uploaded and the page
                            // from closing after a failed or aborted copy.
                            blnError = true;
                            try
                            {
                                // A rollback failure is reported separately, and then the original
                                // error is reported too.
                                stTransaction.Rollback();
                            }
                            catch (Exception ex2)
                            {
                                await ManageExceptions(ex2, "An error has occured uploading stocktake!", true);
                            }

                            await ManageExceptions(ex, "An error has occured uploading stocktake!", true);
                        }
                        finally
                        {
                            stTransaction.Dispose();
                        }
                        scConnection.Close();
                    }

                    if (blnError == false)
                    {
                        // The local stocktake is marked uploaded only after commit, and the page
                        // is popped with it as the result.
                        Stocktake.DateUploaded = DateTime.Now;
                        Stocktake.IsUploaded = true;
                        await App.Database.UpdateStocktake(Stocktake);

                        await Alert("Upload", "Upload Completed!", "Ok");
                        await CoreMethods.PopPageModel(Stocktake, false, true);
                    }
                }

            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                HideUpload();
            }
        }

        /// <summary>
        /// 26
        /// Method for processing records
        /// </summary>
        /// <param name="sender">Object sent to the method</param>
        /// <param name="e">Event Arguments</param>
        private void OnProcessingRecords(object sender, ProgressEventArgs e)
        {
            // While an abort is pending, the bar shows the current step minus 100, clamped at 0.
            // For example, 350 shows "Cancelling..." at 250, and 40 shows "Cancelled" at 0. This
            // only changes the display and does not stop processing.
            if (this.AbortProgressBar == true)
            {
                int intCurrProgress = (int)this.ProgressProcess - 100;

                //Not sure why this happens (Was present in previous version, no repro at time of re-write)
                if (intCurrProgress < 0)
                {
                    intCurrProgress = 0;
                    UpdateProgressBar(intCurrProgress, e.Total, "Cancelled"); // May not be seen, loop would need to release before the bar can update
                }
                else
                {
                    UpdateProgressBar(intCurrProgress, e.Total, "Cancelling..."); // May not be seen, loop would need to release before the bar can update
                }
            }
            else
            {
                UpdateProgressBar(e.Progress, e.Total, "Processing Records");
            }
        }

        /// <summary>
        /// 27
        /// Method for bulk copying the records to the database
        /// </summary>
        /// <param name="sender">Object sent to the method</param>
        /// <param name="e">Event Arguments</param>
        private void OnSqlRowsCopied(object sender, System.Data.SqlClient.SqlRowsCopiedEventArgs e)
        {
            //One time event, loses track of progress (Not sure how it flooded the Listview)
            if (this.AbortSecondProgressBar == true)
            {
                // Setting Abort asks SqlBulkCopy to stop the copy, so the bulk insert ends early
                // and UploadAsync's error path runs if the stop surfaces as an exception.
                e.Abort = true;

                // Same display rule as the first bar: minus 100, clamped at 0, against the last
                // total stored in m_intBulkTotal.
                int intCurrProgress = (int)this.SecondProgressProcess - 100;

                if (intCurrProgress < 0)
                {
                    intCurrProgress = 0;
                    UpdateSecondProgressBar(intCurrProgress, m_intBulkTotal, "Cancelled");
                }
                else
                {
                    UpdateSecondProgressBar(intCurrProgress, m_intBulkTotal, "Cancelling...");// May not be seen, loop would need to release before the bar can update
                }
            }
            else
            {
                // Normal progress shows the rows copied so far against m_intBulkTotal.
                UpdateSecondProgressBar((int)e.RowsCopied, m_intBulkTotal, "Uploading Records");
            }
        }

        /// <summary>
        /// 28
        /// Method for Updating the Progress Bar
        /// </summary>
        /// <param name="intCurrStep">Current step</param>
        /// <param name="intTotalSteps">Total of the all the steps</param>
        /// <param name="strMessage">Message to Display on the bar</param>
        private void UpdateProgressBar(int intCurrStep, int intTotalSteps, string strMessage)
        {
            // Every assignment is queued to the main thread because this runs on the bulk-insert
            // worker. m_intBulkTotal is also set here, so the second bar uses this total.
            Device.BeginInvokeOnMainThread(() => m_intBulkTotal = intTotalSteps);
            Device.BeginInvokeOnMainThread(() => ProgressMinimum = 0);
            Device.BeginInvokeOnMainThread(() => ProgressMaximum = intTotalSteps);
            Device.BeginInvokeOnMainThread(() => ProgressProcess = intCurrStep);
            Device.BeginInvokeOnMainThread(() => ProgressStatus = string.Format("{0} ({1} of {2})", strMessage, intCurrStep, intTotalSteps));
        }

        /// <summary>
        /// 29
        /// Method for Updating the Second Progress Bar
        /// </summary>
        /// <param name="intCurrStep">Current step</param>
        /// <param name="intTotalSteps">Total of the all the steps</param>
        /// <param name="strMessage">Message to Display on the bar</param>
        private void UpdateSecondProgressBar(int intCurrStep, int intTotalSteps, string strMessage)
        {
            Device.BeginInvokeOnMainThread(() => SecondProgressMinimum = 0);
            Device.BeginInvokeOnMainThread(() => SecondProgressMaximum = intTotalSteps);
            Device.BeginInvokeOnMainThread(() => SecondProgressProcess = intCurrStep);
            Device.BeginInvokeOnMainThread(() => SecondProgressStatus = string.Format("{0} ({1} of {2})", strMessage, intCurrStep, intTotalSteps));
        }

        /// <summary>
        /// 30
        /// Shows the Progress Bar
        /// </summary>
        private async Task ShowUpload()
        {
            // Both bars are shown and IsUploadingData sets the popup height before LoadProgressBar
            // is awaited.
            ProgressTitle = "Uploading Stocktake";
            ShowProgressBar = true;
            ShowSecondProgressBar = true;
            IsUploadingData = true;
            await LoadProgressBar();
        }

        /// <summary>
        /// 31
        /// Hides the Progress Bar and Resets the values
        /// </summary>
        private void HideUpload()
        {
            // Returns both bars to 0 of 0..100, hides them, marks progress finished and re-enables
            // Abort. It runs after every UploadAsync, including a declined confirmation.
            ProgressTitle = "";
            ProgressMinimum = 0;
            ProgressMaximum = 100;
            ProgressProcess = 0;
            ProgressStatus = "";

            SecondProgressMinimum = 0;
            SecondProgressMaximum = 100;
            SecondProgressProcess = 0;
            SecondProgressStatus = "";

            HideProgressBar();

            ProgressFinished = true;
            AbortCommandCanExecute = true;
        }

        /// <summary>
        /// 32
        /// Upload Method that splits each item into individual record on upload
        /// </summary>
        /// <param name="lstDetail">Stocktake details List</param>
        /// <param name="objStocktakeDetail">Stocktake detail object</param>
        private void UploadPerRecord(List<StocktakeDetail> lstDetail, StocktakeDetail objStocktakeDetail)
        {
            // Pallets are always sent whole. Other lines with qty n above 1 become n clones of qty
            // 1, each with weight/n and a barcode rebuilt from EAN, that weight and BarcodeDate
            // with no serial. For example, qty 3 and 7.5 gives three lines of 2.5.
            if (objStocktakeDetail.IsPallet == true)
            {
                lstDetail.Add(objStocktakeDetail);
            }
            else
            {
                // Qty has already been rounded up in UploadAsync, so this cast drops nothing. Qty
                // 0 or 1 falls to the else branch and is sent as it is.
                int intQty = (int)objStocktakeDetail.Qty;
                if (intQty > 1)
                {
                    for (int i = 0; i < intQty; i++)
                    {
                        var newRecord = objStocktakeDetail.Clone();
                        newRecord.Qty = 1;
                        //Weight should be divided by quantity
                        newRecord.Weight = objStocktakeDetail.Weight / intQty;

                        newRecord.OriginalBarcode = Converters.MergetoEANBarcode(newRecord.ProductBarcode, newRecord.Weight, objStocktakeDetail.BarcodeDate, "");
                        newRecord.BarcodeScanned = Converters.MergetoEANBarcode(newRecord.ProductBarcode, newRecord.Weight, objStocktakeDetail.BarcodeDate, "");
                        lstDetail.Add(newRecord);
                    }
                }
                else
                {
                    lstDetail.Add(objStocktakeDetail);
                }
            }
        }

        /// <summary>
        /// Sends the line unchanged, keeping its qty, weight and serial.
        /// </summary>
        private void UploadOneRecord(List<StocktakeDetail> lstDetail, StocktakeDetail objStocktakeDetail)
        {
            lstDetail.Add(objStocktakeDetail);
        }

        /// <summary>
        /// 33
        /// Method that shows the popup when lookup is required
        /// </summary>
        /// <param name="strTitle">Popup Title</param>
        private void ShowPopup(string strTitle)
        {
            // Clears every panel flag first, so only the panel the caller sets afterwards is
            // visible. Clearing IsScanBrokenCarton also leaves the height at 300 until that later
            // setter changes it.
            this.IsItemEdit = false;
            this.IsItemLookup = false;
            this.IsUploadingData = false;
            this.IsReUpload = false;
            this.IsPopupTraceable = false;
            this.IsScanBrokenCarton = false;
            this.PopupTitle = strTitle;
            IsPopupCountInfo = true;
        }

        /// <summary>
        /// 34
        /// Method that resets all the properties
        /// </summary>
        private void ResetProductValue()
        {
            // Clears the staging values used by InsertRecord. ProductCode, ProductTraceable and
            // BarcodeDate keep their values.
            EnteredProductCode = "";
            ProductBarcode = "";
            ProductQty = 1;
            ProductDesc = "";
            ProductSerialNo = "";
            ProductWeight = 0;

            ProductFixedWeight = 0;
            ProductFullBarcode = "";


            ProductPieces = 0;
            PiecesDependant = false;

            // A broken carton in progress is dropped only when the broken-carton feature is on.
            if (m_blnBrokenCartonStocktake)
            {
                m_sdBrokenCarton = null;
                IsScanBrokenCarton = false;
            }
        }

        /// <summary>
        /// 35
        ///  Method that extracts the end of the string
        /// </summary>
        /// <param name="strData">The fulll barcode</param>
        /// <returns></returns>
        private string ExtractPalletNo(string strData)
        {
            // Returns the last six characters. A string shorter than six throws.
            return strData.Substring(strData.Length - 6);
        }

        /// <summary>
        /// 36
        /// Method to process the scanned barcode
        /// </summary>
        /// <param name="strBarcode"></param>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // Parses a scanned or typed code, routes it by kind, and handles an unknown product
            // either through barcode association or by recording it as unknown.
            try
            {
                await ScreenLoading("Please wait");

                // Closes any open popup so the new scan starts clean.
                ClosePopUp();

                // Staging is not reset during a broken carton, so the qty and weight collected so
                // far carry across scans.
                if (IsScanBrokenCarton == false)
                {
                    ResetProductValue();
                }

                ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                // A null parse result records nothing, and the entry box is still cleared.
                if (pbeBarcode != null)
                {
                    // The production date wins over the packed date. With neither, BarcodeDate
                    // keeps its previous value.
                    if (pbeBarcode.ProductionDate != null)
                    {
                        this.BarcodeDate = pbeBarcode.ProductionDate.Value;
                    }
                    else if (pbeBarcode.PackedDate != null)
                    {
                        this.BarcodeDate = pbeBarcode.PackedDate.Value;
                    }

                    // During a broken carton, every scan is added to that carton, whatever its
                    // kind.
                    if (IsScanBrokenCarton == true)
                    {
                        await ScanBrokenBarcode(pbeBarcode);
                    }
                    else
                    {
                        // Traceable items with a serial go to pallet or GS1-128 handling. Without
                        // a serial they need either the serial picker or an amount-payable field,
                        // or they are refused.
                        if (pbeBarcode.ProductTraceble)
                        {
                            if (pbeBarcode.HasSerialNo)
                            {
                                if (pbeBarcode.IsPallet == true)
                                {
                                    await ProcessPalletBarcode(pbeBarcode);
                                }
                                else
                                {
                                    // The local product is looked up by the parsed EAN to fill the
                                    // description before GS1-128 handling.
                                    var productDetails = App.Database.GetProduct(pbeBarcode.ProductEANBarcode, true);
                                    if (productDetails == null)
                                    {
                                        throw new AlertException("Invalid Code or Product Not Found. Please download data if needed.");
                                    }
                                    pbeBarcode.ProductDescription = productDetails.ProductDescription;
                                    await ProcessGS1128Code(pbeBarcode);
                                }
                            }
                            else
                            {
                                if (AppSettings.Instance.AcceptTraceableNoSerial)
                                {
                                    // The picker lists serials from SQL Server for this product
                                    // with the first one preselected. TraceableCommand completes
                                    // the entry.
                                    this.SerialList = DBSQLTransaction.GetExternalSerialPickerList(pbeBarcode.ProductCode);
                                    this.FilteredSerialList = this.SerialList;
                                    if (FilteredSerialList.Count > 0)
                                    {
                                        this.SerialNo = this.FilteredSerialList[0].Value;
                                    }
                                    else
                                    {
                                        this.SerialNo = "";
                                    }
                                    ShowPopup("Serial Number");
                                    this.IsPopupTraceable = true;
                                }
                                else
                                {
                                    // An amount-payable barcode is accepted without a serial and
                                    // handled as GS1-128.
                                    if (pbeBarcode.HasAmountPayable)
                                    {
                                        var productDetails = App.Database.GetProduct(pbeBarcode.ProductEANBarcode, true);
                                        if (productDetails == null)
                                        {
                                            throw new AlertException("Invalid Code or Product Not Found. Please download data if needed.");
                                        }
                                        pbeBarcode.ProductDescription = productDetails.ProductDescription;
                                        await ProcessGS1128Code(pbeBarcode);
                                    }
                                    else
                                    {
                                        throw new AlertException("Product (" + pbeBarcode.ProductCode + ") is a traceable item and cannot be scanned into stocktake!");
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Non-traceable items are keyed by their EAN alone with all serial
                            // data removed, and are accepted only when manual entry is enabled.
                            pbeBarcode.FullBarcode = pbeBarcode.ProductEANBarcode;
                            pbeBarcode.ProductSerialNo = "";
                            pbeBarcode.ProductExternalSerialNo = "";
                            pbeBarcode.HasSerialNo = false;

                            if (IsManualEntry)
                            {
                                await ProcessShortBarcode(pbeBarcode);
                            }
                            else
                            {
                                throw new AlertException("Stocktake not set for Manual Entry!");
                            }
                        }
                    }
                }

                this.EnteredProductCode = "";
            }
            catch (ProductNotFoundException ProductNotFoundEx)
            {
                // A missing product leads to the association page when association is enabled and
                // the operator is a master or all users may associate. If association is on but
                // not allowed, an error is shown. With association off, the code is recorded as
                // unknown.
                if (AppSettings.Instance.EnableStocktakeBarcodeAssociation == true)
                {
                    if (AppSettings.Instance.Operator.OperatorMaster == true || AppSettings.Instance.AllowAllUsersToAssociate == true)
                    {
                        if (await Alert("Alert", ProductNotFoundEx.Message, "Yes", "No"))
                        {
                            await ScreenLoading("Loading...");

                            var fullBarcode = new FullBarcode()
                            {
                                Barcode = strBarcode,
                                SymbolName = strSymbolName
                            };

                            // The association page receives the raw barcode and its symbology so
                            // it can reparse them.
                            await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fullBarcode);
                        }
                    }
                    else
                    {
                        await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                    }
                }
                else
                {
                    await ProcessUnknownBarcode(strBarcode);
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
        /// 37
        /// Method to process short barcodes (EAN13/EAN8/UPC/EANVariable)
        /// </summary>
        /// <param name="objProductBarcodeEntity">Product Barode Object</param>
        private async Task ProcessShortBarcode(ProductBarcodeEntity objProductBarcodeEntity)
        {
            // Stages an EAN-style product and either opens the qty/weight popup or inserts it at
            // once as qty 1.
            string strNewFullBarcode = objProductBarcodeEntity.FullBarcode;
            this.ProductDesc = objProductBarcodeEntity.ProductDescription;
            this.ProductCode = objProductBarcodeEntity.ProductCode;
            this.ProductBarcode = objProductBarcodeEntity.ProductEANBarcode;
            this.ProductSerialNo = "";
            this.ProductWeight = objProductBarcodeEntity.ProductWeight;

            // With PCSMobileStocktakeUseFixedWeight on, a positive fixed weight replaces the
            // scanned weight.
            if (objProductBarcodeEntity.ProductFixedWeight.HasValue)
            {
                this.ProductFixedWeight = objProductBarcodeEntity.ProductFixedWeight.Value;

                if (m_blnUseFixedWeight == true)
                {
                    if (this.ProductFixedWeight > 0)
                    {
                        this.ProductWeight = this.ProductFixedWeight;
                    }
                }
            }
            else
            {
                this.ProductFixedWeight = 0;
            }

            this.PiecesDependant = objProductBarcodeEntity.PiecesDependant;
            this.ProductPieces = objProductBarcodeEntity.Pieces;

            // In prompt mode with fixed-weight calculation, the fixed weight is staged as the
            // per-unit weight. Ok then multiplies it by the entered qty, for example 1.2 × 5 =
            // 6.0.
            if (IsPromptQty)
            {
                if (m_blnStocktakeFixedWeightCalculation)
                {
                    this.ProductWeight = this.ProductFixedWeight;
                }

                ShowPopup("Information");
                this.IsItemLookup = true;
                this.ProductQtyMakeFocus = true;
            }
            else
            {
                this.ProductQty = 1;

                // Without the prompt, the barcode is rebuilt from EAN and weight with no serial,
                // or in the Homestyle form with qty 1.
                strNewFullBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductWeight, "");

                if (IsHomestyle == true) // Regenerate a new Homestyle barcode
                {
                    strNewFullBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductQty, this.ProductWeight, ""); // Remove Serial No for rescanning
                }

                await InsertRecord(strNewFullBarcode);
                EmitSuccess();
            }
        }

        /// <summary>
        /// 38
        /// Method to proccess the Pallet barcodes 
        /// </summary>
        /// <param name="objProductBarcodeEntity">Product Barode Object</param>
        private async Task ProcessPalletBarcode(ProductBarcodeEntity objProductBarcodeEntity)
        {
            // Records a pallet barcode once, as a non-editable "Pallet n" line with qty 1 and
            // weight 0.
            string strFullBarcode;
            try
            {
                strFullBarcode = objProductBarcodeEntity.FullBarcode;

                // A duplicate is the same barcode or a pallet line whose code, with "Pallet"
                // removed and trimmed, equals the pallet number. The existing line is moved to the
                // top of both lists and the user is told.
                if (StocktakeDetailList.Where(c => c.BarcodeScanned == strFullBarcode || c.ProductCode.Replace("Pallet", "").Trim().Equals(objProductBarcodeEntity.PalletNo.ToString())).FirstOrDefault<StocktakeDetail>() != null)
                {
                    var sdDetail = StocktakeDetailList.Where(c => c.BarcodeScanned == strFullBarcode || c.ProductCode.Replace("Pallet", "").Trim().Equals(objProductBarcodeEntity.PalletNo.ToString())).FirstOrDefault<StocktakeDetail>();
                    StocktakeDetailList.Remove(sdDetail);
                    StocktakeDetailList.Insert(0, sdDetail);
                    LimitStocktakeDetailList.Remove(sdDetail);
                    LimitStocktakeDetailList.Insert(0, sdDetail);

                    await Error("Error", "This barcode is already scanned!", "OK");
                    return;
                }
                else
                {
                    int intPalletNo = objProductBarcodeEntity.PalletNo;
                    this.ProductCode = "Pallet " + intPalletNo.ToString();
                    this.ProductBarcode = "Pallet " + intPalletNo.ToString();
                    this.ProductDesc = PALLET_DESC;

                    this.ProductQty = 1;
                    this.ProductWeight = 0;
                    this.ProductSerialNo = "";

                    // Passing both flags makes the line non-editable and marks it as a pallet, so
                    // UploadPerRecord always sends it whole.
                    await InsertRecord(strFullBarcode, true, true);
                    EmitSuccess();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet barcode!", true);
            }
        }

        /// <summary>
        /// 39
        /// Method to process the GS1-128 barcodes
        /// </summary>
        /// <param name="objProductBarcodeEntity">Product Barode Object</param>
        private async Task ProcessGS1128Code(ProductBarcodeEntity objProductBarcodeEntity)
        {
            // Stages a serialised GS1-128 item and either inserts it or opens the qty popup. A
            // serialised barcode already present as an OriginalBarcode is refused.
            try
            {
                string strFullBarcode = objProductBarcodeEntity.FullBarcode;
                int intBarcodeLength = strFullBarcode.Length;

                if (!string.IsNullOrWhiteSpace(objProductBarcodeEntity.ProductSerialNo))
                {
                    if (StocktakeDetailList.Where(c => c.OriginalBarcode == strFullBarcode).FirstOrDefault<StocktakeDetail>() != null)
                    {
                        await Error("Error", "This barcode is already scanned!", "OK");
                        return;
                    }
                }

                this.ProductCode = objProductBarcodeEntity.ProductCode;
                this.ProductDesc = objProductBarcodeEntity.ProductDescription;
                this.ProductBarcode = objProductBarcodeEntity.ProductEANBarcode;
                this.ProductSerialNo = objProductBarcodeEntity.ProductSerialNo;
                this.ProductWeight = objProductBarcodeEntity.ProductWeight;

                if (objProductBarcodeEntity.ProductFixedWeight.HasValue)
                {
                    this.ProductFixedWeight = objProductBarcodeEntity.ProductFixedWeight.Value;
                }
                else
                {
                    this.ProductFixedWeight = 0;
                }

                this.PiecesDependant = objProductBarcodeEntity.PiecesDependant;
                this.ProductPieces = objProductBarcodeEntity.Pieces;
                this.ProductTraceable = objProductBarcodeEntity.ProductTraceble;

                // Lets the entity derive its ProductQty, which the non-fixed-weight branch below
                // reads.
                objProductBarcodeEntity.CalculateQty();

                if (m_blnStocktakeFixedWeightCalculation)
                {
                    // The popup opens only when prompting is on and DisableTracebleField is set.
                    // Otherwise the line is inserted with the staged qty, which is 1 after
                    // ResetProductValue.
                    if (IsPromptQty == true && m_blnDisableTracebleField == true)
                    {
                        this.ProductWeight = this.ProductFixedWeight;
                        ShowPopup("Information");
                        this.IsItemLookup = true;
                        this.ProductQtyMakeFocus = true;
                    }
                    else
                    {
                        await InsertRecord(strFullBarcode);
                        EmitSuccess();
                    }
                }
                else
                {
                    // Only pieces-dependent items with more than one unit take the parsed qty,
                    // truncated to whole units: for example, 4.0 gives 4. All others count 1.
                    if (objProductBarcodeEntity.ProductQty > 1 && objProductBarcodeEntity.PiecesDependant == true)
                    {
                        this.ProductQty = (int)objProductBarcodeEntity.ProductQty;
                    }
                    else
                    {
                        this.ProductQty = 1;
                    }

                    if (IsPromptQty == true && m_blnDisableTracebleField == true)
                    {
                        ShowPopup("Information");
                        this.IsItemLookup = true;
                        this.ProductQtyMakeFocus = true;
                    }
                    else
                    {
                        await InsertRecord(strFullBarcode);
                        EmitSuccess();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
        }

        /// <summary>
        /// 40
        /// Precesses the Bay code
        /// </summary>
        /// <param name="strBarcode">Barcode</param>
        private async Task ProcessBayCode(string strBarcode)
        {
            BayCodeParser bpBayCode = new BayCodeParser(strBarcode);

            if (!bpBayCode.IsValid)
            {
                var palletList = await Pallet.GetPalletsByBayCode(AppSettings.Instance.SQLConnectionString, strBarcode);

                if (palletList.Count < 1)
                {
                    throw new AlertException("Bay (" + bpBayCode.Bay + ") has no available pallets!");
                }

                // Each pallet goes through ProcessPalletID, which catches and reports its own
                // errors, so one bad pallet does not stop the rest.
                foreach (var pallet in palletList)
                {
                    await ProcessPalletID(pallet.PalletID.ToString());
                }
            }
        }

        /// <summary>
        /// 41
        /// Processes the Unkown Barcode
        /// </summary>
        /// <param name="strBarcode">Unkown Barcode</param>
        private async Task ProcessUnknownBarcode(string strBarcode)
        {
            // Records a barcode that matches no product as an UNKNOWN line, taking GTIN, count,
            // net weight and serial from whatever the parser finds.
            try
            {
                EAN128Parser ean128Parser = new EAN128Parser(strBarcode);

                if (ean128Parser != null)
                {
                    if (ean128Parser.HasGTIN)
                    {
                        // Without a GTIN, ProductBarcode keeps the blank left by
                        // ResetProductValue, so the description ends with an empty code.
                        this.ProductBarcode = ean128Parser.ValueBarcodeWOCheckDigit;
                    }

                    // Unknown barcodes are deduplicated on the raw text. A repeat moves the
                    // existing line to the top of both lists and shows an error.
                    if (StocktakeDetailList.Where(c => c.BarcodeScanned == strBarcode).FirstOrDefault<StocktakeDetail>() != null)
                    {
                        var sdDetail = StocktakeDetailList.Where(c => c.BarcodeScanned == strBarcode).FirstOrDefault<StocktakeDetail>();
                        StocktakeDetailList.Remove(sdDetail);
                        StocktakeDetailList.Insert(0, sdDetail);
                        LimitStocktakeDetailList.Remove(sdDetail);
                        LimitStocktakeDetailList.Insert(0, sdDetail);

                        await Error("Error", "This barcode is already scanned!", "OK");

                        return;
                    }
                    else
                    {
                        this.ProductCode = UNKNOWN_CODE;
                        this.ProductDesc = "UNKNOWN BARCODE: " + this.ProductBarcode;
                        if (ean128Parser.HasCount)
                        {
                            this.ProductQty = ean128Parser.Count;
                        }

                        if (ean128Parser.HasNetWeight)
                        {
                            this.ProductWeight = ean128Parser.ValueNetWeight;
                        }

                        if (ean128Parser.HasSerialNo)
                        {
                            this.ProductSerialNo = ean128Parser.SerialNo;
                        }

                        // Unknown lines are inserted as non-editable.
                        await InsertRecord(strBarcode, true);
                    }

                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
        }

        private string TempPalletBarcode(string strPalletNo)
        {
            string strTempPalletBarcode = "9316458000000000";
            strTempPalletBarcode = strTempPalletBarcode.Substring(0, (strTempPalletBarcode.Length - strPalletNo.Length));

            string strFullBarcode = "001" + strTempPalletBarcode + strPalletNo + "0";
            int nLength = strFullBarcode.Length;

            return strFullBarcode;
        }
        /// <summary>
        /// 42
        /// Prcecesses the PalletID
        /// </summary>
        /// <param name="strPalletNo">Pallet ID</param>
        private async Task ProcessPalletID(string strPalletNo)
        {
            String strFullBarcode;
            await ScreenLoading("Please wait");
            ResetProductValue();
            try
            {
                long lngPalletNo = Converters.ConvertToLong(strPalletNo);
                Pallet objPallet = null;

                // -1 is the value the code treats as a failed conversion, so non-numeric input is
                // refused here.
                if (lngPalletNo == -1)
                {
                    throw new AlertException("Invalid Pallet ID!");
                }

                // When offline the pallet is never fetched, so the not-found error below is
                // reported.
                if (NetworkConnection.CheckNetwork())
                {
                    objPallet = await DBSQLPallet.GetPalletAsync(MyDeclaration.SQLConnectionString, lngPalletNo);
                }

                if (objPallet == null)
                {
                    throw new AlertException("Pallet ID (" + strPalletNo + ") cannot be found!");
                }

                strFullBarcode = TempPalletBarcode(strPalletNo);

                //Check for Duplicate
                if (StocktakeDetailList.Where(c => c.BarcodeScanned == strFullBarcode || c.ProductCode.Replace("Pallet", "").Trim().Equals(strPalletNo)).FirstOrDefault<StocktakeDetail>() != null)
                {
                    var sdDetail = StocktakeDetailList.Where(c => c.BarcodeScanned == strFullBarcode || c.ProductCode.Replace("Pallet", "").Trim().Equals(strPalletNo)).FirstOrDefault<StocktakeDetail>();
                    StocktakeDetailList.Remove(sdDetail);
                    StocktakeDetailList.Insert(0, sdDetail);
                    LimitStocktakeDetailList.Remove(sdDetail);
                    LimitStocktakeDetailList.Insert(0, sdDetail);

                    await Error("Error", "This pallet is already scanned!", "OK");
                }
                else
                {
                    int intPalletNo = Converters.ConvertToInteger(strPalletNo);
                    this.ProductCode = "Pallet " + intPalletNo.ToString();
                    this.ProductBarcode = "Pallet " + intPalletNo.ToString();
                    this.ProductDesc = PALLET_DESC;

                    this.ProductQty = 1;
                    this.ProductWeight = 0;
                    this.ProductSerialNo = "";

                    await InsertRecord(strFullBarcode, true, true);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet ID!", true);
            }
            finally
            {
                ScreenFinished();

                // The entry box is cleared on every outcome, including errors.
                this.EnteredProductCode = "";
            }
        }

        /// <summary>
        /// 43
        /// Method that inserts the record of every scanned item
        /// </summary>
        /// <param name="blnDisableEdit">Boolean to Disable Pallet editing</param>
        private async Task InsertRecord(string strData, bool blnDisableEdit = false, bool blnIsPallet = false)
        {
            // Creates one detail from the staged values, saves it locally, prepends it to both
            // lists and trims the display list.
            StocktakeDetail sdDetail = new StocktakeDetail();
            sdDetail.ID = Guid.NewGuid();
            sdDetail.StocktakeID = this.Stocktake.ID;
            sdDetail.BarcodeScanned = strData;
            sdDetail.OriginalBarcode = strData;
            sdDetail.ProductDescription = this.ProductDesc;
            sdDetail.Qty = this.ProductQty;
            sdDetail.Weight = this.ProductWeight;
            sdDetail.SerialNo = this.ProductSerialNo;
            sdDetail.DateEntered = DateTime.Now;
            sdDetail.ProductCode = this.ProductCode;
            sdDetail.ProductBarcode = this.ProductBarcode;
            sdDetail.BarcodeDate = this.BarcodeDate;
            sdDetail.IsPallet = blnIsPallet;

            // Edit rule: explicitly disabled lines are read-only. Traceable lines (while the
            // traceable field is enabled) are editable only as broken cartons, which also marks
            // them. Every other line is editable.
            if (blnDisableEdit)
                sdDetail.AllowEdit = false;
            else if (!this.m_blnDisableTracebleField && this.ProductTraceable)
            {
                if (IsScanBrokenCarton)
                {
                    sdDetail.AllowEdit = true;
                    sdDetail.BrokenCarton = true;
                }
                else
                    sdDetail.AllowEdit = false;
            }
            else
                sdDetail.AllowEdit = true;

            // The database insert comes first, so a failure leaves both lists unchanged.
            await App.Database.InsertStocktakeDetail(sdDetail);

            // While a broken carton is being scanned, the new line becomes the carton record that
            // later scans update.
            if (IsScanBrokenCarton)
            {
                m_sdBrokenCarton = sdDetail;
            }

            this.StocktakeDetailList.Insert(0, sdDetail);
            this.LimitStocktakeDetailList.Insert(0, sdDetail);

            // The display list keeps at most StocktakeListRecordLimit rows by dropping its last
            // one. For example, with a limit of 50, the 51st insert removes the oldest displayed
            // row, while the full list keeps every row.
            if (this.LimitStocktakeDetailList.Count > AppSettings.Instance.StocktakeListRecordLimit)
            {
                this.LimitStocktakeDetailList.RemoveAt(this.LimitStocktakeDetailList.Count - 1);
            }
            this.TotalScannedProduct = this.StocktakeDetailList.Count;
        }

        /// <summary>
        /// 44
        /// Method to load all the scanned items
        /// </summary>
        private async Task LoadStocktakeDetail()
        {
            // Rebuilds both lists from the local database. The display list gets the first
            // min(limit, count) rows, and an empty stocktake yields two empty lists.
            var stock = await App.Database.GetStocktakeDetails(Stocktake.ID);
            StocktakeDetailList = new ObservableRangeCollection<StocktakeDetail>();
            LimitStocktakeDetailList = new ObservableRangeCollection<StocktakeDetail>();
            if (stock.Count > 0)
                StocktakeDetailList.AddRange(stock, System.Collections.Specialized.NotifyCollectionChangedAction.Add);

            int intLimit = AppSettings.Instance.StocktakeListRecordLimit;
            if (stock.Count < intLimit)
            {
                intLimit = stock.Count;
            }

            var subList = stock.GetRange(0, intLimit);

            if (subList.Count > 0)
            {
                LimitStocktakeDetailList.AddRange(subList, System.Collections.Specialized.NotifyCollectionChangedAction.Add);
                // The first loaded row's product becomes the elected single-stocktake code.
                SingleStocktakeCode = subList[0].ProductCode;
            }

            this.TotalScannedProduct = this.StocktakeDetailList.Count;
        }

        /// <summary>
        /// 45
        /// Method to Set the Configs
        /// </summary>
        private async Task SetConfigsAsync()
        {
            // The four main keys are read from the local config. When a key is missing, a default
            // is built, inserted on SQL Server if a network is present, and used locally either
            // way.
            Config objConfig = App.Database.GetConfig("ShowUploadedStocktakePasswordCheck");
            if (objConfig == null)
            {
                objConfig = new Config()
                {
                    ConfigKey = "ShowUploadedStocktakePasswordCheck",
                    ConfigValue = "9999",
                    ConfigDescription = "Settings - Password Check for setting Uploaded Stocktake visibility."
                };

                if (NetworkConnection.CheckNetwork())
                {
                    // A server insert that affects fewer than one row is reported, but the default
                    // is still applied.
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
            }

            // The password compared by ReUpload and ReUploadNoClear.
            this.ShowStocktakePass = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("StocktakeAccumulativeQuantities");
            if (objConfig == null)
            {
                objConfig = new Config()
                {
                    ConfigKey = "StocktakeAccumulativeQuantities",
                    ConfigValue = "false",
                    ConfigDescription = "StocktakeAccumulativeQuantities - Configurable feature to set whether the stocktake upload, create several stocktake entries based on the quantity with a divided weight."
                };

                if (NetworkConnection.CheckNetwork())
                {
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
            }
            m_blnStocktakeAccumulativeQuantities = Converters.ConvertToBoolean(objConfig.ConfigValue);

            objConfig = App.Database.GetConfig("StocktakeFixedWeightCalculation");
            if (objConfig == null)
            {
                objConfig = new Config()
                {
                    ConfigKey = "StocktakeFixedWeightCalculation",
                    ConfigValue = "false",
                    ConfigDescription = "StocktakeFixedWeightCalculation - Configurable feature to set whether the product has a fixed weight, allow the entering of a decimal qty, round the qty up and multiply the weight by the qty."
                };

                if (NetworkConnection.CheckNetwork())
                {
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
            }
            m_blnStocktakeFixedWeightCalculation = Converters.ConvertToBoolean(objConfig.ConfigValue);

            objConfig = App.Database.GetConfig("StocktakeManualEntryActive");
            if (objConfig == null)
            {
                objConfig = new Config()
                {
                    ConfigKey = "StocktakeManualEntryActive",
                    ConfigValue = "false",
                    ConfigDescription = "StocktakeManualEntryActive - Configurable feature to set whether or not manual entry is allowed in stocktake."
                };

                if (NetworkConnection.CheckNetwork())
                {
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
            }
            IsManualEntry = Converters.ConvertToBoolean(objConfig.ConfigValue);

            // The remaining three keys are optional. When they are absent, their flags keep their
            // current values, except BrokenCartonStocktake, which is set to false.
            objConfig = App.Database.GetConfig("DisableTracebleField");
            if (objConfig != null)
            {
                m_blnDisableTracebleField = Converters.ConvertToBoolean(objConfig.ConfigValue);
            }

            objConfig = App.Database.GetConfig("PCSMobileStocktakeUseFixedWeight");
            if (objConfig != null)
            {
                m_blnUseFixedWeight = Converters.ConvertToBoolean(objConfig.ConfigValue);
            }

            objConfig = App.Database.GetConfig("PCSMobileBrokenCartonStocktake");
            if (objConfig != null)
            {
                BrokenCartonStocktake = Converters.ConvertToBoolean(objConfig.ConfigValue);
            }
            else
            {
                BrokenCartonStocktake = false;
            }

            // The entry prompts mention product codes only when manual entry is allowed.
            if (IsManualEntry)
            {
                Placeholder = "Enter Barcode/Product Code";
                HeplerText = "Scan/Enter Barcode or Product Code.";
                Hint = "Barcode/Product Code";
            }
            else
            {
                Placeholder = "Enter Barcode";
                HeplerText = "Scan/Enter Barcode.";
                Hint = "Enter Barcode";
            }

            if (IsVisionCustom)
            {
                IsPromptQty = true;
            }
        }

        /// <summary>
        /// 46
        /// Search Serial Numbers
        /// </summary>
        /// <param name="strSerialNo">Serial No.</param>
        private async Task EnterSerial(string strSerialNo)
        {
            // Resolves a typed serial number through SQL Server into a rebuilt barcode, then sends
            // it through ProcessBarcode exactly as if it had been scanned.
            await ScreenLoading("Loading...");

            try
            {
                Transaction transaction = null;

                // A negative conversion result, including the -1 used for invalid text, is
                // refused.
                long lngSerialNo = Converters.ConvertToLong(strSerialNo);
                if (lngSerialNo < 0)
                {
                    throw new AlertException("Serial No (" + strSerialNo + ") is invalid!");
                }

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();
                    try
                    {
                        transaction = DBSQLTransaction.GetTransactionByID(scConnection, lngSerialNo, null);
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }

                if (transaction == null)
                {
                    throw new AlertException("Serial No (" + strSerialNo + ") cannot be found!");
                }
                // The barcode is rebuilt from the transaction's EAN, net weight, date and ID so
                // ProcessBarcode can parse it back into a serialised item.
                var strNewBarcode = Converters.MergetoEANBarcode(transaction.ProductEAN, transaction.TransactionNetWeight, transaction.TransactionDateTime, transaction.TransactionID.ToString());

                await ProcessBarcode(strNewBarcode, "");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured searching for serial no!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Collects every missing field into one message and throws a single AlertException listing
        /// them all.
        /// </summary>
        private void Validate()
        {
            string strError = "";

            if (ProductCode.IsEmpty())
            {
                strError += "Product Code is empty" + "\n";
            }

            if (ProductBarcode.IsEmpty())
            {
                strError += "Barcode is empty" + "\n";
            }

            if (!strError.IsEmpty())
            {
                throw new AlertException("Please scan/enter again: " + "\n" + strError);
            }
        }

        /// <summary>
        /// With fixed-weight calculation on and a positive fixed weight, weight becomes weight ×
        /// qty. Otherwise it is multiplied only in single-weight mode. For example, 0.5 and qty 3
        /// give 1.5, while in total mode 0.5 stays 0.5.
        /// </summary>
        public void CalcFixedWeight()
        {
            if ((m_blnStocktakeFixedWeightCalculation == true) && (m_decProductFixedWeight > 0))
            {
                ProductWeight = m_decScannedProductWeight * m_decScannedProductQty;
            }
            else
            {
                if (IsSingleWeight)
                {
                    ProductWeight = ProductWeight * ProductQty;
                }
            }
        }

        /// <summary>
        /// Adds a scan to the current broken carton. The first scan creates the carton line with
        /// qty 0, and later scans of the same product add one unit and their weight.
        /// </summary>
        private async Task ScanBrokenBarcode(ProductBarcodeEntity pbeBarcode)
        {
            try
            {
                // Only pieces-dependent products can go into a broken carton.
                if (pbeBarcode.PiecesDependant == false)
                {
                    throw new AlertException("Product (" + pbeBarcode.ProductCode + ") is NOT Pieces Dependant and cannot be scanned to a Broken Carton!");
                }

                // A serial already on any line is refused, so rescanning the carton's own barcode
                // fails here.
                if (!string.IsNullOrWhiteSpace(pbeBarcode.ProductSerialNo))
                {
                    if (StocktakeDetailList.Where(c => c.SerialNo == pbeBarcode.ProductSerialNo).FirstOrDefault<StocktakeDetail>() != null)
                    {
                        throw new AlertException("The Serial No (" + pbeBarcode.ProductSerialNo + ") has already been scanned!");
                    }
                }
                // With no carton record yet, this scan opens a new carton and its serial becomes
                // the carton serial.
                if (m_sdBrokenCarton == null)
                {
                    //New Broken Carton

                    //Broken Cartons require Serial Numbers
                    if (string.IsNullOrWhiteSpace(pbeBarcode.ProductSerialNo))
                    {
                        throw new AlertException("Serial no has not been detected in barcode!");
                    }

                    this.ProductCode = pbeBarcode.ProductCode;
                    this.ProductDesc = pbeBarcode.ProductDescription;
                    this.ProductBarcode = pbeBarcode.ProductEANBarcode;
                    this.ProductSerialNo = pbeBarcode.ProductSerialNo;
                    this.ProductQty = 0;
                    this.ProductWeight = 0;
                    if (pbeBarcode.ProductFixedWeight.HasValue)
                    {
                        this.ProductFixedWeight = pbeBarcode.ProductFixedWeight.Value;
                    }
                    else
                    {
                        this.ProductFixedWeight = 0;
                    }
                    this.PiecesDependant = pbeBarcode.PiecesDependant;
                    this.ProductPieces = pbeBarcode.Pieces;
                    this.ProductTraceable = pbeBarcode.ProductTraceble;

                    // The placeholder line starts at qty 0 and weight 0. CompleteBrokenCarton
                    // later rewrites it with the totals.
                    string strNewBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductQty, this.ProductWeight, this.ProductSerialNo);

                    // IsScanBrokenCarton is already true here, so InsertRecord stores the new line
                    // as the carton record.
                    await InsertRecord(strNewBarcode);

                    ShowPopup("Scan Broken Carton (" + this.ProductSerialNo + ")");
                    // ShowPopup cleared the flag, so it is set again to keep later scans going
                    // into this carton.
                    this.IsScanBrokenCarton = true;

                }
                else
                {
                    //Update existing broken carton
                    if (pbeBarcode.ProductCode.Equals(this.ProductCode, StringComparison.OrdinalIgnoreCase))
                    {
                        this.ProductSerialNo = m_sdBrokenCarton.SerialNo; //Get existing Broken Carton Serial
                        this.ProductQty = ProductQty + 1;
                        this.ProductWeight = ProductWeight + pbeBarcode.ProductWeight;

                        ShowPopup("Scan Broken Carton (" + this.ProductSerialNo + ")");
                        this.IsScanBrokenCarton = true;
                    }
                    else
                    {
                        throw new AlertException("Scanned Code (" + pbeBarcode.ProductCode + ") does not match the Broken Carton (" + this.ProductCode + ")!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!", true);
            }
        }

        /// <summary>
        /// Command for complete broken carton
        /// </summary>
        public Command CompleteBrokenCartonCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// Writes the accumulated qty, weight and rebuilt barcode into the carton line, saves it,
        /// closes the popup, and always clears staging.
        /// </summary>
        private async void CompleteBrokenCarton()
        {
            try
            {
                string strNewBarcode = Converters.MergetoEANBarcode(this.ProductBarcode, this.ProductQty, this.ProductWeight, this.ProductSerialNo);

                if (m_sdBrokenCarton != null)
                {
                    //Stocktake Detail
                    m_sdBrokenCarton.BarcodeScanned = strNewBarcode;
                    m_sdBrokenCarton.OriginalBarcode = strNewBarcode;
                    m_sdBrokenCarton.Qty = this.ProductQty;
                    m_sdBrokenCarton.Weight = this.ProductWeight;
                    await App.Database.UpdateStocktakeDetail(m_sdBrokenCarton);
                }


                // Looked up by ID in the display list, because the carton row may already have
                // been trimmed out of it.
                StocktakeDetail sdDetail = this.LimitStocktakeDetailList.Where(c => c.ID == m_sdBrokenCarton.ID).FirstOrDefault<StocktakeDetail>();
                if (sdDetail != null)
                {
                    //List Display
                    sdDetail.BarcodeScanned = strNewBarcode;
                    sdDetail.OriginalBarcode = strNewBarcode;
                    sdDetail.Qty = this.ProductQty;
                    sdDetail.Weight = this.ProductWeight;
                }

                ClosePopUp();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                // ResetProductValue ends the carton only when BrokenCartonStocktake is on.
                this.ResetProductValue();
            }
        }

        /// <summary>
        /// Command for cancel broken carton
        /// </summary>
        public Command CancelBrokenCartonCommand
        {
            get;
            private set;
        }

        /// <summary>
        /// Discards the carton line from both lists and the database. Staging is reset and the
        /// popup closed even when an error occurs.
        /// </summary>
        private async void CancelBrokenCarton()
        {
            try
            {
                if (m_sdBrokenCarton != null)
                {
                    StocktakeDetail sdDetail = this.LimitStocktakeDetailList.Where(c => c.ID == m_sdBrokenCarton.ID).FirstOrDefault<StocktakeDetail>();
                    if (sdDetail != null)
                    {
                        this.LimitStocktakeDetailList.Remove(sdDetail);
                    }

                    this.StocktakeDetailList.Remove(m_sdBrokenCarton);
                    await App.Database.DeleteStocktakeDetail(m_sdBrokenCarton);
                }

                this.TotalScannedProduct = this.StocktakeDetailList.Count;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                this.ResetProductValue();
                this.ClosePopUp();
            }
        }
        #endregion Methods
    }
}
