/*
 * Holds the bindable state and commands for an order-picking screen: the selected order and its
 * detail lines, the current line index, popup visibility flags, manual quantity and weight entry,
 * serial, pallet and batch selection, and carton counts. Almost every property setter stores its
 * value and raises a property-changed notification by name, so bound controls refresh. Some
 * setters also update other properties: SelectedOrder fills the order number, customer, note and
 * initials; CurrentBarcode fills the product fields; IsPalletNo switches popup wording. Scans
 * enter through BarcodeScanned, which lets only one scan be processed at a time. The carton-count
 * commands either open the count popup or, after confirmation, reset counts by one of three routes
 * chosen from configuration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Plugin.SimpleAudioPlayer;
using Plugin.Settings;
using Plugin.Settings.Abstractions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.Models;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Interfaces;


namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {


        #region Variables

        /// <summary>
        /// Set while a scan is being processed so that BarcodeScanned can ignore scans that arrive
        /// during that time.
        /// </summary>
        private bool m_blnScannerBusy = false;

        private bool m_blnCustomerPriceCheck;
        private bool m_blnCustomerPriceCheckPromptYesNo;
        private bool m_blnShowPickedItems;

        #endregion

        #region BaseClass Protected Override Methods
        /// <summary>
        /// Declared async void as the barcode listener callback, so the caller cannot await it. An
        /// exception from ProcessBarcode escapes the method after the finally block runs, and
        /// EndCheckPoint is then skipped because it is not inside the finally.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // A scan that arrives while the previous one is still awaited is dropped, not queued,
            // so only one ProcessBarcode runs at a time.
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;

                try
                {
                    StartCheckPoint();
                    await this.ProcessBarcode(strBarcode, strSymbologyName);
                    EndCheckPoint();
                }
                finally
                {
                    // Clearing the flag in finally keeps the scanner usable after ProcessBarcode
                    // throws. Without it, every later scan would be ignored.
                    m_blnScannerBusy = false;
                }

            }


        }

        /// <summary>
        /// Raises the notification on every set, even when the value does not change.
        /// </summary>
        public bool ShowLocation
        {
            get { return m_blnShowLocation; }
            set
            {
                m_blnShowLocation = value;
                this.RaisePropertyChanged("ShowLocation");
            }
        }

        /// <summary>
        /// Read from AppSettings each time the getter runs. No change notification is raised, so a
        /// binding sees a new setting only when it reads the property again.
        /// </summary>
        public bool AdjustQtyMakeFocus => AppSettings.Instance.OrderPickingAdjustQtyMakeFocus;

        /// <summary>
        /// Quantity of the line at ItemIndex, formatted with one decimal in the current culture (12
        /// gives "12.0"). Returns an empty string when no list is loaded or the index is out of
        /// range. ItemIndex does not raise "OrderedQty", so views refresh this value only when
        /// something else notifies them.
        /// </summary>
        public string OrderedQty
        {
            get
            {
                if (OrderDetailList != null)
                {
                    // Both bounds are checked, so an index of -1 (no line selected) or an index
                    // left over from a longer list returns empty instead of throwing.
                    if (ItemIndex > -1 && ItemIndex < OrderDetailList.Count)
                    {
                        return OrderDetailList[ItemIndex].ItemQuantity.ToString("F1");
                    }
                    else
                    {
                        return string.Empty;
                    }
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// Uses the same guards as OrderedQty and returns the line's OrderItemType as text, or
        /// empty when there is no valid current line.
        /// </summary>
        public string OrderType
        {
            get
            {
                if (OrderDetailList != null)
                {
                    if (ItemIndex > -1 && ItemIndex < OrderDetailList.Count)
                    {
                        return OrderDetailList[ItemIndex].OrderItemType.ToString();
                    }
                    else
                    {
                        return string.Empty;
                    }
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// Read live from AppSettings. Like AdjustQtyMakeFocus, it raises no notification.
        /// </summary>
        public bool AllowManualPicking => AppSettings.Instance.OrderPickingAllowManualPicking;


        #endregion

        #region Variable Declerations
        public bool AllowCartonCount
        {
            get { return m_blnAllowCartonCount; }
            set
            {
                m_blnAllowCartonCount = value;
                this.RaisePropertyChanged("AllowCartonCount");
            }
        }

        private bool m_blnIsPalletNo;
        /// <summary>
        /// Chooses pallet or serial wording for the entry popup. SerialNoLabel and PopupTitle are
        /// set first, each raising its own notification, and "IsPalletNo" is raised last.
        /// </summary>
        public bool IsPalletNo
        {
            get { return m_blnIsPalletNo; }
            set
            {
                m_blnIsPalletNo = value;
                if (m_blnIsPalletNo)
                {
                    SerialNoLabel = "Pallet No:";
                    PopupTitle = "Enter Pallet No";
                }
                else
                {
                    SerialNoLabel = "Serial No:";
                    PopupTitle = "Enter Serial No";
                }
                this.RaisePropertyChanged("IsPalletNo");

            }
        }

        public string SerialNoLabel
        {
            get { return m_strSerialNoLabel; }
            set
            {
                m_strSerialNoLabel = value;
                this.RaisePropertyChanged("SerialNoLabel");
            }
        }

        public string OrderNoLabel
        {
            get { return m_strOrderNoLabel; }
            set
            {
                m_strOrderNoLabel = value;
                this.RaisePropertyChanged("OrderNoLabel");
            }
        }

        public string CustomerLabel
        {
            get { return m_strCustomerLabel; }
            set
            {
                m_strCustomerLabel = value;
                this.RaisePropertyChanged("CustomerLabel");
            }
        }

        public string ListOfItems
        {
            get { return m_strListOfItems; }
            set
            {
                m_strListOfItems = value;
                this.RaisePropertyChanged("ListOfItems");
            }
        }

        public string TotalWeight
        {
            get { return m_strTotalWeight; }
            set
            {
                m_strTotalWeight = value;
                this.RaisePropertyChanged("TotalWeight");
            }
        }

        public string TotalOrderCartonCount
        {
            get { return m_strTotalOrderCartonCount; }
            set
            {
                m_strTotalOrderCartonCount = value;
                this.RaisePropertyChanged("TotalOrderCartonCount");
            }
        }

        private bool m_blnIsOrderAttachments = false;
        public bool IsOrderAttachments
        {
            get { return m_blnIsOrderAttachments; }
            set
            {
                m_blnIsOrderAttachments = value;
                this.RaisePropertyChanged("IsOrderAttachments");
            }
        }

        private Attachments m_aSelectedAttachment;

        public Attachments SelectedAttachment
        {
            get { return m_aSelectedAttachment; }
            set
            {
                m_aSelectedAttachment = value;
                this.RaisePropertyChanged("SelectedAttachment");
            }
        }

        private bool m_blnIsPopupAttachments = false;
        public bool IsPopupAttachments
        {
            get { return m_blnIsPopupAttachments; }
            set
            {
                m_blnIsPopupAttachments = value;
                this.RaisePropertyChanged("IsPopupAttachments");
            }
        }

        private bool m_blnIsPopupGenericError = false;
        public bool IsPopupGenericError
        {
            get { return m_blnIsPopupGenericError; }
            set
            {
                m_blnIsPopupGenericError = value;
                this.RaisePropertyChanged("IsPopupGenericError");
            }
        }

        public string GenericErrorMessageText
        {
            get { return m_strGenericErrorMessageText; }
            set
            {
                m_strGenericErrorMessageText = value;
                this.RaisePropertyChanged("GenericErrorMessageText");
            }
        }

        /// <summary>
        /// True only when both the service URL and the API key are set. A value made only of
        /// whitespace counts as unset, so either one blank gives false.
        /// </summary>
        public bool PCSWebServiceActive => !string.IsNullOrWhiteSpace(AppSettings.Instance.PCSWebServiceUrl) && !string.IsNullOrWhiteSpace(AppSettings.Instance.PCSWebServiceApiKey);

        public ObservableRangeCollection<Attachments> AttachmentList
        {
            get { return m_lstAttachmentList; }
            set
            {
                m_lstAttachmentList = value;
                this.RaisePropertyChanged("AttachmentList");
            }
        }


        private int m_intPickMaxWgtTolerance = 0;
        public int PickMaxWgtTolerance
        {
            get { return m_intPickMaxWgtTolerance; }
            set
            {
                m_intPickMaxWgtTolerance = value;
                this.RaisePropertyChanged("PickMaxWgtTolerance");
            }
        }

        private bool m_blnIsFullScreen = true;
        /// <summary>
        /// The only setter shown that compares against the stored value. Assigning the current
        /// value raises no notification.
        /// </summary>
        public bool IsFullScreen
        {
            get { return m_blnIsFullScreen; }
            set
            {
                if (m_blnIsFullScreen != value)
                {
                    m_blnIsFullScreen = value;
                    this.RaisePropertyChanged("IsFullScreen");
                }
            }
        }

        private bool m_blnCartonCountIncrement = false;

        public string BatchNo
        {
            get { return m_strBatchNo; }
            set
            {
                m_strBatchNo = value;
                this.RaisePropertyChanged("BatchNo");
            }
        }

        private bool m_blnIsPopupSelectBatch = false;
        public bool IsPopupSelectBatch
        {
            get { return m_blnIsPopupSelectBatch; }
            set
            {
                m_blnIsPopupSelectBatch = value;
                this.RaisePropertyChanged("IsPopupSelectBatch");
            }
        }

        public DateTime BatchDate
        {
            get { return m_dtBatchDate; }
            set
            {
                m_dtBatchDate = value;
                this.RaisePropertyChanged("BatchDate");
            }
        }

        public ObservableRangeCollection<Batch> BatchList
        {
            get { return m_ocBatchList; }
            set
            {
                m_ocBatchList = value;
                this.RaisePropertyChanged("BatchList");
            }
        }

        private Batch m_bSelectedBatch;
        /// <summary>
        /// A non-null batch copies its BatchNo, converted to text, into BatchNo. Setting null
        /// clears the selection but leaves the previous BatchNo in place.
        /// </summary>
        public Batch SelectedBatch
        {
            get { return m_bSelectedBatch; }
            set
            {
                m_bSelectedBatch = value;
                if (m_bSelectedBatch != null)
                {
                    BatchNo = m_bSelectedBatch.BatchNo.ToString();
                }
                this.RaisePropertyChanged("SelectedBatch");
            }
        }

        private bool m_blnPrintOnManual = false;

        private bool m_blnIsNoSO;

        public string ManualQty
        {
            get { return m_strManualQty; }
            set
            {
                m_strManualQty = value;
                this.RaisePropertyChanged("ManualQty");
            }
        }

        public string ManualWeight
        {
            get { return m_strManualWeight; }
            set
            {
                m_strManualWeight = value;
                this.RaisePropertyChanged("ManualWeight");
            }
        }

        public string ManualPieces
        {
            get { return m_strManualPieces; }
            set
            {
                m_strManualPieces = value;
                this.RaisePropertyChanged("ManualPieces");
            }
        }

        public string ProductCode
        {
            get { return m_strProductCode; }
            set
            {
                m_strProductCode = value;
                this.RaisePropertyChanged("ProductCode");
            }
        }

        public bool ProductTraceable
        {
            get { return m_blnProductTraceable; }
            set
            {
                m_blnProductTraceable = value;
                this.RaisePropertyChanged("ProductTraceable");
            }
        }

        private bool m_blnIsPopupTraceable;
        public bool IsPopupTraceable
        {
            get { return m_blnIsPopupTraceable; }
            set
            {
                m_blnIsPopupTraceable = value;
                this.RaisePropertyChanged("IsPopupTraceable");
            }
        }

        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                this.RaisePropertyChanged("SerialNo");
            }
        }


        private PickerValue m_pvPickerSerialNo;
        /// <summary>
        /// A non-null picker entry copies its Value into SerialNo. Setting null leaves the last
        /// SerialNo unchanged.
        /// </summary>
        public PickerValue PickerSerialNo
        {
            get { return m_pvPickerSerialNo; }
            set
            {
                m_pvPickerSerialNo = value;
                if (m_pvPickerSerialNo != null)
                {
                    SerialNo = m_pvPickerSerialNo.Value;
                }
                this.RaisePropertyChanged("PickerSerialNo");
            }
        }


        /// <summary>
        /// The full set of serial choices. FilteredSerialList holds a separate list reference, so
        /// replacing one does not change the other.
        /// </summary>
        public List<PickerValue> SerialList
        {
            get { return m_lstSerialList; }
            set
            {
                m_lstSerialList = value;
                this.RaisePropertyChanged("SerialList");
            }
        }


        public List<PickerValue> FilteredSerialList
        {
            get { return m_lstFilteredSerialList; }
            set
            {
                m_lstFilteredSerialList = value;
                this.RaisePropertyChanged("FilteredSerialList");
            }
        }


        public List<PalletLocation> PalletLocations
        {
            get { return m_lstPalletLocations; }
            set
            {
                m_lstPalletLocations = value;
                this.RaisePropertyChanged("PalletLocations");
            }
        }

        private PalletLocation m_plPreviousLocation;

        /// <summary>
        /// A pallet location kept in its own property, apart from the PalletLocations list.
        /// </summary>
        public PalletLocation PreviousLocation
        {
            get { return m_plPreviousLocation; }
            set
            {
                m_plPreviousLocation = value;
                this.RaisePropertyChanged("PreviousLocation");
            }
        }


        private int m_intPickingOrderInvoicePrintQty;


        private string m_strPickingOrderInvoicePrintLabel;
        private bool m_blnPrintInvoiceAfterOrderPicked;
        private bool m_blnPromptPrintQty;
        private string m_strPickingOrderCustomerLabel2PrintLabel;
        private string m_strPickingOrderCustomerLabelPrintLabel;
        private string m_strPickingOrderProductionRequestPrintLabel;


        public string EANQty
        {
            get { return m_strEANQty; }
            set
            {
                m_strEANQty = value;
                this.RaisePropertyChanged("EANQty");
            }
        }

        private bool m_blnIsPopupSerial = false;
        public bool IsPopupSerial
        {
            get { return m_blnIsPopupSerial; }
            set
            {
                m_blnIsPopupSerial = value;
                this.RaisePropertyChanged("IsPopupSerial");
            }
        }

        private bool m_blnIsPopupProductQtyWeight = false;
        public bool IsPopupProductQtyWeight
        {
            get { return m_blnIsPopupProductQtyWeight; }
            set
            {
                m_blnIsPopupProductQtyWeight = value;
                this.RaisePropertyChanged("IsPopupProductQtyWeight");
            }
        }

        public string ScanLogCode
        {
            get { return m_strScanLogCode; }
            set
            {
                m_strScanLogCode = value;
                this.RaisePropertyChanged("ScanLogCode");
            }
        }

        private bool m_blnSelectCustomerLabel;

        /// <summary>
        /// Public backing field. Code that writes it directly changes the value without raising
        /// "SelectedTransactionPC", unlike writes through the property.
        /// </summary>
        public TransactionPC m_tpSelectedTransactionPC;

        public TransactionPC SelectedTransactionPC
        {
            get { return m_tpSelectedTransactionPC; }
            set
            {
                m_tpSelectedTransactionPC = value;
                this.RaisePropertyChanged("SelectedTransactionPC");
            }
        }

        public List<TransactionPC> TransactionPCs
        {
            get { return m_lstTransactionPCs; }
            set
            {
                m_lstTransactionPCs = value;
                this.RaisePropertyChanged("TransactionPCs");
            }
        }

        public string SalesInitials
        {
            get { return m_strSalesInitials; }
            set
            {
                m_strSalesInitials = value;
                this.RaisePropertyChanged("SalesInitials");
            }
        }

        private bool m_blnIsShowInitials = true;
        public bool IsShowInitials
        {
            get { return m_blnIsShowInitials; }
            set
            {
                m_blnIsShowInitials = value;
                this.RaisePropertyChanged("IsShowInitials");
            }
        }

        public string RemoveSerialNo
        {
            get { return m_strRemoveSerialNo; }
            set
            {
                m_strRemoveSerialNo = value;
                this.RaisePropertyChanged("RemoveSerialNo");
            }
        }

        private bool m_blnIsRemoving = false;
        public bool IsRemoving
        {
            get { return m_blnIsRemoving; }
            set
            {
                m_blnIsRemoving = value;
                this.RaisePropertyChanged("IsRemoving");
            }
        }

        public string RemovePalletNo
        {
            get { return m_strRemovePalletNo; }
            set
            {
                m_strRemovePalletNo = value;
                this.RaisePropertyChanged("RemovePalletNo");
            }
        }

        private bool m_blnIsRemovingPallets = false;
        public bool IsRemovingPallets
        {
            get { return m_blnIsRemovingPallets; }
            set
            {
                m_blnIsRemovingPallets = value;
                this.RaisePropertyChanged("IsRemovingPallets");
            }
        }

        private bool m_blnIsPopupPrintCustomer = false;
        public bool IsPopupPrintCustomer
        {
            get { return m_blnIsPopupPrintCustomer; }
            set
            {
                m_blnIsPopupPrintCustomer = value;
                this.RaisePropertyChanged("IsPopupPrintCustomer");
            }
        }

        public string PrintQty
        {
            get { return m_strPrintQty; }
            set
            {
                m_strPrintQty = value;
                this.RaisePropertyChanged("PrintQty");
            }
        }


        /// <summary>The picking page that resolved this page model (BaseOrderPickingPage).</summary>
        public Page Page { get; set; }

        private SfListView m_ListView;
        public SfListView ListView
        {
            get { return m_ListView; }
            set
            {
                m_ListView = value;
                this.RaisePropertyChanged("ListView");
            }
        }

        private ProductBarcodeEntity m_CurrentBarcode;
        /// <summary>
        /// A non-null barcode entity copies its ProductCode and traceable flag into ProductCode and
        /// ProductTraceable, each raising its own notification. Null leaves both unchanged.
        /// </summary>
        public ProductBarcodeEntity CurrentBarcode
        {
            get { return m_CurrentBarcode; }
            set
            {
                m_CurrentBarcode = value;
                if (m_CurrentBarcode != null)
                {
                    ProductCode = m_CurrentBarcode.ProductCode;
                    ProductTraceable = m_CurrentBarcode.ProductTraceble;
                }
                this.RaisePropertyChanged("CurrentBarcode");
            }
        }

        private Entry m_SelectedEntry;
        public Entry SelectedEntry
        {
            get { return m_SelectedEntry; }
            set
            {
                m_SelectedEntry = value;
                this.RaisePropertyChanged("SelectedEntry");
            }
        }

        private ProductOrders m_poProductOrder;
        public ProductOrders ProductOrder
        {
            get { return m_poProductOrder; }
            set
            {
                m_poProductOrder = value;
                this.RaisePropertyChanged("ProductOrder");
            }
        }

        /// <summary>
        /// Multi-order mode is on whenever ProductOrder is non-null. This property raises no
        /// notification of its own when ProductOrder changes.
        /// </summary>
        public bool IsMultipleOrders => ProductOrder != null;

        private SMSOrder m_SelectedOrder;
        /// <summary>
        /// Fills the header fields from the order. In single-order mode OrderNo is the order's own
        /// number. In multi-order mode OrderNo shows the group's ProductCode, and the matching
        /// entry in ProductOrder.Orders is found by OrderID and replaced with this instance.
        /// Setting null blanks the header fields and clears m_blnIsNoSO.
        /// </summary>
        public SMSOrder SelectedOrder
        {
            get { return m_SelectedOrder; }
            set
            {
                m_SelectedOrder = value;
                if (m_SelectedOrder != null)
                {
                    if (!IsMultipleOrders)
                    {
                        OrderNo = m_SelectedOrder.OrderNo;
                    }
                    else
                    {
                        // OrderIndex becomes -1 when no order in the group has this OrderID. The
                        // replacement is then skipped and the group list stays as it was.
                        OrderIndex = ProductOrder.Orders.FindIndex(o => o.OrderID == m_SelectedOrder.OrderID);
                        if (OrderIndex > -1)
                        {
                            ProductOrder.Orders[OrderIndex] = m_SelectedOrder;
                        }
                        OrderNo = ProductOrder.ProductCode;
                    }
                    CustomerName = m_SelectedOrder.CompanyName;
                    OrderNote = m_SelectedOrder.OrderNote;
                    m_blnIsNoSO = m_SelectedOrder.IsNoSO;

                    // Initials are built only when both names are non-empty. A first name starting
                    // with J and a last name starting with K gives "J.K". Otherwise SalesInitials
                    // keeps its previous value. A null name would throw at Length.
                    if (m_SelectedOrder.EmployeeFirstName.Length > 0 && m_SelectedOrder.EmployeeLastName.Length > 0)
                    {
                        SalesInitials = m_SelectedOrder.EmployeeFirstName.Substring(0, 1) + "." + m_SelectedOrder.EmployeeLastName.Substring(0, 1);
                    }
                }
                else
                {
                    OrderNo = string.Empty;
                    CustomerName = string.Empty;
                    OrderNote = string.Empty;
                    m_blnIsNoSO = false;
                    SalesInitials = string.Empty;
                }
                this.RaisePropertyChanged("SelectedOrder");
            }
        }

        private ObservableRangeCollection<SMSOrderDetail> m_OrderDetailList;
        /// <summary>
        /// Replacing the collection raises only "OrderDetailList". OrderedQty and OrderType read
        /// from it but are not re-notified here.
        /// </summary>
        public ObservableRangeCollection<SMSOrderDetail> OrderDetailList
        {
            get { return m_OrderDetailList; }
            set
            {
                m_OrderDetailList = value;
                this.RaisePropertyChanged("OrderDetailList");
            }
        }

        private List<string> m_lstDeliveryDays;
        public List<string> DeliveryDays
        {
            get { return m_lstDeliveryDays; }
            set
            {
                m_lstDeliveryDays = value;
                this.RaisePropertyChanged("DeliveryDays");
            }
        }

        private string m_PopupTitle;
        public string PopupTitle
        {
            get { return m_PopupTitle; }
            set
            {
                m_PopupTitle = value;
                this.RaisePropertyChanged("PopupTitle");
            }
        }

        private bool m_IsPopup;
        public bool IsPopup
        {
            get { return m_IsPopup; }
            set
            {
                m_IsPopup = value;
                this.RaisePropertyChanged("IsPopup");
            }
        }

        private bool m_IsPopupCartonCounts;
        public bool IsPopupCartonCounts
        {
            get { return m_IsPopupCartonCounts; }
            set
            {
                m_IsPopupCartonCounts = value;
                this.RaisePropertyChanged("IsPopupCartonCounts");
            }
        }

        private bool m_IsPopupNoProducts;
        public bool IsPopupNoProducts
        {
            get { return m_IsPopupNoProducts; }
            set
            {
                m_IsPopupNoProducts = value;
                this.RaisePropertyChanged("IsPopupNoProducts");
            }
        }

        private bool m_IsPopupUpdate;
        public bool IsPopupUpdate
        {
            get { return m_IsPopupUpdate; }
            set
            {
                m_IsPopupUpdate = value;
                this.RaisePropertyChanged("IsPopupUpdate");
            }
        }

        private bool m_IsPopupCalender;
        public bool IsPopupCalender
        {
            get { return m_IsPopupCalender; }
            set
            {
                m_IsPopupCalender = value;
                this.RaisePropertyChanged("IsPopupCalender");
            }
        }

        private bool m_IsPopupProductWeight;
        public bool IsPopupProductWeight
        {
            get { return m_IsPopupProductWeight; }
            set
            {
                m_IsPopupProductWeight = value;
                this.RaisePropertyChanged("IsPopupProductWeight");
            }
        }

        private bool m_IsPopupAddItemNote;
        public bool IsPopupAddItemNote
        {
            get { return m_IsPopupAddItemNote; }
            set
            {
                m_IsPopupAddItemNote = value;
                this.RaisePropertyChanged("IsPopupAddItemNote");
            }
        }

        private decimal m_ProductWeight;
        public decimal ProductWeight
        {
            get { return m_ProductWeight; }
            set
            {
                m_ProductWeight = value;
                this.RaisePropertyChanged("ProductWeight");
            }
        }

        private int m_ItemIndex;
        /// <summary>
        /// Index into OrderDetailList that OrderedQty and OrderType read, and that
        /// AddItemNoteCommand passes to PromptLocked. Any value is accepted, and readers check the
        /// range themselves.
        /// </summary>
        public int ItemIndex
        {
            get { return m_ItemIndex; }
            set
            {
                m_ItemIndex = value;
                this.RaisePropertyChanged("ItemIndex");
            }
        }

        private int m_intOrderIndex;
        /// <summary>
        /// Set by the SelectedOrder setter to the order's position within ProductOrder.Orders, or
        /// -1 when it is not found.
        /// </summary>
        public int OrderIndex
        {
            get { return m_intOrderIndex; }
            set
            {
                m_intOrderIndex = value;
                this.RaisePropertyChanged("OrderIndex");
            }
        }

        private bool m_IsOverride;
        public bool IsOverride
        {
            get { return m_IsOverride; }
            set
            {
                m_IsOverride = value;
                this.RaisePropertyChanged("IsOverride");
            }
        }

        private int m_PopupHeight;
        public int PopupHeight
        {
            get { return m_PopupHeight; }
            set
            {
                m_PopupHeight = value;
                this.RaisePropertyChanged("PopupHeight");
            }
        }

        private string m_PickedQty;
        public string PickedQty
        {
            get { return m_PickedQty; }
            set
            {
                m_PickedQty = value;
                this.RaisePropertyChanged("PickedQty");
            }
        }

        private string m_PickedWeight;
        public string PickedWeight
        {
            get { return m_PickedWeight; }
            set
            {
                m_PickedWeight = value;
                this.RaisePropertyChanged("PickedWeight");
            }
        }

        private string m_strOrderNo;
        public string OrderNo
        {
            get { return m_strOrderNo; }
            set
            {
                m_strOrderNo = value;
                this.RaisePropertyChanged("OrderNo");
            }
        }

        private string m_strCustomerName;
        public string CustomerName
        {
            get { return m_strCustomerName; }
            set
            {
                m_strCustomerName = value;
                this.RaisePropertyChanged("CustomerName");
            }
        }

        private decimal m_PickWeightTolerance;
        public decimal PickWeightTolerance
        {
            get { return m_PickWeightTolerance; }
            set
            {
                m_PickWeightTolerance = value;
                this.RaisePropertyChanged("PickWeightTolerance");
            }
        }

        private string[] m_CartonCountMode;
        /// <summary>
        /// Mode keys for the carton-count popup. ResetCounts acts on "HOOK", "FRESH", "FROZEN" and
        /// "CARTON" and ignores any other entry. CartonCountsCommand refuses to open the popup when
        /// the array is empty.
        /// </summary>
        public string[] CartonCountMode
        {
            get { return m_CartonCountMode; }
            set
            {
                m_CartonCountMode = value;
                this.RaisePropertyChanged("CartonCountMode");
            }
        }

        /// <summary>
        /// ResetCounts sets this back to 0 after a successful reset.
        /// </summary>
        private int m_CartonCountModeIndex;
        public int CartonCountModeIndex
        {
            get { return m_CartonCountModeIndex; }
            set
            {
                m_CartonCountModeIndex = value;
                this.RaisePropertyChanged("CartonCountModeIndex");
            }
        }

        private bool m_CartonCountSuppressIfZero;
        public bool CartonCountSuppressIfZero
        {
            get { return m_CartonCountSuppressIfZero; }
            set
            {
                m_CartonCountSuppressIfZero = value;
                this.RaisePropertyChanged("CartonCountSuppressIfZero");
            }
        }

        private string m_Count;
        public string Count
        {
            get { return m_Count; }
            set
            {
                m_Count = value;
                this.RaisePropertyChanged("Count");
            }
        }

        private string m_CartonCountLabelText;
        public string CartonCountLabelText
        {
            get { return m_CartonCountLabelText; }
            set
            {
                m_CartonCountLabelText = value;
                this.RaisePropertyChanged("CartonCountLabelText");
            }
        }

        private int m_PickingID;
        public int PickingID
        {
            get { return m_PickingID; }
            set
            {
                m_PickingID = value;
                this.RaisePropertyChanged("PickingID");
            }
        }

        private DateTime m_NoProductSelectedDate;
        public DateTime NoProductSelectedDate
        {
            get { return m_NoProductSelectedDate; }
            set
            {
                m_NoProductSelectedDate = value;
                this.RaisePropertyChanged("NoProductSelectedDate");
            }
        }

        private bool m_IsFreshCount;
        public bool IsFreshCount
        {
            get { return m_IsFreshCount; }
            set
            {
                m_IsFreshCount = value;
                this.RaisePropertyChanged("IsFreshCount");
            }
        }

        private bool m_IsFrozenCount;
        public bool IsFrozenCount
        {
            get { return m_IsFrozenCount; }
            set
            {
                m_IsFrozenCount = value;
                this.RaisePropertyChanged("IsFrozenCount");
            }
        }

        private bool m_IsHookCount;
        public bool IsHookCount
        {
            get { return m_IsHookCount; }
            set
            {
                m_IsHookCount = value;
                this.RaisePropertyChanged("IsHookCount");
            }
        }

        private bool m_IsCartonCount;
        public bool IsCartonCount
        {
            get { return m_IsCartonCount; }
            set
            {
                m_IsCartonCount = value;
                this.RaisePropertyChanged("IsCartonCount");
            }
        }

        private string m_NewItemNote;
        public string NewItemNote
        {
            get { return m_NewItemNote; }
            set
            {
                m_NewItemNote = value;
                this.RaisePropertyChanged("NewItemNote");
            }
        }

        private string m_OrderNote;
        public string OrderNote
        {
            get { return m_OrderNote; }
            set
            {
                m_OrderNote = value;
                this.RaisePropertyChanged("OrderNote");
            }
        }

        #endregion
        #region Commands

        /// <summary>
        /// The property is expression-bodied, so each read creates a new Command. Bindings that
        /// read it once keep their own instance.
        /// </summary>
        public Command AddItemNoteCommand => new Command(async () =>
        {
            await this.ScreenLoading("Loading...");
            try
            {
                // PromptLocked runs before the popup opens. If it throws, the popup is never shown
                // and the exception goes to ManageExceptions.
                PromptLocked(ItemIndex);
                this.PopupShow(6);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                // Runs on success and on error, so the loading state started by ScreenLoading is
                // always ended.
                ScreenFinished();
            }
        });

        /// <summary>
        /// Unlike the other commands, this one does not call ScreenLoading first, but it still
        /// calls ScreenFinished in finally. A null CartonCountMode throws a NullReferenceException
        /// at Length, which the catch reports like the AlertException.
        /// </summary>
        public Command CartonCountsCommand => new Command(async () =>
        {
            try
            {
                if (CartonCountMode.Length < 1)
                {
                    throw new AlertException("Carton Count Mode has not been set!");
                }
                else
                {
                    this.PopupShow(1);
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
        });

        /// <summary>
        /// After the user answers Yes, one reset route is chosen. IsFreshline uses
        /// ResetCartonCounts. Otherwise the local config flag "SMSOrdersCartonCountPerItem"
        /// (default false) selects the per-line reset. If neither applies, ResetCounts resets the
        /// order-level counts. Answering No only ends the loading state.
        /// </summary>
        public Command ResetCartonCountsCommand => new Command(async () =>
        {
            await this.ScreenLoading("Loading...");
            try
            {
                // Alert returns true when the first button, "Yes", is chosen. Only then is
                // anything changed.
                if (await Alert("Alert", "Are you sure you want to RESET the carton counts?", "Yes", "No"))
                {
                    if (IsFreshline)
                    {
                        await ResetCartonCounts();
                    }
                    else if (App.Database.GetxLocalConfigBoolean("SMSOrdersCartonCountPerItem", false))
                        await ResetLineCartonCounts();
                    else
                    {
                        await ResetCounts();
                    }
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
        });

        /// <summary>
        /// Works on a clone of SelectedOrder, so the shown order stays untouched if the database
        /// update fails. For each mode key, the key's entry is removed from the note and its
        /// counter is set to zero. FRESH and FROZEN also subtract their count from OrderCartonCount
        /// and update or remove the CARTONS note entry. Keys are handled in array order, so the
        /// order of CartonCountMode entries can change the final total.
        /// </summary>
        private async Task ResetCounts()
        {
            var tempOrder = SelectedOrder.Clone();
            foreach (var item in CartonCountMode)
            {
                switch (item)
                {
                    case "HOOK":
                        // The current hook count is passed as the value to remove before the
                        // counter is set to zero, because zeroing first would lose that value.
                        tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "HOOK", tempOrder.OrderHookCount.ToString());
                        tempOrder.OrderHookCount = 0;
                        break;
                    case "FRESH":
                        tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "FRESH", tempOrder.OrderFreshCount.ToString());
                        // The total before subtraction is kept because the CARTONS note entry is
                        // matched or rewritten using that old value. For example, with 10 cartons
                        // and a fresh count of 4, the total becomes 6 and the entry is changed
                        // from "10" to "6".
                        int intCartonCountBeforeFresh = tempOrder.OrderCartonCount;
                        tempOrder.OrderCartonCount -= tempOrder.OrderFreshCount;
                        // When the subtraction leaves less than 1, the CARTONS entry is removed
                        // instead of rewritten. For example, with 4 cartons and a fresh count of
                        // 4, the total becomes 0 and the entry written with "4" is removed.
                        if (tempOrder.OrderCartonCount < 1)
                        {
                            tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "CARTONS", intCartonCountBeforeFresh.ToString());
                        }
                        else
                        {
                            tempOrder.OrderNote = AlterNoteByKey("CARTONS", tempOrder.OrderNote, tempOrder.OrderCartonCount.ToString(), intCartonCountBeforeFresh.ToString());
                        }
                        tempOrder.OrderFreshCount = 0;
                        break;
                    case "FROZEN":
                        tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "FROZEN", tempOrder.OrderFrozenCount.ToString());
                        // Follows the same steps as FRESH with the frozen count. If FRESH ran
                        // earlier in the loop, the total captured here already has the fresh count
                        // taken off.
                        int intCartonCountBeforeFrozen = tempOrder.OrderCartonCount;
                        tempOrder.OrderCartonCount -= tempOrder.OrderFrozenCount;
                        if (tempOrder.OrderCartonCount < 1)
                        {
                            tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "CARTONS", intCartonCountBeforeFrozen.ToString());
                        }
                        else
                        {
                            tempOrder.OrderNote = AlterNoteByKey("CARTONS", tempOrder.OrderNote, tempOrder.OrderCartonCount.ToString(), intCartonCountBeforeFrozen.ToString());
                        }
                        tempOrder.OrderFrozenCount = 0;
                        break;
                    case "CARTON":
                        // Removes the CARTONS entry using the current total and sets the total to
                        // zero. If FRESH or FROZEN came before this key in the array, the total
                        // has already been reduced.
                        tempOrder.OrderNote = RemoveNoteByValue(tempOrder.OrderNote, "CARTONS", tempOrder.OrderCartonCount.ToString());
                        tempOrder.OrderCartonCount = 0;
                        break;
                }
            }
            // A result below 1 is treated as failure and thrown as an AlertException. The
            // command's catch reports it, and SelectedOrder still holds the unmodified order
            // because the assignment below is never reached.
            if (DBSQLSMSOrder.UpdateCartonCounts(MyDeclaration.SQLSMSConnectionString, tempOrder) < 1)
            {
                throw new AlertException("Unable to reset carton counts!");
            }
            await Alert("Success", "Successfully Reset Carton Counts", "OK");
            // Assigning through the property re-runs the SelectedOrder setter, which refreshes
            // OrderNo, CustomerName, OrderNote and m_blnIsNoSO from the updated clone.
            SelectedOrder = tempOrder;
            PopupClose();
            CartonCountModeIndex = 0;
            // Reassigns the note from the order that was just set. The value matches what the
            // setter already wrote.
            OrderNote = SelectedOrder.OrderNote;
            // Recomputes the displayed totals from the reset order.
            this.TotalCartonCount();
        }

        /// <summary>
        /// Clears the per-line counts in the database for the selected order, then sets
        /// OrdersDetailCartonCount to zero on each loaded line so the list matches without a
        /// reload. The database call's return value is not checked, so success is reported whatever
        /// it returns. A null SelectedOrder or OrderDetailList throws here, and the command's catch
        /// reports it.
        /// </summary>
        private async Task ResetLineCartonCounts()
        {
            DBSQLSMSOrder.ResetOrderDetailCounts(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
            foreach (var item in OrderDetailList)
            {
                item.OrdersDetailCartonCount = 0;
            }
            await Alert("Success", "Successfully Reset Carton Counts", "OK");
            PopupClose();
            // Recomputes totals after the in-memory lines are zeroed, so the totals reflect the
            // reset counts.
            this.TotalCartonCount();
        }

        private bool m_blnIsPopupAddContainer;

        #endregion

    }
}
