/*
 * Builds a purchase order from barcode scans, templates and picked products, stores it in the
 * local database, and sends it to a SQL Server as one order header row plus one row per line item.
 * Lines reach the shared OrderDetails collection through CreateOrderDetail, which both the scan
 * path and products returned from a child page use, and through ApplyTemplate for template lines.
 * Save and Upload run ValidateForm first and then copy the bound fields onto CurrentOrder before
 * anything is written. A successful upload removes the local copy, advances the order counter and
 * leaves the page. Each command turns itself off while it runs, and a busy flag does the same for
 * scans.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Orders;
using Xamarin.Forms;
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Models;
using System.Linq;

namespace Valtatia.PCS.Mobile.Views.Orders
{
	/// <summary>
	/// Page model for a new or reopened purchase order. It also receives scans through
	/// IBarcodeListener.
	/// </summary>
	public class NewPurchaseOrderPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Re-entrancy guard for BarcodeScanned. It is true while a scan is being processed.
        /// </summary>
        private bool m_blnScannerBusy = false;

        /// <summary>
        /// Each command's can-execute delegate reads its own flag field. Toggling the flag and then
        /// calling ChangeCanExecute is what enables or disables the bound button.
        /// </summary>
        public NewPurchaseOrderPageModel()
        {
            SaveCommand = new Command(Save, () => m_blnSaveCommandCanExecute);
            RecallTemplateCommand = new Command(RecallTemplate, () => m_blnRecallTemplateCommandCanExecute);
            UploadCommand = new Command(Upload, () => m_blnUploadCommandCanExecute);
            AddProductCommand = new Command(AddProduct, () => m_blnAddProductCommandCanExecute);
            DeleteCommand = new Command(Delete, () => m_blnDeleteCommandCanExecute);
        }

        #region Public Callback(s)
        /// <summary>
        /// Scans that arrive while an earlier scan is still being processed are dropped, not
        /// queued. Only one scan at a time can add a line.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // The flag is tested and set before the first await. Both steps run on the calling
            // thread, so a second scan that enters here sees the flag already set.
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    // The flag is cleared in finally so that a scan that throws does not block
                    // every later scan.
                    m_blnScannerBusy = false;
                }
            }
        }
        #endregion
        #region Private Function(s)
        /// <summary>
        /// Turns one scan into a new order line. Failures are reported to the user here and never
        /// reach the caller. A product that already has a line is ignored, and its quantity is not
        /// increased.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // The loading screen is shown first so that the finally block's ScreenFinished
                // always pairs with it, on every path including the error paths.
                await ScreenLoading("Please wait");

                // A null result means the text could not be parsed as a product barcode. It is
                // raised as an AlertException so that ManageExceptions shows the message.
                ProductBarcodeEntity barcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);

                if (barcode == null)
                {
                    throw new AlertException("Invalid Barcode. Please download data if needed.");
                }

                // The product is looked up only in the local database, so a product that has not
                // been downloaded yet is reported as not found.
                Product pProduct = App.Database.GetProduct(barcode.ProductCode);

                if (pProduct == null)
                {
                    throw new AlertException(string.Concat("Product Code (", barcode.ProductCode, ") not found. Please download data if needed."));
                }

                // This duplicate check is repeated inside CreateOrderDetail. Here it only skips
                // the call for a product that is already listed.
                if (OrderDetails.FirstOrDefault(i => i.ProductCode == pProduct.ProductCode) == null)
                {
                    await CreateOrderDetail(pProduct);
                }
            }
            catch (ProductNotFoundException ex)
            {
                // Linking an unknown barcode to a product is offered only to master operators, or
                // to everyone when AllowAllUsersToAssociate is set. Other users get an error that
                // sends them to a supervisor.
                if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    // This Alert overload returns true when the user picks "Yes". Choosing "No"
                    // ends the scan with no further action.
                    if (await Alert("Alert", ex.Message, "Yes", "No"))
                    {
                        await ScreenLoading("Loading...");

                        FullBarcode fullBarcode = new FullBarcode
                        {
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };

                        // The raw barcode and its symbology are passed on, so the association page
                        // works with the exact scanned value and not a parsed one.
                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fullBarcode, false, true);
                    }
                }
                else
                {
                    // The raw barcode text is shown in the message so a supervisor can identify
                    // it.
                    await Error("Error", $"The Barcode ({strBarcode}) could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception ex)
            {
                // Any other failure, including the two AlertExceptions above, is shown through
                // ManageExceptions.
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                // Runs on success, on every handled error, and after navigating to the association
                // page.
                ScreenFinished();
            }
        }
		#endregion

        #region Public Propert(ies)
        public SavedOrder CurrentOrder { get { return m_soCurrentOrder; } set { m_soCurrentOrder = value; RaisePropertyChanged(nameof(CurrentOrder)); } }

        /// <summary>
        /// The row chosen in the line list. The Delete command acts on this row and fails with an
        /// alert when it is null.
        /// </summary>
        public SavedOrderDetail SelectedOrderDetail { get { return m_sodSelectedOrderDetail; } set { m_sodSelectedOrderDetail = value; RaisePropertyChanged(nameof(SelectedOrderDetail)); } }

        /// <summary>
        /// Lines of the order being edited. CreateOrderDetail inserts at the top, ApplyTemplate
        /// appends at the end, and Init replaces the whole collection when a saved order is opened.
        /// </summary>
        public ObservableRangeCollection<SavedOrderDetail> OrderDetails { get { return m_lstOrderDetails; } set { m_lstOrderDetails = value; RaisePropertyChanged(nameof(OrderDetails)); } }

        /// <summary>
        /// Loaded from the local database in Init. SelectedSupplier is then matched against this
        /// list by supplier code.
        /// </summary>
        public List<Supplier> Suppliers { get { return m_lstSuppliers; } set { m_lstSuppliers = value; RaisePropertyChanged(nameof(Suppliers)); } }
        public Supplier SelectedSupplier { get { return m_sSelectedSupplier; } set { m_sSelectedSupplier = value; RaisePropertyChanged(nameof(SelectedSupplier)); } }

        /// <summary>
        /// Bound order number. Init fills it with a generated value when the order has none, and
        /// ValidateForm rejects it when empty.
        /// </summary>
        public string OrderNumber { get { return m_strOrderNumber; } set { m_strOrderNumber = value; RaisePropertyChanged(nameof(OrderNumber)); } }

        public string InvoiceNumber { get { return m_strInvoiceNumber; } set { m_strInvoiceNumber = value; RaisePropertyChanged(nameof(InvoiceNumber)); } }

        /// <summary>
        /// The three dates default to the moment the page model is created and are copied onto
        /// CurrentOrder on Save and Upload.
        /// </summary>
        public DateTime Date { get { return m_dtDate; } set { m_dtDate = value; RaisePropertyChanged(nameof(Date)); } }

        public DateTime RequiredDate { get { return m_dtRequiredDate; } set { m_dtRequiredDate = value; RaisePropertyChanged(nameof(RequiredDate)); } }
        public DateTime ReceivedDate { get { return m_dtReceivedDate; } set { m_dtReceivedDate = value; RaisePropertyChanged(nameof(ReceivedDate)); } }

        /// <summary>
        /// Kept as text for the entry field. Save and Upload parse it, and text that cannot be
        /// parsed is stored as 0.
        /// </summary>
        public string Temperature { get { return m_strTemperature; } set { m_strTemperature = value; RaisePropertyChanged(nameof(Temperature)); } }

        /// <summary>
        /// Unit measure names from the local database, loaded in Init for the view to bind to.
        /// </summary>
        public ObservableRangeCollection<string> UnitMeasures { get { return m_lstUnitMeasures; } set { m_lstUnitMeasures = value; RaisePropertyChanged(nameof(UnitMeasures)); } }

        /// <summary>
        /// A new order starts with a fresh SavedOrder. Init replaces it with the passed SavedOrder
        /// when an existing one is reopened.
        /// </summary>
        private SavedOrder m_soCurrentOrder = new SavedOrder();
        private SavedOrderDetail m_sodSelectedOrderDetail;
        private ObservableRangeCollection<SavedOrderDetail> m_lstOrderDetails = new ObservableRangeCollection<SavedOrderDetail>();
        private List<Supplier> m_lstSuppliers = new List<Supplier>();
        private Supplier m_sSelectedSupplier;
        private string m_strOrderNumber = string.Empty;
        private string m_strInvoiceNumber = string.Empty;
        /// <summary>
        /// Set once when the page model is constructed, not when the page is shown.
        /// </summary>
        private DateTime m_dtDate = DateTime.Now;
        private DateTime m_dtRequiredDate = DateTime.Now;
        private DateTime m_dtReceivedDate = DateTime.Now;
        private string m_strTemperature = string.Empty;
        private ObservableRangeCollection<string> m_lstUnitMeasures = new ObservableRangeCollection<string>();
        #endregion

        #region Save Command
        public Command SaveCommand { get; }

        /// <summary>
        /// Cleared while Save runs so the button cannot start a second save before the first one
        /// finishes.
        /// </summary>
        bool m_blnSaveCommandCanExecute = true;

        /// <summary>
        /// Saves the order to the local database without uploading it and, on success, turns on the
        /// Upload command.
        /// </summary>
        private async void Save()
        {
            // The command is disabled before the first await, so a double tap cannot start a
            // second save.
            m_blnSaveCommandCanExecute = false;
            SaveCommand.ChangeCanExecute();

            try
            {
                // An empty result means the form is valid. Otherwise it holds one line per
                // problem.
                string strErrorMessage = ValidateForm();

                if (strErrorMessage.IsEmpty())
                {              
                    // SelectedSupplier is known to be non-null here because ValidateForm reports a
                    // missing supplier.
                    CurrentOrder.SupplierCode = SelectedSupplier.SupplierCode;
                    CurrentOrder.SupplierName = SelectedSupplier.SupplierName;
                    CurrentOrder.OrderNumber = OrderNumber;
                    CurrentOrder.OrderInvoiceNumber = InvoiceNumber;
                    CurrentOrder.OrderDate = Date;
                    CurrentOrder.OrderRequiredDate = RequiredDate;
                    CurrentOrder.OrderReceivedDate = ReceivedDate;

                    // When TryParse fails it leaves the out value at 0. For example, a temperature
                    // of "abc" is saved as 0, and an empty field gives 0 too.
                    decimal decTemperature;
                    decimal.TryParse(Temperature, out decTemperature);
                    CurrentOrder.OrderTemperature = decTemperature;

                    // The header is written first and the lines second, both through the shared
                    // App.Database instance.
                    await App.Database.SavedOrder(CurrentOrder);
                    await App.Database.SaveOrderDetails(OrderDetails.ToList());

                    await Alert($"Saved Order ({OrderNumber})");

                    // Enables Upload after the first successful save of a new order. Init leaves
                    // Upload off for new orders.
                    UploadCommandCanExecute = true;
                }
                else
                {
                    // Validation problems are shown as a plain alert, not raised as exceptions, so
                    // the form stays as it is for correction.
                    await Alert(strErrorMessage);
                }
            }
            catch (Exception e)
            {
                // An empty title is passed, and the displayed text is left to ManageExceptions.
                await ManageExceptions(e, "");
            }
            finally
            {
                // The command is re-enabled in finally, whether the save worked, failed validation
                // or threw.
                m_blnSaveCommandCanExecute = true;
                SaveCommand.ChangeCanExecute();
            }
        }
        #endregion
        #region Recall Template Command
        public Command RecallTemplateCommand { get; }
        bool m_blnRecallTemplateCommandCanExecute = true;
        /// <summary>
        /// Opens the template picker for the chosen supplier. The picked template comes back
        /// through ReverseInit and is applied by ApplyTemplate.
        /// </summary>
        private async void RecallTemplate()
        {
            m_blnRecallTemplateCommandCanExecute = false;
            RecallTemplateCommand.ChangeCanExecute();

            try
            {
                // A template list is per supplier, so a supplier must be chosen before the picker
                // can open.
                if(SelectedSupplier == null)
                {
                    throw new AlertException("Supplier not selected!");
                }

                // The supplier code is the init data for the template page.
                await CoreMethods.PushPageModel<OrderTemplatesPageModel>(SelectedSupplier.SupplierCode, false, true);
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnRecallTemplateCommandCanExecute = true;
                RecallTemplateCommand.ChangeCanExecute();
            }
        }
        #endregion
        #region Upload Command
        /// <summary>
        /// Public setter used by Init and Save. Setting it also calls ChangeCanExecute so the bound
        /// Upload button refreshes at once.
        /// </summary>
        public bool UploadCommandCanExecute { get { return m_blnUploadCommandCanExecute; } set { m_blnUploadCommandCanExecute = value; UploadCommand.ChangeCanExecute(); } }

        public Command UploadCommand { get; }
        bool m_blnUploadCommandCanExecute = true;
        /// <summary>
        /// Server OrderID of a header that an earlier upload from this page model instance has
        /// already inserted. Guid.Empty means no header has been inserted yet. The value is lost
        /// when the page model is discarded.
        /// </summary>
        Guid m_guidUploadedOrderID = Guid.Empty;

        /// <summary>
        /// Full upload sequence: validate, save locally, optionally drop zero-quantity lines, send
        /// to the server, remove the local copy, then leave the page.
        /// </summary>
        private async void Upload()
        {
            m_blnUploadCommandCanExecute = false;
            UploadCommand.ChangeCanExecute();

            // The loading screen is shown before the try block, and the finally block's
            // ScreenFinished hides it on every outcome.
            await ScreenLoading("Uploading");
            try
            {
                // Unlike Save, a validation failure is raised as an AlertException, which ends the
                // upload before anything is written.
                string strErrorMessage = ValidateForm();

                if (strErrorMessage.IsEmpty())
                {
                    CurrentOrder.SupplierCode = SelectedSupplier.SupplierCode;
                    CurrentOrder.SupplierName = SelectedSupplier.SupplierName;
                    CurrentOrder.OrderNumber = OrderNumber;
                    CurrentOrder.OrderInvoiceNumber = InvoiceNumber;
                    CurrentOrder.OrderDate = Date;
                    CurrentOrder.OrderRequiredDate = RequiredDate;
                    CurrentOrder.OrderReceivedDate = ReceivedDate;

                    decimal decTemperature;
                    decimal.TryParse(Temperature, out decTemperature);
                    CurrentOrder.OrderTemperature = decTemperature;

                    // The order is saved locally before the network step, so a failed upload still
                    // leaves the latest edits on the device.
                    await App.Database.SavedOrder(CurrentOrder);
                    await App.Database.SaveOrderDetails(OrderDetails.ToList());
                }
                else
                {
                    // The collected validation messages become the alert text shown by
                    // ManageExceptions.
                    throw new AlertException(strErrorMessage);
                }

                // Runs after the local save. A line removed here leaves only the in-memory list,
                // and its saved record stays until the deletes after a successful upload.
                await CheckLineItems();
                // Any failure on the server side jumps to the catch block. The local records are
                // then kept and the order counter is not advanced.
                await BulkUpload();

                // The local lines are deleted before the local header, both keyed by SavedOrderID.
                await App.Database.DeleteSavedOrderDetails(CurrentOrder.SavedOrderID);
                await App.Database.DeleteSavedOrders(CurrentOrder.SavedOrderID);

                await Alert("Order Successfully Uploaded!");

                // The counter advances only after a successful upload, so the next new order gets
                // the next generated number from Init.
                AppSettings.Instance.PurchaseOrderAutoIncrementNo += 1;

                // Leaves the page once the upload has completed.
                await CoreMethods.PopPageModel();
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                // Upload is re-enabled on every outcome, including after a successful upload just
                // before the page is popped.
                m_blnUploadCommandCanExecute = true;
                UploadCommand.ChangeCanExecute();

                ScreenFinished();
            }
        }
        #endregion
        #region AddProductP Command
        public Command AddProductCommand { get; }
        bool m_blnAddProductCommandCanExecute = true;
        /// <summary>
        /// Opens the product picker. The chosen Product comes back through ReverseInit, which adds
        /// it as a line.
        /// </summary>
        private async void AddProduct()
        {
            m_blnAddProductCommandCanExecute = false;
            AddProductCommand.ChangeCanExecute();

            try
            {
                // No init data is passed to the product page.
                await CoreMethods.PushPageModel<ProductPageModel>();
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnAddProductCommandCanExecute = true;
                AddProductCommand.ChangeCanExecute();
            }
        }
        #endregion
        #region Delete Command
        public Command DeleteCommand { get; }
        bool m_blnDeleteCommandCanExecute = true;
        /// <summary>
        /// Removes the selected line from the local database first and then from the list.
        /// </summary>
        private async void Delete()
        {
            m_blnDeleteCommandCanExecute = false;
            DeleteCommand.ChangeCanExecute();

            try
            {
                if(SelectedOrderDetail == null)
                {
                    throw new AlertException("Item not selected!");
                }

                // A local copy makes sure the same object is used for the database delete and for
                // the list removal, even if the selection changes during the await.
                SavedOrderDetail soOrderDetail = SelectedOrderDetail;
                // If this delete throws, the list removal below is skipped and the line stays
                // visible.
                await App.Database.DeleteSavedOrderDetail(soOrderDetail);

                // Remove matches by object reference in the collection, so the row removed is the
                // one that was selected.
                OrderDetails.Remove(soOrderDetail);
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "");
            }
            finally
            {
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();
            }
        }
        #endregion
        #region Command(s) Function(s)
        /// <summary>
        /// Collects every problem rather than stopping at the first one. For example, with no
        /// supplier and an empty order number it returns "Supplier not selected\nOrder Number is
        /// invalid\n".
        /// </summary>
        private string ValidateForm()
        {
            string strErrorMessage = string.Empty;

            if (SelectedSupplier == null)
            {
                strErrorMessage += "Supplier not selected\n";
            }

            if (OrderNumber.IsEmpty())
            {
                strErrorMessage += "Order Number is invalid\n";
            }

            // An empty string signals a valid form to Save and Upload.
            return strErrorMessage;
        }

        /// <summary>
        /// Adds the template's products to the list. These lines are not written to the local
        /// database until the next Save or Upload.
        /// </summary>
        private void ApplyTemplate(string strSupplierCode, string strOrderTemplateName)
        {
            List<OrderTemplate> lstOrderTemplates = App.Database.GetOrderTemplates(strSupplierCode, strOrderTemplateName);

            foreach (OrderTemplate oOrderTemplate in lstOrderTemplates)
            {
                Product pProduct = App.Database.GetProduct(oOrderTemplate.OrderTemplateProductCode);

                // Template rows whose product is missing locally are skipped without a message,
                // and so are products that already have a line.
                if (pProduct != null && OrderDetails.FirstOrDefault(i => i.ProductCode == pProduct.ProductCode) == null)
                {
                    // Template lines are appended at the end, while scanned or picked products go
                    // to the top through CreateOrderDetail.
                    OrderDetails.Add(new SavedOrderDetail(CurrentOrder.SavedOrderID, oOrderTemplate, pProduct.ProductDescription));
                }
            }
        }

        /// <summary>
        /// Sends CurrentOrder and every line in OrderDetails to SQL Server over one connection. The
        /// header goes first because every line row carries the header's OrderID.
        /// </summary>
        private async Task BulkUpload()
        {
            // The connection string comes from app settings. The using block disposes the
            // connection even when a bulk call throws.
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                Guid guidOrderID;

                #region Bulk Upload Order
                // The header table holds exactly one row. Many of its columns are filled with
                // constant defaults below because the device does not collect those values.
                DataTable dtOrders = new DataTable();
                dtOrders.Columns.Add(new DataColumn("OrderID", typeof(Guid)));
                dtOrders.Columns.Add(new DataColumn("OrderDate", typeof(DateTime)));
                dtOrders.Columns.Add(new DataColumn("OrderRequiredDate", typeof(DateTime)));
                dtOrders.Columns.Add(new DataColumn("OrderReceivedDate", typeof(DateTime)));
                dtOrders.Columns.Add(new DataColumn("OperatorCode", typeof(decimal)));
                dtOrders.Columns.Add(new DataColumn("OrderIsCompleted", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderNote", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderIsExported", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderIsLocked", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderLockDatetime", typeof(DateTime)));
                dtOrders.Columns.Add(new DataColumn("OrderIsInactive", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("SupplierCode", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderNumber", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderInvoiceNumber", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderBillTo", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderShipTo", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderShippingCost", typeof(decimal)));
                dtOrders.Columns.Add(new DataColumn("OrderOtherCost", typeof(decimal)));
                dtOrders.Columns.Add(new DataColumn("OrderInternalNote", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderShipTo1", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderShipTo2", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderShipTo3", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderIsCollect", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderTemperature", typeof(decimal)));
                dtOrders.Columns.Add(new DataColumn("OrderIsCredit", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderParentID", typeof(Guid)));
                dtOrders.Columns.Add(new DataColumn("OrderIsHalal", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderBatchDescription", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderBatchComment", typeof(string)));
                dtOrders.Columns.Add(new DataColumn("OrderCondition", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderIsSent", typeof(bool)));
                dtOrders.Columns.Add(new DataColumn("OrderLocation", typeof(long)));

                // The row is built from CurrentOrder, which Upload has just refreshed from the
                // form.
                DataRow drOrder = dtOrders.NewRow();
                // A new server ID is generated for every upload; it is unrelated to the local
                // SavedOrderID. A retry keeps the ID of the header an earlier attempt committed.
                drOrder["OrderID"] = m_guidUploadedOrderID == Guid.Empty ? Guid.NewGuid() : m_guidUploadedOrderID;
                drOrder["OrderDate"] = CurrentOrder.OrderDate;
                drOrder["OrderRequiredDate"] = CurrentOrder.OrderRequiredDate;
                drOrder["OrderReceivedDate"] = CurrentOrder.OrderReceivedDate;
                // The operator code comes from the signed-in operator in app settings, not from
                // the order.
                drOrder["OperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                drOrder["OrderIsCompleted"] = false;
                drOrder["OrderNote"] = CurrentOrder.OrderNote;
                drOrder["OrderIsExported"] = false;
                drOrder["OrderIsLocked"] = false;
                drOrder["OrderLockDatetime"] = DateTime.Now;
                drOrder["OrderIsInactive"] = false;
                drOrder["SupplierCode"] = CurrentOrder.SupplierCode;
                // The configured prefix is added only on the server copy. For example, prefix "PO"
                // and order number "D712" give "POD712", while the local order keeps "D712".
                drOrder["OrderNumber"] = AppSettings.Instance.PurchaseOrderPrefix + CurrentOrder.OrderNumber;
                drOrder["OrderInvoiceNumber"] = CurrentOrder.OrderInvoiceNumber;
                // Bill-to and ship-to come from app settings for every order.
                drOrder["OrderBillTo"] = AppSettings.Instance.OrderBillTo;
                drOrder["OrderShipTo"] = AppSettings.Instance.OrderShipTo;
                drOrder["OrderShippingCost"] = 0;
                drOrder["OrderOtherCost"] = 0;
                drOrder["OrderInternalNote"] = "";
                drOrder["OrderShipTo1"] = "";
                drOrder["OrderShipTo2"] = "";
                drOrder["OrderShipTo3"] = "";
                drOrder["OrderIsCollect"] = false;
                drOrder["OrderTemperature"] = CurrentOrder.OrderTemperature;
                drOrder["OrderIsCredit"] = false;
                drOrder["OrderParentID"] = Guid.Empty;
                drOrder["OrderIsHalal"] = false;
                drOrder["OrderBatchDescription"] = "";
                drOrder["OrderBatchComment"] = "";
                drOrder["OrderCondition"] = true;
                // These two columns are sent as database nulls rather than as defaults.
                drOrder["OrderIsSent"] = DBNull.Value;
                drOrder["OrderLocation"] = DBNull.Value;

                dtOrders.Rows.Add(drOrder);

                // The header is inserted only when no earlier attempt has inserted it. On a retry
                // this result is null and the branch below skips it.
                DataTable dtInsertedOrders = m_guidUploadedOrderID == Guid.Empty ? SqlBulkOperations.BulkInsert(scConnection, "Order", new[] { "OrderID" }, new[] { "OrderID" }, dtOrders, false) : null;

                if (m_guidUploadedOrderID != Guid.Empty)
                {
                    // A header committed by an earlier attempt whose details did not go through is
                    // updated and reused, so the order is not inserted twice.
                    SqlBulkOperations.BulkUpdate(scConnection, "Order", new[] { "OrderID" }, dtOrders);
                    // On a retry the lines attach to the stored ID.
                    guidOrderID = m_guidUploadedOrderID;
                }
                else if (dtInsertedOrders.Rows.Count > 0)
                {
                    // The OrderID comes from the first row of the table returned by the insert and
                    // is kept so a later retry can reuse it.
                    guidOrderID = dtInsertedOrders.Rows[0].GetGuid("OrderID");
                    m_guidUploadedOrderID = guidOrderID;
                }
                else
                {
                    // An insert that returns no rows stops the upload before any lines are sent.
                    throw new AlertException("Order insert returned no ID!");
                }
                #endregion
                #region Bulk Upload Order Detail
                // One row per order line, each linked to the header by guidOrderID.
                DataTable dtOrderDetails = new DataTable();
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailID", typeof(Guid)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderID", typeof(Guid)));
                dtOrderDetails.Columns.Add(new DataColumn("ProductCode", typeof(string)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsUnitPrice", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsQTYReceived", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsItemNote", typeof(string)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsQTYWeightReceived", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsQTY", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsItemType", typeof(string)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsItemWeightBase", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsItemPicked", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailsItemTax", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailDate", typeof(DateTime)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailComplete", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailCommitted", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailIsAveCalc", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailEstUnit", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailUpdatePrice", typeof(bool)));
                dtOrderDetails.Columns.Add(new DataColumn("OrderDetailTempurature", typeof(decimal)));
                dtOrderDetails.Columns.Add(new DataColumn("BatchID", typeof(string)));
                dtOrderDetails.Columns.Add(new DataColumn("SaleOrderID", typeof(long)));

                // Every line in the list is sent, including zero-quantity lines the user chose to
                // keep in CheckLineItems.
                foreach (SavedOrderDetail soOrderDetail in OrderDetails)
                {
                    DataRow drOrderDetail = dtOrderDetails.NewRow();
                    // Line IDs are new for every attempt and are not the local
                    // SavedOrderDetailIDs.
                    drOrderDetail["OrderDetailID"] = Guid.NewGuid();
                    drOrderDetail["OrderID"] = guidOrderID;
                    drOrderDetail["ProductCode"] = soOrderDetail.ProductCode;
                    drOrderDetail["OrderDetailsUnitPrice"] = soOrderDetail.OrderDetailUnitPrice;
                    // Received quantities and weights start at 0. Only the ordered quantity,
                    // price, type and estimate come from the device.
                    drOrderDetail["OrderDetailsQTYReceived"] = 0;
                    drOrderDetail["OrderDetailsItemNote"] = soOrderDetail.OrderDetailItemNote;
                    drOrderDetail["OrderDetailsQTYWeightReceived"] = 0;
                    drOrderDetail["OrderDetailsQTY"] = soOrderDetail.OrderDetailQty;
                    drOrderDetail["OrderDetailsItemType"] = soOrderDetail.OrderDetailItemType;
                    drOrderDetail["OrderDetailsItemWeightBase"] = soOrderDetail.OrderDetailWeightBase;
                    drOrderDetail["OrderDetailsItemPicked"] = false;
                    drOrderDetail["OrderDetailsItemTax"] = false;
                    drOrderDetail["OrderDetailDate"] = DateTime.Now;
                    drOrderDetail["OrderDetailComplete"] = false;
                    drOrderDetail["OrderDetailCommitted"] = false;
                    drOrderDetail["OrderDetailIsAveCalc"] = false;
                    drOrderDetail["OrderDetailEstUnit"] = soOrderDetail.OrderDetailEstUnit;
                    drOrderDetail["OrderDetailUpdatePrice"] = DBNull.Value;
                    drOrderDetail["OrderDetailTempurature"] = DBNull.Value;
                    drOrderDetail["BatchID"] = DBNull.Value;
                    drOrderDetail["SaleOrderID"] = DBNull.Value;

                    dtOrderDetails.Rows.Add(drOrderDetail);
                }

                // The lines go in one bulk insert. If it throws, the header inserted above remains
                // and its ID stays in m_guidUploadedOrderID.
                SqlBulkOperations.BulkInsert(scConnection, "OrderDetail", new[] { "OrderDetailID" }, new[] { "OrderDetailID" }, dtOrderDetails, false);
                #endregion

                scConnection.Close();
            }
        }

        /// <summary>
        /// Offers to drop lines whose quantity is 0 before upload. Answering "No" keeps them, and
        /// they are uploaded.
        /// </summary>
        private async Task CheckLineItems()
        {
            // The list is copied with ToList so that the loop below can remove items from
            // OrderDetails while it iterates over the copy.
            List<SavedOrderDetail> lstZeroQty = OrderDetails.Where(i => i.OrderDetailQty == 0).ToList();

            if (lstZeroQty.Count > 0)
            {
                // The question is asked only when at least one zero-quantity line exists.
                if(await Alert("Alert", "Their are line items with zero qty, do you want to remove them before uploading?", "Yes", "No"))
                {
                    foreach(SavedOrderDetail s in lstZeroQty)
                    {
                        // Removal affects only the in-memory collection, not the local database.
                        OrderDetails.Remove(s);
                    }
                }
            }
        }

        /// <summary>
        /// Adds one line for a product with default values, saves it locally at once and puts it at
        /// the top of the list. A product that is already listed is left unchanged.
        /// </summary>
        public async Task CreateOrderDetail(Product pProduct)
        {
            // Callers check for duplicates too, but the check is repeated here because the method
            // is public.
            if (OrderDetails.FirstOrDefault(i => i.ProductCode == pProduct.ProductCode) == null)
            {
                // The estimated unit comes from the local database for this product code.
                decimal decEstUnit = App.Database.GetEstUnit(pProduct.ProductCode);

                SavedOrderDetail sodOrderDetail = new SavedOrderDetail
                {
                    SavedOrderID = CurrentOrder.SavedOrderID,
                    SavedOrderDetailID = Guid.NewGuid(),
                    ProductCode = pProduct.ProductCode,
                    ProductDescription = pProduct.ProductDescription,
                    OrderDetailQty = 1,
                    OrderDetailWeightBase = pProduct.IsWeightBased,
                    OrderDetailItemType = pProduct.IsWeightBased ? "Kilo" : "Carton",
                    OrderDetailUnitPrice = pProduct.ProductPrice ?? 0, //Unit Price
                    OrderDetailEstUnit = decEstUnit,
                    OrderDetailItemNote = "",
                };

                // The new line is saved before it is shown. If the save throws, the line does not
                // appear in the list.
                await App.Database.SaveOrderDetail(sodOrderDetail);

                // Inserting at index 0 puts the newest line at the top of the list.
                OrderDetails.Insert(0, sodOrderDetail);
            }
        }
        #endregion

        /// <summary>
        /// Runs when the page opens. A SavedOrder as init data reopens that order. Any other value,
        /// including null, starts a new order.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);

            // Suppliers are loaded before the order is read, because SelectedSupplier is found in
            // this list.
            Suppliers = App.Database.GetSuppliers();

            UnitMeasures = new ObservableRangeCollection<String>(App.Database.GetUnitMeasureNames());

            // The as cast gives null for any init data that is not a SavedOrder.
            SavedOrder savedOrder = initData as SavedOrder;

            if (savedOrder != null)
            {
                CurrentOrder = savedOrder;

                // This stays null when the saved supplier code is not in the local supplier list,
                // and Save and Upload then fail validation.
                SelectedSupplier = Suppliers.FirstOrDefault(i => i.SupplierCode == CurrentOrder.SupplierCode);
                OrderNumber = CurrentOrder.OrderNumber;
                InvoiceNumber = CurrentOrder.OrderInvoiceNumber;
                Date = CurrentOrder.OrderDate;
                RequiredDate = CurrentOrder.OrderRequiredDate;
                ReceivedDate = CurrentOrder.OrderReceivedDate;
                // The stored decimal is turned back into text for the entry field. A temperature
                // of 0 shows as "0".
                Temperature = CurrentOrder.OrderTemperature.ToString();

                // Lines are read from the local database by SavedOrderID and replace the whole
                // collection.
                List<SavedOrderDetail> lstOrderDetails = await App.Database.GetSavedOrderDetails(CurrentOrder.SavedOrderID);

                OrderDetails = new ObservableRangeCollection<SavedOrderDetail>(lstOrderDetails);

                // A reopened order is already saved, so it can be uploaded at once.
                UploadCommandCanExecute = true;
            }
            else
            {
                // A new order must be saved before Upload is enabled.
                UploadCommandCanExecute = false;
            }


            // This runs for both new and reopened orders, but only when the order has no number
            // yet.
            if (CurrentOrder.OrderNumber.IsEmpty())
            {
                // The number joins the device ID and the counter with no separator. For example,
                // device ID "D7" and counter 12 give "D712".
                CurrentOrder.OrderNumber = $"{AppSettings.Instance.UniqueDeviceID}{AppSettings.Instance.PurchaseOrderAutoIncrementNo}";
                OrderNumber = CurrentOrder.OrderNumber;
            }
        }

        /// <summary>
        /// Receives the value handed back when a child page returns, and either applies a picked
        /// template or adds a picked product.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            // Both casts are tried. Only the one that matches the returned object's type is
            // non-null, and anything else is ignored.
            OrderTemplateName otOrderTemplateName = returnedData as OrderTemplateName;
            Product pProduct = returnedData as Product;

            // A returned template name is applied for its own supplier code, not for
            // SelectedSupplier.
            if (otOrderTemplateName != null)
            {
                ApplyTemplate(otOrderTemplateName.SupplierCode, otOrderTemplateName.TemplateName);
            }
            else if (pProduct != null && OrderDetails.FirstOrDefault(i => i.ProductCode == pProduct.ProductCode) == null)
            {
                // A product handed back is added as a new line with default values unless it is
                // already listed.
                await CreateOrderDetail(pProduct);
            }
        }
    }
}
