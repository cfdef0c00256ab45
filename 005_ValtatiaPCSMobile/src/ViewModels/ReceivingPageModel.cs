/*
 * Drives a goods-receiving screen that loads purchase orders for a date window and builds a
 * distinct supplier list from them. The user can filter that list by text, tap a supplier to see
 * its orders in a popup, and open an order's detail page. A scanned barcode is first tried as an
 * order number and then as a product code, and either navigates straight to the order or shows the
 * matching orders in the popup. PurchaseOrders holds the loaded orders and Suppliers the distinct
 * suppliers derived from them. Supplierlist and PurchaseOrderList are the filtered views bound to
 * the lists. Init must set the dates and the pallet location before GetPurchaseOrders runs. Later
 * appearances of the page reload only after Init has issued the first load.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using FreshMvvm;
using Xamarin.Forms;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Receives scanner input through BarcodeScanned, which the IBarcodeListener contract requires.
    /// </summary>
    public class ReceivingPageModel : BasePageModel, IBarcodeListener
    {

        /// <summary>
        /// Scans that arrive while one is still being processed, or while the page is hidden, are
        /// dropped, not queued, because the busy flag is checked and set before the first await.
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
                    // The flag is not simply cleared here. If the page disappeared during
                    // processing, busy stays true, so scans stay blocked until ViewIsAppearing
                    // resets both flags.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        /// <summary>
        /// Process Barcode   
        /// </summary>
        /// <param name="strBarcode">strBarcode</param>
        /// <param name="strSymbolName">strSymbolName</param>
        async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // The outer finally guarantees ScreenFinished runs after ScreenLoading even if
            // ManageExceptions itself throws. The inner catch turns every failure, including the
            // not-found AlertException, into a single reported error.
            try
            {
                try
                {
                    await this.ScreenLoading("Please wait");

                    List<Order> lstPOList = new List<Order>();

                    // With a pallet location, both the order lookup and the product fallback are
                    // narrowed to that location's description. Without one, this branch is skipped
                    // even when IsCyreBex is set.
                    if (this.IsCyreBex && m_plLocation != null)
                    {
                        // The scanned text is first treated as an order number, restricted to the
                        // pallet location's description.
                        this.SelectedPurchaseOrder = Order.GetOrder(MyDeclaration.SQLConnectionString, strBarcode, m_plLocation.PalletLocationDescription);
                        if (this.SelectedPurchaseOrder == null)
                        {
                            //Check for PLU

                            string strProductCode = strBarcode;
                            // A barcode that maps to a product is replaced by that product's code.
                            // Otherwise the raw barcode is used as the code. For example, scanning
                            // "12345" with no product match searches orders for product code
                            // "12345".
                            Product item = App.Database.GetProduct(strBarcode, true);
                            if (item != null)
                            {
                                strProductCode = item.ProductCode;
                            }

                            lstPOList = Order.GetOrdersByProductCode(MyDeclaration.SQLConnectionString, strProductCode, m_plLocation.PalletLocationDescription);

                            if (lstPOList.Count == 0)
                            {
                                // Throwing here skips the popup and lands in the catch below,
                                // which reports the message, so an empty result never opens an
                                // empty popup.
                                throw new AlertException("Order Number/Product Code (" + strBarcode + ") not found or inactive!");
                            }

                            // Only this location-restricted branch rewrites OrderName with
                            // references before the list is shown. The unrestricted branch below
                            // shows the names as loaded.
                            SetReferences(lstPOList);

                            this.PopupHeader = "PLU: " + strProductCode;
                            this.PurchaseOrderList = lstPOList;

                            this.IsPopup = true;

                            this.EmitSuccess();
                        }
                        else
                        {
                            // One order matched, so navigation goes straight to its detail page.
                            // SelectPurchaseOrderAsync is not awaited, so the finally's
                            // ScreenFinished may run before navigation completes.
                            this.EmitSuccess();
                            this.SelectPurchaseOrderAsync();
                        }
                    }
                    else
                    {
                        this.SelectedPurchaseOrder = Order.GetOrder(MyDeclaration.SQLConnectionString, strBarcode);
                        if (this.SelectedPurchaseOrder == null)
                        {
                            //Check for PLU

                            string strProductCode = strBarcode;
                            Product item = App.Database.GetProduct(strBarcode, true);
                            if (item != null)
                            {
                                strProductCode = item.ProductCode;
                            }

                            lstPOList = Order.GetOrdersByProductCode(MyDeclaration.SQLConnectionString, strProductCode);

                            if (lstPOList.Count == 0)
                            {
                                throw new AlertException("Order Number/Product Code (" + strBarcode + ") not found or inactive!");
                            }

                            // The header shows the resolved product code, not necessarily the
                            // scanned text.
                            this.PopupHeader = "PLU: " + strProductCode;
                            this.PurchaseOrderList = lstPOList;

                            this.IsPopup = true;
                            this.EmitSuccess();
                        }
                        else
                        {
                            this.EmitSuccess();
                            this.SelectPurchaseOrderAsync();
                        }
                    }
                }
                catch (Exception exc)
                {
                    await this.ManageExceptions(exc, "An error has occured processing the barcode!", true);
                }
            }
            finally
            {
                this.ScreenFinished();
            }
        }

        #region Properties

        /// <summary>
        /// Distinct suppliers derived from the last loaded orders, unsorted, and the source every
        /// supplier filter starts from.
        /// </summary>
        List<Supplier> m_Suppliers = new List<Supplier>();

        /// <summary>
        /// Filtered and name-sorted view of Suppliers that the supplier list binds to.
        /// </summary>
        List<Supplier> m_SupplierList = new List<Supplier>();

        /// <summary>
        /// Orders shown in the popup: those of the tapped supplier, a search result or the orders
        /// matched by a scan.
        /// </summary>
        List<Order> m_PurchaseOrderList = new List<Order>();

        /// <summary>
        /// Every order returned by the last date-range load. PurchaseOrderList is always filtered
        /// from this list or replaced by a query result.
        /// </summary>
        List<Order> m_PurchaseOrders = new List<Order>();

        /// <summary>
        /// While true, BarcodeScanned ignores input. It is set during processing and while the view
        /// is hidden.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Set when the page disappears, so a scan finishing after that keeps the scanner blocked.
        /// </summary>
        private bool m_blnViewHidden;

        /// <summary>
        /// Declarations
        /// </summary>
        string m_SearchText = "";
        /// <summary>
        /// Resolved in Init from the device's configured location. It may be null, which selects
        /// the unrestricted queries.
        /// </summary>
        PalletLocation m_plLocation;
        /// <summary>
        /// Becomes true once Init has issued the first load, so ViewIsAppearing does not reload
        /// before the dates are set.
        /// </summary>
        bool m_blnInitialDone = false;

        bool m_IsPopup;

        DateTime m_PurchaseOrderStartDate;

        DateTime m_PurchaseOrderEndDate;

        int m_intTotalSuppliers;

        int m_intTotalOrders;

        /// <summary>
        /// When true, typing does not filter suppliers live, and filtering happens only through
        /// SearchCommand.
        /// </summary>
        bool m_blnSearchByTap = false;

        /// <summary>
        /// Gets or sets Is Popup
        /// </summary>
        public bool IsPopup
        {
            get
            {
                return this.m_IsPopup;
            }
            set
            {
                m_IsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }


        /// <summary>
        /// Gets or sets Purchase Order Start Date
        /// </summary>
        public DateTime PurchaseOrderStartDate
        {
            get
            {
                return this.m_PurchaseOrderStartDate;
            }
            set
            {
                m_PurchaseOrderStartDate = value;
                RaisePropertyChanged("PurchaseOrderStartDate");
            }
        }

        /// <summary>
        /// Gets or sets Purchase Order End Date
        /// </summary>
        public DateTime PurchaseOrderEndDate
        {
            get
            {
                return this.m_PurchaseOrderEndDate;
            }
            set
            {
                m_PurchaseOrderEndDate = value;
                RaisePropertyChanged("PurchaseOrderEndDate");
            }
        }

        public List<Supplier> Suppliers
        {
            get
            {
                return this.m_Suppliers;
            }
            set
            {
                m_Suppliers = value;
                RaisePropertyChanged("Suppliers");
            }
        }

        public List<Supplier> Supplierlist
        {
            get
            {
                return this.m_SupplierList;
            }
            set
            {
                m_SupplierList = value;
                RaisePropertyChanged("Supplierlist");
            }
        }

        /// <summary>
        /// Gets or sets Selected Supplier
        /// </summary>
        public Supplier SelectedSupplier
        {
            get
            {
                return this.m_SelectedSupplier;
            }
            set
            {
                m_SelectedSupplier = value;
                RaisePropertyChanged("SelectedSupplier");
            }
        }
        Supplier m_SelectedSupplier;


        /// <summary>
        /// Gets or sets Popup Header
        /// </summary>
        public string PopupHeader
        {
            get
            {
                return this.m_strPopupHeader;
            }
            set
            {
                m_strPopupHeader = value;
                RaisePropertyChanged("PopupHeader");
            }
        }
        string m_strPopupHeader;


        /// <summary>
        /// Gets or sets Total Suppliers
        /// </summary>
        public int TotalSuppliers
        {
            get
            {
                return this.m_intTotalSuppliers;
            }
            set
            {
                m_intTotalSuppliers = value;
                RaisePropertyChanged("TotalSuppliers");
            }
        }

        /// <summary>
        /// Gets or sets Total Orders
        /// </summary>
        public int TotalOrders
        {
            get
            {
                return this.m_intTotalOrders;
            }
            set
            {
                m_intTotalOrders = value;
                RaisePropertyChanged("TotalOrders");
            }
        }

        /// <summary>
        /// Gets or sets Purchase Order List
        /// </summary>
        public List<Order> PurchaseOrderList
        {
            get
            {
                return this.m_PurchaseOrderList;
            }
            set
            {
                m_PurchaseOrderList = value;

                // A null assignment leaves TotalOrders at its previous count.
                if (value != null)
                {
                    this.TotalOrders = m_PurchaseOrderList.Count;
                }

                RaisePropertyChanged("PurchaseOrderList");
            }
        }

        public List<Order> PurchaseOrders
        {
            get
            {
                return this.m_PurchaseOrders;
            }
            set
            {
                m_PurchaseOrders = value;
                RaisePropertyChanged("PurchaseOrders");
            }
        }

        /// <summary>
        /// Gets or sets Selected Purchase Order
        /// </summary>
        public Order SelectedPurchaseOrder
        {
            get
            {
                return this.m_SelectedPurchaseOrder;
            }
            set
            {
                m_SelectedPurchaseOrder = value;
                RaisePropertyChanged("SelectedPurchaseOrder");
            }
        }
        Order m_SelectedPurchaseOrder;

        ObservableRangeCollection<OrderDetail> m_OrderDetailList;
        public ObservableRangeCollection<OrderDetail> OrderDetailList
        {
            get
            {
                return this.m_OrderDetailList;
            }
            set
            {
                m_OrderDetailList = value;
                RaisePropertyChanged("OrderDetailList");
            }
        }

        public string SearchText
        {
            get { return m_SearchText; }
            set
            {
                m_SearchText = value;
                // With live search, every change to the text, including the reset in FullSearch,
                // immediately refilters Supplierlist.
                if (!m_blnSearchByTap)
                {
                    this.SearchBySupplierName();
                }
                RaisePropertyChanged("SearchText");
            }
        }
        #endregion


        #region Commands

        /// <summary>
        /// A new Command is built on every property read. SelectPurchaseOrderAsync handles its own
        /// exceptions, so the catch here only sees failures raised before its first await.
        /// </summary>
        public Command SelectPurchaseOrderCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        this.SelectPurchaseOrderAsync();
                    }
                    catch (Exception exc)
                    {
                        await this.ManageExceptions(exc, "An error has occured selecting purchase orders!", true);
                    }
                    finally
                    {
                        this.ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// If obj is not an ItemTappedEventArgs, e is null and reading ItemData throws. The catch
        /// then shows that exception's message.
        /// </summary>
        public Command<object> SupplierTappedCommand
        {
            get
            {
                return new Command<object>(async (obj) =>
                {
                    try
                    {
                        Syncfusion.ListView.XForms.ItemTappedEventArgs e = obj as Syncfusion.ListView.XForms.ItemTappedEventArgs;
                        if (e.ItemData != null)
                        {
                            this.SelectedSupplier = (Supplier)e.ItemData;

                            this.PopupHeader = this.SelectedSupplier.SupplierName;

                            // Must follow the assignment of SelectedSupplier, because
                            // SortPurchaseOrders filters by it and does nothing when it is null.
                            this.SortPurchaseOrders();

                            this.IsPopup = true;
                        }
                    }
                    catch (Exception exc)
                    {
                        await this.Error("Error", exc.Message, "OK");
                    }
                });
            }
        }

        /// <summary>
        /// Only records the choice and updates the header. Opening the order is left to
        /// SelectPurchaseOrderCommand.
        /// </summary>
        public Command<object> PurchaseOrderTappedCommand
        {
            get
            {
                return new Command<object>(async (obj) =>
                {
                    try
                    {
                        Syncfusion.ListView.XForms.ItemTappedEventArgs e = obj as Syncfusion.ListView.XForms.ItemTappedEventArgs;
                        if (e.ItemData != null)
                        {
                            this.SelectedPurchaseOrder = (Order)e.ItemData;

                            this.PopupHeader = this.SelectedPurchaseOrder.SupplierName;
                        }
                    }
                    catch (Exception exc)
                    {
                        await this.Error("Error", exc.Message, "OK");
                    }
                });
            }
        }

        public Command SearchCommand { get; }

        /// <summary>
        /// Order search takes precedence. Only when no order matches the text does the supplier
        /// list get a case-insensitive substring filter, so "acme" keeps "ACME Foods".
        /// </summary>
        private async void FullSearch()
        {
            await this.ScreenLoading("Loading...");

            try
            {
                if (!string.IsNullOrWhiteSpace(this.SearchText))
                {
                    List<Order> lstOrders = Order.GetOrdersBySearch(MyDeclaration.SQLConnectionString, this.SearchText);
                    if (lstOrders.Count > 0)
                    {
                        this.PurchaseOrderList = lstOrders;

                        if (this.IsCyreBex)
                        {
                            // Order names get their reference suffix only when IsCyreBex is set,
                            // matching the full load.
                            this.SetReferences(this.PurchaseOrderList);
                        }

                        this.PopupHeader = this.SearchText;

                        this.IsPopup = true;
                    }
                    else
                    {
                        this.Supplierlist = Suppliers.Where(x => x.SupplierName.ToUpper().Contains(this.SearchText.ToUpper())).ToList();
                    }
                }
                else
                {
                    this.Supplierlist = Suppliers;
                }

                // Runs on every path, so even after an order match, the unchanged supplier list is
                // re-sorted and recounted.
                this.Supplierlist = this.Supplierlist.OrderBy(x=> x.SupplierName).ToList();

                this.TotalSuppliers = this.Supplierlist.Count;
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured searching!", true);
            }
            finally
            {
                this.ScreenFinished();
                // Clearing the text runs the SearchText setter. With live search on, this
                // refilters Supplierlist back to all suppliers and replaces the filtered result
                // produced above.
                this.SearchText = "";
            }
        }

        /// <summary>
        /// Rewrites OrderName in place on the shared Order objects, so the change also shows in
        /// every other list holding them. Every "Reference - " occurrence is removed from the note.
        /// For example, OrderNumber "PO100" with note "Reference - ABC" becomes "PO100(ABC)", and
        /// an empty note gives "PO100()". The name is rebuilt from OrderNumber each time, so
        /// running it twice gives the same result.
        /// </summary>
        private void SetReferences(List<Order> lstPurchaseOrderList)
        {
            foreach (Order item in lstPurchaseOrderList)
            {
                string strReference;
                if (!string.IsNullOrWhiteSpace(item.OrderInternalNote))
                {
                    strReference = item.OrderInternalNote.Replace("Reference - ", "");
                }
                else
                {
                    strReference = "";
                }

                item.OrderName = item.OrderNumber + "(" + strReference + ")";
            }
        }
        #endregion


        public ReceivingPageModel()
        {
            // SearchCommand is the only command created once. The others are rebuilt on each read.
            SearchCommand = new Command(this.FullSearch);
        }

        /// <summary>
        /// The query depends on the flags. With IsVisionCustom set, order dates are used and, when
        /// IsCyreBex is set and a location exists, results are narrowed to that location. Without
        /// IsVisionCustom, GetOrdersBetweenDates is used.
        /// </summary>
        public async void GetPurchaseOrders()
        {
            await this.ScreenLoading("Loading...");

            try
            {
                if (this.IsVisionCustom)
                {
                    if (this.IsCyreBex && m_plLocation != null)
                    {
                        this.PurchaseOrders = Order.GetOrdersBetweenOrderDates(
                        MyDeclaration.SQLConnectionString, this.PurchaseOrderStartDate, this.PurchaseOrderEndDate, m_plLocation.PalletLocationDescription);
                    }
                    else
                    {
                        this.PurchaseOrders = Order.GetOrdersBetweenOrderDates(
                        MyDeclaration.SQLConnectionString, this.PurchaseOrderStartDate, this.PurchaseOrderEndDate);
                    }
                }
                else
                {
                    this.PurchaseOrders = Order.GetOrdersBetweenDates(MyDeclaration.SQLConnectionString, this.PurchaseOrderStartDate, this.PurchaseOrderEndDate);
                }

                // Suppliers are made distinct by SupplierCode, and the first order seen supplies
                // the name. For example, orders A (S1), B (S1) and C (S2) yield two suppliers, S1
                // and S2.
                this.Suppliers = new List<Supplier>();
                foreach (Order item in PurchaseOrders)
                {
                    if (!this.Suppliers.Any(x => x.SupplierCode == item.SupplierCode))
                    {
                        Supplier supp = new Supplier
                        {
                            SupplierCode = item.SupplierCode,
                            SupplierName = item.SupplierName
                        };
                        this.Suppliers.Add(supp);
                    }
                }

                if (this.IsCyreBex)
                {
                    this.SetReferences(this.PurchaseOrders);
                }
                // Supplierlist first shares the Suppliers instance. The sort then replaces it with
                // a new list, so Suppliers itself stays unsorted.
                this.Supplierlist = this.Suppliers;

                this.Supplierlist = this.Supplierlist.OrderBy(x=> x.SupplierName).ToList();

                this.TotalSuppliers = this.Supplierlist.Count;

                // Clears the selection because the supplier list was rebuilt. A later
                // SortPurchaseOrders therefore leaves PurchaseOrderList untouched until a supplier
                // is tapped again.
                this.SelectedSupplier = null;
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured retrieving order data!", true);
            }
            finally
            {
                this.ScreenFinished();
            }
        }

        /// <summary>
        /// Filters rather than sorts: it narrows the full PurchaseOrders to the selected supplier's
        /// code.
        /// </summary>
        public async void SortPurchaseOrders()
        {
            try
            {
                if (this.SelectedSupplier != null)
                {
                    // Assigning twice raises the change notifications and updates TotalOrders
                    // twice. The final value is the filtered list.
                    this.PurchaseOrderList = this.PurchaseOrders;
                    this.PurchaseOrderList = this.PurchaseOrderList.Where(x => x.SupplierCode == this.SelectedSupplier.SupplierCode).ToList();
                }
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured searching orders!", true);
            }
        }

        /// <summary>
        /// Matching is a case-insensitive substring test on SupplierName. Blank text restores the
        /// full supplier set, and the result is always sorted by name and counted.
        /// </summary>
        public async void SearchBySupplierName()
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(this.SearchText))
                {
                    this.Supplierlist = Suppliers.Where(x => x.SupplierName.ToUpper().Contains(this.SearchText.ToUpper())).ToList();
                }
                else
                {
                    this.Supplierlist = Suppliers;
                }
                this.Supplierlist = this.Supplierlist.OrderBy(x=> x.SupplierName).ToList();
                this.TotalSuppliers = this.Supplierlist.Count;
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured searching by supplier!", true);
            }
        }

        /// <summary>
        /// Opens the detail page with the selected order as its init data, non-modally and
        /// animated. With no selection, the user is shown an error instead.
        /// </summary>
        public async void SelectPurchaseOrderAsync()
        {
            try
            {
                if (this.SelectedPurchaseOrder != null)
                {
                    await this.CoreMethods.PushPageModel<PurchaseOrderDetailPageModel>(this.SelectedPurchaseOrder, false, true);
                }
                else
                {
                    await this.Error("Error", "No Purchase Order Selected, Please select a Purchase Order!", "OK");
                }
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured selecting an order!", true);
            }
        }


        /// <summary>
        ///  On init
        /// </summary>
        public override async void Init(object initData)
        {
            // Missing config values fall back to no live search and a seven-day window. A range of
            // -14, for example, starts the window fourteen days before now.
            base.Init(initData);
            try
            {
                int intDayRange = -7;

                Config item = App.Database.GetConfig("PCSMobileGoodsReceivedSearchByTap");
                if (item != null)
                {
                    this.m_blnSearchByTap = item.ConfigValue.ConvertToBoolean();
                }
                else
                {
                    this.m_blnSearchByTap = false;
                }

                item = App.Database.GetConfig("PCSMobileGoodsReceivedDateDayRange");
                if (item != null)
                {
                    intDayRange = item.ConfigValue.ConvertToInteger();
                }
                else
                {
                    intDayRange = -7;
                }

                // The location may be null. The IsCyreBex code paths then use the unrestricted
                // queries.
                m_plLocation = App.Database.GetPalletLocation(Helpers.AppSettings.Instance.MyLocationID);

                if (this.IsCyreBex)
                {
                    // When IsCyreBex is set, the configured day range is ignored and the start is
                    // fixed at one year back.
                    this.PurchaseOrderStartDate = DateTime.Now.AddYears(-1);
                }
                else
                {
                    this.PurchaseOrderStartDate = DateTime.Now.AddDays(intDayRange);
                }

                // The window ends at the moment of initialisation, so orders dated later are
                // outside it until the page reappears. Both dates use DateTime.Now again at that
                // point.
                this.PurchaseOrderEndDate = DateTime.Now;

                // Not awaited, so the initialised flag below is set as soon as the load starts,
                // not when it finishes.
                this.GetPurchaseOrders();

                this.m_blnInitialDone = true;

            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured during initial load!", true);
            }
        }

        public override async void ReverseInit(object returnedData)
        {
            // Adds nothing to the base behaviour when a pushed page returns.
            base.ReverseInit(returnedData);
        }

        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            try
            {
                //Protect against breakpoint
                this.m_blnViewHidden = false;
                // Re-enables scanning on every appearance, which also releases a busy flag left
                // set by a scan that finished while the page was hidden.
                this.m_blnScannerBusy = false;

                if (m_blnInitialDone)
                {
                    // The reload is not awaited, so the filter below works on whatever
                    // PurchaseOrders and SelectedSupplier hold when it starts.
                    this.GetPurchaseOrders();

            	    this.SortPurchaseOrders();
                }
            }
            catch (Exception exc)
            {
                // An empty message is passed with false, so failures here are handled with
                // different reporting than the other handlers.
                await this.ManageExceptions(exc, "", false);
            }
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Both flags are set so scans are ignored while hidden, and BarcodeScanned keeps the
            // block in place for a scan already in progress.
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }
    }
}
