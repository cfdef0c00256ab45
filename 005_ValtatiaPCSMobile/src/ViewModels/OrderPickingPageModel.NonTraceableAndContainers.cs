/*
 * Handles parts of the order picking screen: picking non-traceable products by selling individual
 * stock transactions against an order line, reloading order lines and batches, managing image
 * attachments through the PCS web service, committing order containers, and setting carton counts.
 * ProcessNonTraceablePerTransaction is the main path. It resolves a stock location through
 * SetNonTraceableLocation, reads the oldest transactions there from the PCS database, and may
 * create stock or switch location. It then edits clones of the current order line and order,
 * writes the sold marks to PCS and the new counts to SMS inside two separate transactions, and
 * only after both commit copies the clones back into OrderDetailList and SelectedOrder. The
 * methods share the page state SelectedOrder, OrderDetailList, ItemIndex, PreviousLocation,
 * PalletLocations and EANQty. ItemIndex must be set by FindProduct before any line is indexed.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Container_Logic;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        #region Continue Barcode Scan
        /// <summary>
        /// Each unsold stock transaction found at a location counts as one unit of a non-traceable
        /// product, and EANQty says how many units to pick. The oldest transactions found are
        /// marked sold against the order, and the SMS order line (and optionally carton counts)
        /// grows by the same amount. Any exception reports the error and rolls both transactions
        /// back. A user cancel returns early without committing either one.
        /// </summary>
        public async Task ProcessNonTraceablePerTransaction(ProductBarcodeEntity pbeBarcode)
        {
            // The finally block always calls ScreenFinished, so the loading state also ends on the
            // early cancel returns.
            await ScreenLoading("Loading...");
            // Order data is read and written through the SMS connection and stock transactions
            // through the PCS connection, so each connection gets its own transaction object once
            // it is open.
            using var scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString);
            await scConnectionSMS.OpenAsync();

            using var stTransactionSMS = new SqlTransaction(scConnectionSMS);
            using var scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString);
            await scConnectionPCS.OpenAsync();

            using var stTransactionPCS = new SqlTransaction(scConnectionPCS);
            try
            {
                // Check if Previous Location is not null
                SetNonTraceableLocation();
                // SetNonTraceableLocation can leave PreviousLocation null, for example when the
                // configured default location ID matches no entry in PalletLocations, so the pick
                // stops here before any data is read.
                if (PreviousLocation == null)
                {
                    throw new AlertException("No Stock location selected");
                }

                // This note and customer name are written onto every transaction sold by the
                // update further down.
                string strTansactionNote = $"Order No: {SelectedOrder.OrderID} / Customer: {SelectedOrder.CompanyName}";
                string strTransactionCustomer = SelectedOrder.CompanyName;

                // Check if order Product Weight Base or True
                bool blnProductWeightBase = false;
                // The quantity must be at least 1; zero or a negative value stops the pick before
                // anything is written.
                int intQty = Converters.ConvertToInteger(EANQty);
                if (intQty <= 0)
                {
                    throw new AlertException("Quantity entered is invalid!");
                }

                // Set product quantity for Non traceable
                pbeBarcode.ProductQty = intQty;

                // Get product from local database if download data was done
                Product pProduct = App.Database.GetProduct(pbeBarcode.ProductCode, true);
                // The product comes from the local device database, so a product missing there
                // means data has not been downloaded. The weight-base flag stays false when the
                // product has no value for it.
                if (pProduct == null)
                {
                    throw new AlertException("The Product could not be found, Please download data if needed.");
                }
                // Set ProductWeightBase from product table
                if (pProduct.ProductWeightBase.HasValue) blnProductWeightBase = pProduct.ProductWeightBase.Value;

                // Get count of transactions that needs to be amended
                List<Transaction> lstTransactions = await DBSQLTransaction.GetOldestTransactions(scConnectionPCS, pbeBarcode, PreviousLocation.PalletLocationID, stTransactionPCS);
                // Each returned transaction is one unit on hand, so the shortfall is the quantity
                // minus the count. Example: quantity 5 with 3 transactions gives a stock need of
                // 2.
                int intTransactionCount = lstTransactions.Count;

                // Get product stock quantity for the selected location
                int intStockNeeded = intQty - intTransactionCount;

                // Check if AppConfig.OrderPickingNonTraceableForceStock is true then
                // make quantity scanned match quantity on hand
                if (AppSettings.Instance.OrderPickingNonTraceableForceStock)
                {
                    // With force-stock on, a shortfall triggers a stock search. Its result is null
                    // when the user cancels, the text "Create Stock" to make the missing units, or
                    // the description of another location to pick from. With no shortfall, the
                    // transactions already read are used.
                    if (intStockNeeded > 0)// Stock required is > 0
                    {
                        // Search for stock in other locations
                        string strLocation = await SearchForNonTraceableInStock(scConnectionPCS, pbeBarcode.ProductCode,
                            PreviousLocation.PalletLocationDescription, intQty, intStockNeeded, stTransactionPCS);
                        // User cancelled
                        if (strLocation == null)
                        {
                            // Returning here skips both commits; the finally block still closes
                            // the connections.
                            return;
                        }
                        else if (strLocation == "Create Stock")
                        {
                            // Create new stock
                            List<long> lstTransactionIDs = DBSQLTransaction.InsertNonTraceablePerTransaction(scConnectionPCS, 
                                stTransactionPCS, pbeBarcode.ProductCode, PreviousLocation.PalletLocationID, intStockNeeded, 1);
                            // The new transaction IDs are logged as one comma-separated string
                            // together with the number created and the order ID.
                            await DBSQLLog.LogTransactionAsync(scConnectionPCS, stTransactionPCS, string.Join(",", lstTransactionIDs),
                                "Order Picking", $"Bulk Insert of stock ({intStockNeeded}) needed for order ({SelectedOrder.OrderID}).");
                            
                            // Get the Old Transactions again
                            lstTransactions = await DBSQLTransaction.GetOldestTransactions(scConnectionPCS, pbeBarcode,
                                PreviousLocation.PalletLocationID, stTransactionPCS);

                            // Recounting after the insert: with quantity 5, 3 existing units and 2
                            // created, the re-read finds 5 and the need drops to 0.
                            intTransactionCount = lstTransactions.Count;

                            // Get product stock quantity for the selected location
                            intStockNeeded = intQty - intTransactionCount;
                        }
                        else
                        {
                            // Get new location
                            PalletLocation pLocation = PalletLocations.FirstOrDefault(i => i.PalletLocationDescription == strLocation);
                            // The chosen location is matched by its exact description against the
                            // device's location list, so a location unknown to the device stops
                            // the pick.
                            if (pLocation == null)
                            {
                                throw new AlertException($"Location {strLocation} cannot be found in device list. Please see supervisor!");
                            }

                            // Get the Old Transactions again
                            lstTransactions = await DBSQLTransaction.GetOldestTransactions(scConnectionPCS, pbeBarcode,
                                pLocation.PalletLocationID, stTransactionPCS);

                            // From here on the transactions come from the chosen location rather
                            // than PreviousLocation, which itself is not changed.
                            intTransactionCount = lstTransactions.Count;

                            // Get product stock quantity for the selected location
                            intStockNeeded = intQty - intTransactionCount;
                        }
                    }
                }
                else
                {
                    // Without force-stock, an empty location is an error. Any other difference
                    // between stock and quantity asks the user to confirm, and a yes picks only
                    // what was found. Example: quantity 5 with 3 transactions picks 3.
                    if (intTransactionCount < 1)
                    {
                        throw new AlertException("Product (" + pbeBarcode.ProductCode +
                            ") is out of stock in selected location (" +
                            PreviousLocation.PalletLocationDescription + ")!");
                    }

                    if (intTransactionCount != intQty)
                    {
                        if (!await YesNoMessage($"Non Traceable ({pbeBarcode.ProductCode})", $"Product ({pbeBarcode.ProductCode}) only has stock ({intTransactionCount}) in selected location ({PreviousLocation.PalletLocationDescription}), Do you wish to pick?"))
                        {
                            return;
                        }
                    }
                }
                // This check receives the SMS transaction, so it runs inside the same unit of work
                // as the order line update.
                await CheckOrderDetailNoSO(scConnectionSMS, pbeBarcode.ProductCode, blnProductWeightBase, pbeBarcode.ProductQty, pbeBarcode.ProductWeight, pbeBarcode.Pieces, stTransactionSMS);

                // Continue with updating the OrderDetailList
                ItemIndex = FindProduct(pbeBarcode.ProductCode);
                // ItemIndex is a shared field; it stays set after this method and is used again
                // after the commit.
                if (ItemIndex == -1)
                {
                    throw new AlertException("The Product (" + pbeBarcode.ProductCode + ") could not be found in the Order!");
                }

                // Product exists in the order.
                SMSOrderDetail smsOrderDetail = OrderDetailList[ItemIndex].Clone();
                // Clones are edited so the line and order shown on screen stay unchanged until
                // both databases commit. They are assigned back only after every update succeeds.
                SMSOrder smsOrder = SelectedOrder.Clone();

                // Each transaction adds one to the line quantity and its net weight to the line
                // weight. Carton counts on the line and the order rise by one per transaction only
                // when both carton settings are on. Example: three transactions of 1.2, 1.5 and
                // 0.8 add 3 to the quantity and 3.5 to the weight. LockLineItem is called on every
                // pass with the running totals.
                foreach (var item in lstTransactions)
                {
                    smsOrderDetail.OrderItemQuantity += 1;
                    smsOrderDetail.OrderItemWeight += item.TransactionNetWeight;
                    if (AppSettings.Instance.NonTraceablePerTransactionIncrementCartonCount &&
                        AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                    {
                        smsOrderDetail.OrdersDetailCartonCount += 1;
                        smsOrderDetail.OrdersDetailCartonPicked += 1;
                        smsOrder.OrderCartonCount += 1;
                    }
                    smsOrderDetail.Changed();
                    smsOrderDetail.SetDescription();

                    //Lock Line Item
                    LockLineItem(scConnectionSMS, smsOrderDetail, stTransactionSMS);
                }

                // Update pallet transactions
                DBSQLTransaction.Update(scConnectionPCS,
                    stTransactionPCS,
                    lstTransactions.Select(t => t.TransactionID).ToList(),
                    new SqlParameter("@fldTransactionSold", true),
                    new SqlParameter("@fldTransactionCustomer", strTransactionCustomer),
                    new SqlParameter("@fldTrasnactionNote", strTansactionNote),
                    new SqlParameter("@fldTransactionStateID", m_lngSoldStateID),
                    new SqlParameter("@fldTransactionOrderID", SelectedOrder.OrderID)
                );
               
                // Track order pick transactions
                DBSQLTransaction.TrackOrderPick(scConnectionPCS, 
                    lstTransactions.Select(t => t.TransactionID).ToList(),
                    stTransactionPCS);

                // Update order detail in the SMS System
                if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, smsOrderDetail, stTransactionSMS) < 1)
                {
                    // A row count below 1 means the order line was not written. Throwing here
                    // sends control to the catch, which rolls back both transactions, including
                    // the sold marks on the stock.
                    throw new AlertException("Unable to update Order Detail row!");
                }

                // Update order cartons counts
                if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, smsOrder, stTransactionSMS) < 1)
                {
                    // Order carton counts are written even when no carton increments were made,
                    // and a row count below 1 is treated as a failure.
                    throw new AlertException("Unable to update carton counts!");
                }
                // The committed values replace the on-screen line and order only after every
                // database update succeeded.
                OrderDetailList[ItemIndex] = smsOrderDetail;
                SelectedOrder = smsOrder;

                // Clean
                smsOrder = null;
                smsOrderDetail = null;
                // Clearing the current barcode means the next scan starts fresh.
                CurrentBarcode = null;

                // Commit and close the connection
                stTransactionPCS.Commit();
                // The PCS transaction is committed first, then the SMS one.
                stTransactionSMS.Commit();
                // The label text is the order ID and product code joined by a bar, for example
                // "1234|ABC", and a label is printed only when IsCyreBex is set.
                string strDetails = OrderDetailList[ItemIndex].OrderID + "|" + OrderDetailList[ItemIndex].ProductCode;
                if (IsCyreBex)
                {
                    PrintLabel(strDetails, "CustomerOrder");
                }
                // The picked check runs on the updated line before the selection moves back to the
                // first item.
                CheckOrderPicked(OrderDetailList[ItemIndex]);
                SelectFirstIndex();

                // Close popup
                IsPopup = false;
                // The popup closes and the quantity resets so the next scan defaults to one unit.
                EANQty = "1"; // Reset EAN Qty field to 1
                EmitSuccess();
            }
            catch (Exception ex)
            {
                // The error is shown first and the rollback attempted afterwards. A failure during
                // rollback is reported as a separate message and does not escape this method.
                await ManageExceptions(ex, "An error has occured!", true);
                try
                {
                    stTransactionPCS.Rollback();
                    stTransactionSMS.Rollback();
                }
                catch (Exception exx)
                {
                    await ManageExceptions(exx, "An error occured trying to rollback changes to the database!", true);
                }
            }
            finally
            {
                // Runs on success, on failure and on the cancel returns, so both connections are
                // always closed here.
                scConnectionPCS.Close();
                scConnectionSMS.Close();
                ScreenFinished();
            }
        }
        #endregion

        #region Data Refresh
        /// <summary>
        /// The caller supplies and owns both open connections. Order lines come from SMS for the
        /// selected order and its product location, and with IsVisionCustom the PCS connection
        /// fills in bin numbers and stock on hand. The whole list is replaced, so an earlier
        /// ItemIndex may point to a different line afterwards.
        /// </summary>
        public async Task RefreshList(SqlConnection scConnection, SqlConnection scConnectionSMS)
        {
            List<SMSOrderDetail> smsOrderDetail = await DBSQLSMSOrderDetail.GetPickOrderDetailsByID(scConnectionSMS, SelectedOrder.OrderID, SelectedOrder.ProductLocation, false);
            if (IsVisionCustom)
            {
                DBSQLProduct.SetProductBinNos(scConnection, m_strPickingOrderBinNoLocation, ref smsOrderDetail);
                DBSQLProduct.SetStockOnHand(scConnection, m_strPickingOrderBinNoLocation, ref smsOrderDetail);
            }
            OrderDetailList = new ObservableRangeCollection<SMSOrderDetail>(smsOrderDetail);
        }
        
        /// <summary>
        /// Opens its own PCS connection. The inner finally closes it before the outer catch reports
        /// errors, including a failure to open.
        /// </summary>
        public async Task RefreshBatch()
        {
            try
            {
                using var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString);
                scConnection.Open();

                try
                {
                    BatchList = new ObservableRangeCollection<Batch>(DBSQLBatch.GetBatchByDate(scConnection, BatchDate));
                }
                finally
                {
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// The order ID of the line at ItemIndex locates the order within ProductOrder.Orders. When
        /// no order matches, OrderIndex becomes -1 and SelectedOrder is left unchanged.
        /// </summary>
        public void SelectMultipleOrder()
        {
            OrderIndex = ProductOrder.Orders.FindIndex(o => o.OrderID == OrderDetailList[ItemIndex].OrderID);
            if (OrderIndex > -1)
            {
                SelectedOrder = ProductOrder.Orders[OrderIndex];
            }
        }

        /// <summary>
        /// When the web service is inactive the attachment list is left as it is without a message.
        /// Errors are reported with an empty title and a false flag, unlike the other attachment
        /// calls, which pass true.
        /// </summary>
        public async Task GetAttachments()
        {
            try
            {
                if (PCSWebServiceActive)
                {
                    List<Attachments> lstAttachments = await Attachments.GetAttachedImagesAsync(AppSettings.Instance.PCSWebServiceUrl, AppSettings.Instance.PCSWebServiceApiKey, SelectedOrder.OrderID);
                    AttachmentList = new ObservableRangeCollection<Attachments>(lstAttachments);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", false);
            }
        }
        #endregion

        #region Attachments
        /// <summary>
        /// Nothing happens when no attachment is selected or the user answers No. The item leaves
        /// the list only after the web service reports success, and a reported failure raises an
        /// alert.
        /// </summary>
        public async Task DeleteAnAttachment()
        {
            try
            {
                if (PCSWebServiceActive)
                {
                    if (SelectedAttachment != null)
                    {
                        if (await YesNoMessage("Alert", "Are you sure you wish to delete?", "Yes", "No"))
                        {
                            // The local reference keeps the same attachment across the awaits, so
                            // the item removed from the list is the one deleted on the server.
                            Attachments objAttachment = SelectedAttachment;
                            bool blnSuccess = await Attachments.DeleteAttachedImageAsync(AppSettings.Instance.PCSWebServiceUrl,
                                AppSettings.Instance.PCSWebServiceApiKey, objAttachment.AttachmentID);
                            if (blnSuccess)
                            {
                                AttachmentList.Remove(objAttachment);
                                SelectedAttachment = null;
                            }
                            else
                            {
                                throw new AlertException("Delete failed!");
                            }
                        }
                    }
                }
                else
                {
                    throw new AlertException("PCS Web Service not set or active!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }

        /// <summary>
        /// The Yes button of the prompt opens the camera and the No button opens the photo picker.
        /// A null result from either one, such as a cancelled picker, means nothing is uploaded.
        /// </summary>
        public async Task AttachAnImage()
        {
            try
            {
                if (PCSWebServiceActive)
                {
                    // Take a photo or Pick a file
                    FileResult frFile;

                    if (await YesNoMessage("Attach", "Take a Photo or Pick a File?", "Take a Photo", "Pick a File"))
                    {
                        frFile = await MediaPicker.CapturePhotoAsync();
                    }
                    else
                    {
                        frFile = await MediaPicker.PickPhotoAsync();
                    }

                    await Task.Delay(500);
                    // Creates an attachment
                    if (frFile != null)
                    {
                        // The whole image is copied into memory and sent as one byte array.
                        MemoryStream msStream = new MemoryStream();
                        byte[] bytes;

                        using (Stream imageStream = await frFile.OpenReadAsync())
                        {
                            imageStream.CopyTo(msStream);
                            bytes = msStream.ToArray();
                        }

                        // The file index is one past the current count, so an order with 3
                        // attachments gets index 4. The order ID, as text with type "Order", ties
                        // the file to the order.
                        Attachments aAttachment = new Attachments
                        {
                            FileName = frFile.FileName,
                            FileType = frFile.ContentType,
                            TransactionID = SelectedOrder.OrderID.ToString(),
                            TransactionType = "Order",
                            FileIndex = AttachmentList.Count + 1,
                            FileData = bytes
                        };

                        ApiResult arResult = await Attachments.AttachImageAsync(AppSettings.Instance.PCSWebServiceUrl,
                            AppSettings.Instance.PCSWebServiceApiKey, aAttachment);
                        // A failed upload rethrows the returned exception so the catch shows it,
                        // and the list gains the item only when there is no error.
                        if (arResult.ErrorException != null)
                        {
                            throw arResult.ErrorException;
                        }
                        else
                        {
                            AttachmentList.Add(aAttachment);
                        }
                    }
                }
                else
                {
                    throw new AlertException("PCS Web Service not set or active!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }

        #endregion

        #region Containers Add / Remove
        /// <summary>
        /// Raising the change notification lets bound views show or hide the add-container popup.
        /// </summary>
        public bool IsPopupAddContainer
        {
            get => m_blnIsPopupAddContainer;
            set
            {
                m_blnIsPopupAddContainer = value;
                RaisePropertyChanged("IsPopupAddContainer");
            }
        }
        public DataTable OrderContainers
        {
            get { return m_dtOrderContainers; }
            set
            {
                m_dtOrderContainers = value;
                RaisePropertyChanged("OrderContainers");
            }
        }

        /// <summary>
        /// The command runs the async void handler below, so every exception must be caught inside
        /// it.
        /// </summary>
        public Command AddContainerCommand { get; }
        private async void AddContainer()
        {
            await ScreenLoading("Loading...");
            try
            {
                // Container codes come from local configuration and must be set before the server
                // is queried for the order's containers.
                m_strContainerCodes = App.Database.GetConfigValue("ContainerCodes", string.Empty);
                if (m_strContainerCodes.IsEmpty())
                {
                    throw new AlertException("Container Codes are empty!");
                }
                OrderContainers = await Container.GetOrderContainersAsync(AppSettings.Instance.SQLConnectionString, AppSettings.Instance.SQLSMSConnectionString, SelectedOrder.OrderID, m_strContainerCodes);
                // The popup opens only after the containers have loaded, so a failed load never
                // shows it.
                PopupShow(16);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command CommitCommand { get; }
        /// <summary>
        /// Writes the order's containers through the SMS connection in one transaction and requires
        /// at least one row. A failure inside the inner try rolls back and still closes the popup.
        /// A failure to open the connection goes to the outer catch and leaves the popup open.
        /// </summary>
        private async void Commit()
        {
            await ScreenLoading("Loading...");
            try
            {
                using var scConnection = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString);
                await scConnection.OpenAsync();
                using var stTransaction = new SqlTransaction(scConnection);
                try
                {
                    if (OrderContainers.Rows.Count < 1)
                    {
                        throw new AlertException("No Container Codes available to commit!");
                    }

                    await Container.CommitAsync(scConnection, stTransaction, OrderContainers, SelectedOrder.OrderID);
                    stTransaction.Commit();
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "", true);
                    stTransaction.Rollback();
                }
                scConnection.Close();
                PopupClose();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Sets Non Traceable Product location.
        /// </summary>
        public void SetNonTraceableLocation()
        {
            // With quantity-only picking the location field is hidden. The location is then the
            // stock location whose description matches the order's product location (ignoring
            // case), or the configured default location when matching is off or the order has no
            // product location. With the location shown, a match replaces PreviousLocation only
            // when matching is on and a product location exists; otherwise the current
            // PreviousLocation is kept. A match setting that finds nothing throws, while a default
            // ID that matches nothing leaves PreviousLocation null for the caller to reject.
            if (AppSettings.Instance.OrderPickingNonTraceableOnlyQty)
            {
                ShowLocation = false;
                // Only Quantity Checked
                if(AppSettings.Instance.OrderPickingNonTraceableProductLocationMatch)
                {
                    if(SelectedOrder.ProductLocation != null)
                    {
                        // Both descriptions are lowercased, so "Chiller 1" matches "CHILLER 1".
                        PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationDescription.ToLower() ==
                            SelectedOrder.ProductLocation.ProductLocationDescription.ToLower());

                        if(PreviousLocation == null)
                        {
                            throw new AlertException($"Product Location {SelectedOrder.ProductLocation.ProductLocationDescription} Does not match any known stock location. Please see your supervisor!");
                        }
                    }
                    else
                    {
                        // When there is no product location use the default Location
                        PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationID ==
                            AppSettings.Instance.OrderPickingNonTraceableDefaultLocationID);

                        return;
                    }
                }
                else
                {
                    // When there is no match between the product and location
                    // use the default Location
                    PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationID ==
                        AppSettings.Instance.OrderPickingNonTraceableDefaultLocationID);

                    return;
                }

            }
            else
            {
                ShowLocation = true; 
                if (AppSettings.Instance.OrderPickingNonTraceableProductLocationMatch && SelectedOrder.ProductLocation != null)
                {
                    // Same case-insensitive match as in quantity-only mode.
                    PreviousLocation = PalletLocations.FirstOrDefault(p => p.PalletLocationDescription.ToLower() ==
                            SelectedOrder.ProductLocation.ProductLocationDescription.ToLower());

                    if (PreviousLocation == null)
                    {
                        throw new AlertException($"Product Location {SelectedOrder.ProductLocation.ProductLocationDescription} Does not match any known stock location. Please see your supervisor!");
                    }
                }
            }
        }

        /// <summary>
        /// Sets the scanned quantity to Non Traceable Product Qty ordered
        /// </summary>
        /// <param name="strProductCode"></param>
        private void SetNonTraceableByOrderedQty(string strProductCode)
        {
            // Get the index of product from the order
            ItemIndex = FindProduct(strProductCode);
            // FindProduct sets the shared ItemIndex and gives -1 when the product is not on the
            // order.
            if (ItemIndex == -1)
            {
                throw new AlertException("The Product (" + strProductCode + ") could not be found in the Order!");
            }

            // "F0" writes the ordered quantity with no decimal places, for example 12 becomes
            // "12", so a full-line pick can be entered as the scan quantity.
            EANQty = OrderDetailList[ItemIndex].ItemQuantity.ToString("F0");            
        }
        #endregion

        #region Carton Count
        /// <summary>
        /// Runs as async void, so callers cannot await it. In multiple-order mode the totals cover
        /// every order in ProductOrder for its product code; otherwise they cover the selected
        /// order only. The three results fill the item count, the weight with three decimals (12.5
        /// becomes "12.500") and the carton count.
        /// </summary>
        public async void TotalCartonCount()
        {
            Tuple<int, decimal, int> tResult = new Tuple<int, decimal, int>(0, 0, 0);

            try
            {
                if (IsMultipleOrders)
                {
                    tResult = await DBSQLSMSOrder.GetTotalCartonCountWgt(MyDeclaration.SQLSMSConnectionString,
                        ProductOrder.Orders.Select(o => o.OrderID).ToList(), ProductOrder.ProductCode);
                }
                else
                {
                    tResult = await DBSQLSMSOrder.GetTotalCartonCountWgt(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID);
                }

                ListOfItems = tResult.Item1.ToString();
                TotalWeight = tResult.Item2.ToString("F3");
                TotalOrderCartonCount = tResult.Item3.ToString();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }

        /// <summary>
        /// Two local settings decide the mode: accumulate defaults to true and per-item defaults to
        /// false. Per-item updates the current order line and otherwise the order-level method gets
        /// the entry. The totals are refreshed even after an error but are not awaited, so they may
        /// change after ScreenFinished.
        /// </summary>
        public async void SetCartonCounts(Entry eEntry)
        {
            await ScreenLoading("Loading...");
            try
            {
                // Set CartonCount in Order Details Grid
                bool blnSMSOrdersCartonCountAccumulate = App.Database.GetxLocalConfigBoolean("SMSOrdersCartonCountAccumulate", true);
                if (App.Database.GetxLocalConfigBoolean("SMSOrdersCartonCountPerItem", false))
                {
                    SetOrderDetailCartonCounts(blnSMSOrdersCartonCountAccumulate);
                }
                else
                {
                    SetOrderCartonCounts(eEntry);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                TotalCartonCount();
                ScreenFinished();
            }
        }

        private void SetOrderDetailCartonCounts(bool blnSMSOrdersCartonCountAccumulate)
        {
            // The line is cloned and its current carton counts are read from the SMS database
            // first, so accumulation adds to the stored values rather than to the values on
            // screen.
            SMSOrderDetail smsOrderDetail = OrderDetailList[ItemIndex].Clone();
            smsOrderDetail.GetCartonCounts(AppSettings.Instance.SQLSMSConnectionString); // Get the current counts

            // Get new count value
            int intCountValue = Converters.ConvertToInteger(Count);
            // Only -1 is rejected. Example with 5 stored cartons and a count of "3": accumulate
            // gives 8 and replace gives 3, and the picked count changes the same way.
            if (intCountValue == -1)
            {
                throw new AlertException("The Count is invalid!");
            }

            // Save the changes
            if (blnSMSOrdersCartonCountAccumulate)
            { // Accumulates
                smsOrderDetail.OrdersDetailCartonCount += intCountValue;
                smsOrderDetail.OrdersDetailCartonPicked += intCountValue;
            }
            else
            { // Replaces
                smsOrderDetail.OrdersDetailCartonCount = intCountValue;
                smsOrderDetail.OrdersDetailCartonPicked = intCountValue;
            }
            // The counts are saved before the clone replaces the on-screen line, and the popup
            // closes only when no exception was thrown.
            smsOrderDetail.UpdateCartonCounts(AppSettings.Instance.SQLSMSConnectionString);
            OrderDetailList[ItemIndex] = smsOrderDetail;
            PopupClose();
        }
        #endregion
    }
}
