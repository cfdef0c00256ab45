/*
 * Receives scanned products against a purchase order and can first route each scan to customer
 * pick orders and pending transfers. CheckForCustomerOrderTransfer finds the scanned product's
 * order line, loads transfers for the selected pallet location and a pick order for the line's
 * sale order, then passes the quantity to ProcessTransfers or straight to receiving.
 * ProcessTransfers splits the quantity across the selected pick order, each transfer whose sales
 * order exists, and any leftover, and sends every share to ProcessBarcode (traceable) or
 * ProcessNonTraceable. ProcessBarcode checks the scan on an open SQL connection, works out dates,
 * pieces and location, creates or moves the stock transaction and replaces the order line. The
 * StockTransfer overloads write stock transfer rows and the SalesOrderTransfer methods print
 * customer labels, while PopupShow switches which popup section is visible.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        //========================================
        // Functions
        //========================================

        #region Functions

        private long GetLocationID(string strCategory, string strProductCode)
        {
            // Starts from SelectedPalletLocation and returns its ID, or 0 when no location can be
            // resolved. When the product override setting is on, the product's default location
            // wins if it is in PalletLocationList. When the override is off, the category rule can
            // redirect items that would go to "STOCK".
            long lngPalletLocationID = 0;
            PalletLocation selectedPalletLocation = this.SelectedPalletLocation;
            // The override setting takes precedence, so the category rule never runs while it is
            // on.
            if (AppSettings.Instance.POProductLocationOverride)
            {
                Product newProduct = App.Database.GetProduct(strProductCode, true);
                // If the product is not in the local database, the originally selected location is
                // used unchanged.
                if (newProduct != null)
                {
                    selectedPalletLocation = PalletLocationList.FirstOrDefault(i => i.PalletLocationID ==
                                                       newProduct.ProductDefaultLocationID);
                    if (selectedPalletLocation != null)
                    {
                        // This also changes the page's selected location, so the next call starts
                        // from the product default.
                        SelectedPalletLocation = selectedPalletLocation;
                    }
                    else
                    {
                        selectedPalletLocation = SelectedPalletLocation;
                    }
                }
            }
            else if (m_blnGoodsReceivedLocationFromCategory && selectedPalletLocation.PalletLocationDescription.ToUpper().Equals("STOCK"))
            {
                // Both sides are upper-cased, so a category "Frozen" matches a location described
                // "FROZEN". With no match the current selection is kept.
                selectedPalletLocation = PalletLocationList.FirstOrDefault(x => x.PalletLocationDescription.ToUpper().Equals(strCategory.ToUpper()));
                if (selectedPalletLocation == null)
                {
                    selectedPalletLocation = SelectedPalletLocation;
                }
            }
            // A null location yields 0 instead of an ID.
            if (selectedPalletLocation != null)
            {
                lngPalletLocationID = selectedPalletLocation.PalletLocationID;
            }
            return lngPalletLocationID;
        }

        /// <summary>
        /// Sums OrderDetailQtyReceived over all order lines and stores the integer part in
        /// CartonCountTotal. The cast truncates, so 12.7 received becomes 12. Any exception,
        /// including an overflowing cast, is swallowed and the previous total stays.
        /// </summary>
        private void CalculateTotal()
        {
            try
            {
                decimal decQty = OrderDetailList.Sum(o => o.OrderDetailQtyReceived);
                CartonCountTotal = (int)decQty;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Chooses how a scan is allocated before it is received. It throws AlertException when the
        /// product is not on the order. Traceable items always move one unit per scan, while
        /// non-traceable items use the entered quantity.
        /// </summary>
        private async Task CheckForCustomerOrderTransfer(ProductBarcodeEntity pbeBarcode)
        {
            // The entered quantity has a floor of 1, so an entry of 0 or 0.5 is treated as 1.
            decimal decPickQty = Converters.ConvertToDecimal(this.EANQty);
            if (decPickQty < 1)
            {
                decPickQty = 1;
            }

            // ItemIndex is shared state: PopupShow later reads it to load the product.
            // FirstOrDefault gives null when no line matches, and IndexOf(null) then yields -1.
            ItemIndex = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(pbeBarcode.ProductCode,
                                                                       StringComparison.OrdinalIgnoreCase)).FirstOrDefault());
            if (ItemIndex < 0)
            {
                throw new AlertException("Product not found in order!");
            }

            // A positive SaleOrderID means the order line is linked to a customer order, which is
            // then looked up as a pick order.
            int intCustomerOrderSite = (int)OrderDetailList[ItemIndex].SaleOrderID;
            string strProductCode = OrderDetailList[ItemIndex].ProductCode;

            // Transfers are fetched by product code and the selected location's description. Only
            // the first entry's date is compared with the pick order below.
            var transfers = DBSQLTransfer.GetOldestTransfers(strProductCode,
                                                             this.SelectedPalletLocation.PalletLocationDescription);

            if (intCustomerOrderSite > 0)
            {
                SMSOrder smsOrder = DBSQLSMSOrder.GetPickOrder(intCustomerOrderSite, strProductCode);
                if (smsOrder != null)
                {
                    // The pick order becomes SelectedTransferOrder only when it was ordered no
                    // later than the first transfer, or when there are no transfers. Otherwise
                    // SelectedTransferOrder keeps whatever value it already had.
                    if (transfers.Count > 0)
                    {
                        if (smsOrder.OrderedDate <= transfers[0].TransferDate)
                        {
                            this.SelectedTransferOrder = smsOrder;
                        }
                    }
                    else
                    {
                        this.SelectedTransferOrder = smsOrder;
                    }
                    // Traceable products pass a quantity of 1 because each scan is one labelled
                    // unit.
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessTransfers(pbeBarcode, transfers, 1);
                    }
                    else
                    {
                        await ProcessTransfers(pbeBarcode, transfers, decPickQty);
                    }
                }
                else
                {
                    // Without a pick order the scan is received directly, and any transfers found
                    // are ignored in this branch.
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessBarcode(pbeBarcode);
                    }
                    else
                    {
                        await ProcessNonTraceable(pbeBarcode, decPickQty);
                    }
                }
            }
            else
            {
                // For lines with no sale order, the presence of transfers alone decides whether
                // allocation happens.
                if (transfers.Count > 0)
                {
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessTransfers(pbeBarcode, transfers, 1);
                    }
                    else
                    {
                        await ProcessTransfers(pbeBarcode, transfers, decPickQty);
                    }
                }
                else
                {
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessBarcode(pbeBarcode);
                    }
                    else
                    {
                        await ProcessNonTraceable(pbeBarcode, decPickQty);
                    }
                }
            }
        }

        /// <summary>
        /// When a destination is given, this records a stock transfer for the sales order. It then
        /// always adds decQty to the order detail quantity and prints a customer label. If strTo is
        /// blank, no transfer is recorded and the label alert shows an empty message.
        /// </summary>
        private async Task SalesOrderTransferWithoutUpdate(Databases.SQLServer.WebService.SqlConnection scConnection, PalletLocation plFrom, string strProductCode, long lngTransactionID, string strOrderNo, string strTo, decimal decQty)
        {
            string strMessage = "";
            if (!string.IsNullOrWhiteSpace(strTo))
            {
                if (plFrom.PalletLocationDescription.ToUpper() == strTo.ToUpper())
                {
                    // Seven arguments with a string in the seventh position select the note
                    // overload. The purchase order number is therefore stored as the note, strPO
                    // stays empty, and the returned message is empty.
                    strMessage = StockTransfer(scConnection, plFrom, strTo, lngTransactionID, Guid.Empty, strOrderNo, SelectedPurchaseOrder.OrderNumber);
                }
                else
                {
                    // A different destination is recorded as "In Transit to" plus the destination.
                    // The explicit false selects the batching overload, which passes the purchase
                    // order number as strPO.
                    strMessage = StockTransfer(scConnection, plFrom, "In Transit to " + strTo, lngTransactionID, Guid.Empty, strOrderNo, false, SelectedPurchaseOrder.OrderNumber);
                }
            }
            await DBSQLSMSOrderDetail.UpdateQtyAsync(strOrderNo, strProductCode, decQty);
            await PrintCustomerProductLabel(strOrderNo, strProductCode, strMessage);
        }

        /// <summary>
        /// Records a stock transfer for one Transfer row and records its picked quantity. It then
        /// prints a label against the transfer's sales order number.
        /// </summary>
        private async Task SalesOrderTransfer(Databases.SQLServer.WebService.SqlConnection scConnection, Transfer tTransfer, PalletLocation plFrom,
                                                                          long lngTransactionID, string strProductCode, decimal decQty)
        {
            string strMessage;
            // Locations are compared case-insensitively. Equal locations use the note overload, as
            // in SalesOrderTransferWithoutUpdate, while different ones go to the in-transit
            // location with batching.
            if (tTransfer.TransferFromLocation.ToUpper() == tTransfer.TransferToLocation.ToUpper())
            {
                strMessage = StockTransfer(scConnection, plFrom, tTransfer.TransferToLocation, lngTransactionID, tTransfer.TransferID, tTransfer.SalesOrderNumber, SelectedPurchaseOrder.OrderNumber);
            }
            else
            {
                strMessage = StockTransfer(scConnection, plFrom, "In Transit to " + tTransfer.TransferToLocation, lngTransactionID, tTransfer.TransferID, tTransfer.SalesOrderNumber, false, SelectedPurchaseOrder.OrderNumber);
            }
            decimal decTransferQtyPicked = decQty;
            // The picked quantity is capped at what the transfer still needs. For example,
            // scanning 10 against a transfer needing 6 records 6.
            if (decTransferQtyPicked > tTransfer.QtyToTransfer)
            {
                decTransferQtyPicked = tTransfer.QtyToTransfer;
            }
            DBSQLTransfer.UpdateTransferPickedQty(scConnection, tTransfer.TransferID, decTransferQtyPicked);
            await PrintCustomerProductLabel(tTransfer.SalesOrderNumber, strProductCode, strMessage);
        }

        /// <summary>
        /// Resolves strTo to a stocktake location in the local database. If none exists, nothing is
        /// written and an empty message is returned. Otherwise it adds to the latest "cust" batch
        /// for that location, or starts a new one. It returns a message saying which case happened.
        /// </summary>
        private string StockTransfer(Databases.SQLServer.WebService.SqlConnection scConnection, PalletLocation plFrom,
                                    string strTo,
                                    long lngTransactionID, Guid gTransferID, string strSalesOrderNo, bool blnComplete = false,
                                    string strPO = "")
        {
            string strStockTransferMessage = "";
            var stLoc = App.Database.GetStocktakeLocation(strTo);
            if (stLoc != null)
            {
                var st = DBSQLStockTransfer.GetLatestStockTransferGroupID(scConnection, stLoc.StockTakeLocationID, "cust");
                // A fresh grouping ID and batch name are prepared first and are replaced below
                // when an existing batch is found.
                var gNewStockBatch = Guid.NewGuid();
                var dtCreated = DateTime.Now;
                // Removing the in-transit prefix makes the batch name show only the destination,
                // e.g. "CUST Depot " followed by today's date in dd/MM/yyyy format.
                string strStockTransferBatch = "CUST " + strTo.Replace("In Transit to ", "") + " " + dtCreated.ToString("dd/MM/yyyy");
                strStockTransferMessage = "New Batch: " + strStockTransferBatch;
                // An existing batch supplies both its grouping ID and its stored note, so the new
                // row joins that batch.
                if (st != null)
                {
                    gNewStockBatch = st.GroupingID;
                    strStockTransferBatch = st.StockTransferBatchNote;
                    strStockTransferMessage = "Adding To Batch: " + strStockTransferBatch;
                }

                // The stock transfer row and the additional transaction row share the same
                // transaction and stocktake location IDs, and both are written on the caller's
                // connection.
                DBSQLStockTransfer.Insert(scConnection, dtCreated, lngTransactionID, stLoc.StockTakeLocationID, 0, "RECEIVED", gNewStockBatch, plFrom, gTransferID, strStockTransferBatch, strSalesOrderNo, blnComplete, strPO);
                DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, stLoc.StockTakeLocationID, DateTime.Now, DateTime.Now);
            }

            return strStockTransferMessage;
        }

        /// <summary>
        /// Like the batching overload, but each call always starts a new grouping ID and uses the
        /// caller's note as the batch note. The message variable is never assigned, so this
        /// overload always returns an empty string.
        /// </summary>
        private string StockTransfer(Databases.SQLServer.WebService.SqlConnection scConnection, PalletLocation plFrom,
                                     string strTo,
                                     long lngTransactionID, Guid gTransferID, string strSalesOrderNo, string strNote, string strPO = "")
        {
            string strStockTransferMessage = "";
            var stLoc = App.Database.GetStocktakeLocation(strTo);
            if (stLoc != null)
            {
                DBSQLStockTransfer.Insert(scConnection, DateTime.Now, lngTransactionID, stLoc.StockTakeLocationID, 0, "RECEIVED", Guid.NewGuid(), plFrom, gTransferID, strNote, strSalesOrderNo, false, strPO);
                DBSQLTransactionAdditional.Insert(scConnection, lngTransactionID, stLoc.StockTakeLocationID, DateTime.Now, DateTime.Now);
            }

            return strStockTransferMessage;
        }

        private async Task PrintCustomerProductLabel(string strOrderNo, string strProductCode, string strMessage)
        {
            // The label payload is the order number and product code joined by "|". The same text
            // is shown in the confirmation alert.
            string strCustomerProductLabel = strOrderNo + "|" + strProductCode;
            PrintLabel(strCustomerProductLabel, "CustomerOrder");
            await Alert("Customer Label", "Customer (" + strCustomerProductLabel + ") label Printed.\n\n" + strMessage, "Ok");
        }

        /// <summary>
        /// Splits decPickQty in order: first the selected pick order, then each transfer whose
        /// sales order still exists, then any remainder as ordinary stock. Example: pick 10, pick
        /// order qty 4, transfers needing 3 and 5 gives 4, then 3, then 3, leaving 0. Traceable
        /// scans arrive with quantity 1, so a pick order with quantity of at least 1 consumes that
        /// whole unit.
        /// </summary>
        private async Task ProcessTransfers(ProductBarcodeEntity pbeBarcode, List<Transfer> lstTransfers, decimal decPickQty)
        {
            decimal decQtyLeft = decPickQty;
            decimal decQtyToPick;
            if (this.SelectedTransferOrder != null)
            {
                decQtyToPick = this.SelectedTransferOrder.Qty;
                // A pick order with zero or negative quantity is skipped and takes nothing from
                // the scan.
                if (decQtyToPick > 0)
                {
                    // The pick order share is capped at the scanned quantity, so decQtyLeft cannot
                    // go negative here.
                    if (decQtyToPick > decPickQty)
                    {
                        decQtyToPick = decPickQty;
                    }
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessBarcode(pbeBarcode);
                    }
                    else
                    {
                        await ProcessNonTraceable(pbeBarcode, decQtyToPick);
                    }
                    decQtyLeft -= decQtyToPick;
                }
            }

            foreach (Transfer t in lstTransfers)
            {
                // Returning here also skips the remainder block, which would have nothing to
                // receive anyway.
                if (decQtyLeft <= 0)
                {
                    return;
                }

                decQtyToPick = decQtyLeft;
                // Transfers whose sales order is not found are skipped and consume no quantity.
                if (DBSQLSMSOrder.OrderExists(t.SalesOrderNumber, t.ProductCode))
                {
                    // The transfer being served is stored as shared page state before the quantity
                    // is processed.
                    this.SelectedTransfer = t;
                    if (decQtyToPick > this.SelectedTransfer.QtyToTransfer)
                    {
                        decQtyToPick = this.SelectedTransfer.QtyToTransfer;
                    }
                    if (pbeBarcode.ProductTraceble)
                    {
                        await ProcessBarcode(pbeBarcode);
                    }
                    else
                    {
                        await ProcessNonTraceable(pbeBarcode, decQtyToPick);
                    }
                    decQtyLeft -= decQtyToPick;
                }
            }

            // Quantity not claimed by any pick order or transfer is received as ordinary stock.
            if (decQtyLeft > 0)
            {
                if (pbeBarcode.ProductTraceble)
                {
                    await ProcessBarcode(pbeBarcode);
                }
                else
                {
                    await ProcessNonTraceable(pbeBarcode, decQtyLeft);
                }
            }
        }

        /// <summary>
        /// Because the method is async void, callers cannot await it, and any failure is reported
        /// through the Error dialog. Every popup flag is cleared first so only the section for this
        /// id is shown. An id with no case still sets IsPopup with no section enabled.
        /// </summary>
        public async void PopupShow(int id)
        {
            try
            {
                IsPopupSelectBatch = false;
                IsPopupAdd = false;
                IsPopupBatch = false;
                IsPopupProductWeight = false;
                IsPopupSelectLocation = false;
                IsPopupProductQtyWeight = false;
                IsPopupTraceable = false;
                IsPrintStockLabel = false;
                IsPopupTraceableNoSerial = false;
                IsFullScreen = false;
                // The range check covers ItemIndex being -1 after a failed lookup. When it is out
                // of range, m_pProduct keeps its previous value.
                if (OrderDetailList != null && ItemIndex > -1 && ItemIndex < OrderDetailList.Count)
                {
                    m_pProduct = App.Database.GetProduct(OrderDetailList[ItemIndex].ProductCode, true);
                    if (m_pProduct == null)
                    {
                        throw new AlertException("Product (" + OrderDetailList[ItemIndex].ProductCode + ") not found in internal database!");
                    }
                }
                switch (id)
                {
                    // Id 1 is also opened from ProcessBarcode when the user agrees to enter a
                    // missing batch number.
                    case 1:
                        PopupHeight = 200;
                        PopupTitle = "Additional Information";
                        IsPopupBatch = true;
                        IsFullScreen = true;
                        SelectingIndividualBatch = false;
                        break;

                    // The popup is shorter when IsVisionCustom is set. Batch and temperature are
                    // prefilled from the selected order line when there is one.
                    case 2:
                        if (IsVisionCustom)
                        {
                            PopupHeight = 250;
                        }
                        else
                        {
                            PopupHeight = 350;
                        }
                        IsPopupAdd = true;
                        IsFullScreen = true;
                        SelectingIndividualBatch = true;
                        if (this.SelectedOrderDetail != null)
                        {
                            PopupTitle = this.SelectedOrderDetail.ProductCode;
                            OrderDetailBatchNo = this.SelectedOrderDetail.BatchNo;
                            OrderDetailTemperature = this.SelectedOrderDetail.OrderDetailTempurature.ToString();
                        }
                        break;

                    case 3:
                        this.PopupTitle = "Select Batch";
                        this.IsPopupSelectBatch = true;
                        this.IsFullScreen = true;
                        break;

                    // Id 4 is also opened from ProcessBarcode when the user agrees to enter a
                    // weight for a weight-based line.
                    case 4:
                        PopupHeight = 200;
                        PopupTitle = "Enter Product Weight";
                        IsPopupProductWeight = true;
                        break;

                    case 5:
                        PopupHeight = 450;
                        this.PopupTitle = "Select Location";
                        this.IsPopupSelectLocation = true;
                        this.IsFullScreen = true;
                        break;

                    case 6:
                        PopupHeight = 200;
                        // Ids 6, 7 and 9 include the scanned product code in the title only when a
                        // current barcode exists.
                        if (CurrentBarcode != null)
                        {
                            PopupTitle = "Non-Traceable (" + CurrentBarcode.ProductCode + ") Product";
                        }
                        else
                        {
                            PopupTitle = "Non-Traceable Product";
                        }
                        IsPopupProductQtyWeight = true;
                        break;

                    case 7:
                        PopupHeight = 200;
                        if (CurrentBarcode != null)
                        {
                            PopupTitle = "Traceable (" + CurrentBarcode.ProductCode + ") Product";
                        }
                        else
                        {
                            PopupTitle = "Traceable Product";
                        }
                        IsPopupTraceable = true;
                        break;
                    case 8:
                        PopupHeight = 200;
                        PopupTitle = SelectedOrderDetail.ProductDescription;
                        IsPrintStockLabel = true;
                        break;

                    case 9:
                        PopupHeight = 400;
                        if (CurrentBarcode != null)
                        {
                            PopupTitle = "Traceable (" + CurrentBarcode.ProductCode + ") Product";
                        }
                        else
                        {
                            PopupTitle = "Traceable Product";
                        }
                        IsPopupTraceableNoSerial = true;
                        break;
                }
                // IsPopup is set last, after the section flags, height and title are configured.
                IsPopup = true;
                if (SelectedEntry != null)
                {
                    SelectedEntry.Unfocus();
                }
            }
            catch (Exception ex)
            {
                await Error("Error", ex.Message, "OK");
            }
        }

        /// <summary>
        /// The SQL connection stays open for the whole receive, and every database call below
        /// shares it. The catch blocks only store the exception and a flag. The switch that follows
        /// then awaits the matching dialog, and ScreenFinished runs on every path through finally.
        /// </summary>
        public async Task ProcessBarcode(ProductBarcodeEntity barcode)
        {
            Exception exProcess = default(Exception);
            await ScreenLoading("Please wait");
            using (Databases.SQLServer.WebService.SqlConnection scConnection = new Databases.SQLServer.WebService.SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    int intExceptionFlag = 0;

                    try
                    {
                        // A barcode without a serial falls back to its full text, which is then
                        // converted to a long.
                        if (barcode.ProductSerialNo == null)
                        {
                            barcode.ProductSerialNo = barcode.FullBarcode;
                        }
                        string strProductCode = barcode.ProductCode;
                        long lngProductSerialNo = Converters.ConvertToLong(barcode.ProductSerialNo);
                        string strProductExternalSerialNo = barcode.ProductExternalSerialNo;
                        DateTime dtProductionDate = this.ProdDate;
                        DateTime dtExpiryDate = ExpDate;
                        int intExpiryOffset = 0;
                        decimal decTemp = Converters.ConvertToDecimal(this.Temperature);
                        bool blnProductWeightBase = false;

                        // -1 means no existing transaction was found, which makes the code further
                        // down create a new one.
                        long lngTransactionID = -1;
                        decimal decPrice = GetPrice(strProductCode, barcode);

                        // Serial-bearing barcodes are matched through FindTransactionRead, and
                        // others by their full barcode. A match is rejected as already received
                        // unless this is a site transfer whose transaction is not yet received on
                        // this purchase order. In that case its ID is reused.
                        if (barcode.HasSerialNo)
                        {
                            Transaction currentTransaction = DBSQLTransaction.FindTransactionRead(scConnection, barcode);
                            if (currentTransaction != null)
                            {
                                if (m_blnSiteTransfer)
                                {
                                    lngTransactionID = currentTransaction.TransactionID;
                                    bool blnReceieved = DBSQLReceiveOrder.IsRecieved(scConnection, this.SelectedPurchaseOrder.OrderID, lngTransactionID.ToString());
                                    if (blnReceieved)
                                    {
                                        throw new AlertException("The Serial No: (" + strProductExternalSerialNo + ") has already been recieved!");
                                    }
                                }
                                else
                                {
                                    throw new AlertException("The Serial No: (" + strProductExternalSerialNo + ") has already been recieved!");
                                }
                            }
                        }
                        else
                        {
                            Transaction currentTransaction = DBSQLTransaction.GetTransactionByID(scConnection, barcode.FullBarcode);
                            if (currentTransaction != null)
                            {
                                if (m_blnSiteTransfer)
                                {
                                    lngTransactionID = currentTransaction.TransactionID;
                                    bool blnReceieved = DBSQLReceiveOrder.IsRecieved(scConnection, this.SelectedPurchaseOrder.OrderID, lngTransactionID.ToString());
                                    if (blnReceieved)
                                    {
                                        throw new AlertException("The External Serial No: (" + barcode.FullBarcode + ") has already been recieved!");
                                    }
                                }
                                else
                                {
                                    throw new AlertException("The External Serial No: (" + barcode.FullBarcode + ") has already been recieved!");
                                }
                            }
                        }

                        if (barcode.ProductWeightBase.HasValue)
                        {
                            blnProductWeightBase = barcode.ProductWeightBase.Value;
                        }
                        // Dates are checked before the batch and temperature checks.
                        CheckExpProdDate();
                        if (string.IsNullOrWhiteSpace(this.BatchNo))
                        {
                            // The message is a yes/no question. Answering Yes opens popup 1 so a
                            // batch can be entered.
                            throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                        }

                        if ((string.IsNullOrWhiteSpace(this.Temperature)))
                        {
                            throw new AlertException("Order Temperature Invalid!");
                        }

                        // A temperature of -5 or below marks the stock as not fresh, e.g. -18
                        // gives false and -4 gives true. GetFresh may still change this later.
                        bool blnTransactionFresh = true;
                        if (decTemp <= -5)
                        {
                            blnTransactionFresh = false;
                        }
                        // The received date is stamped only on the first receipt, when no line has
                        // any quantity received yet.
                        if (OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault() == null)
                        {
                            DBSQLOrder.UpdateRecievedDate(scConnection, this.SelectedPurchaseOrder.OrderID, DateTime.Now);
                        }

                        CheckOrderDetailNoPO(scConnection, strProductCode, blnProductWeightBase, barcode.ProductQty, barcode.ProductWeight);

                        // The line index is looked up again here independently of ItemIndex, using
                        // the same case-insensitive product code match.
                        int ProcessIndex = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode,
                                                                           StringComparison.OrdinalIgnoreCase)).FirstOrDefault());
                        if (ProcessIndex < 0 || ProcessIndex >= OrderDetailList.Count)
                        {
                            throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                        }

                        await CheckNewBatch(scConnection, strProductCode);

                        // Production date priority is the barcode packed date, then the barcode
                        // production date, then ProdDate. The date part comes from that source and
                        // the time of day from now.
                        var dateNow = DateTime.Now;
                        if (barcode.PackedDate.HasValue)
                        {
                            var packDate = barcode.PackedDate.Value;
                            dtProductionDate = new DateTime(packDate.Year, packDate.Month, packDate.Day, dateNow.Hour, dateNow.Minute, dateNow.Second);
                        }
                        else if (barcode.ProductionDate.HasValue)
                        {
                            var prodDate = barcode.ProductionDate.Value;
                            dtProductionDate = new DateTime(prodDate.Year, prodDate.Month, prodDate.Day, dateNow.Hour, dateNow.Minute, dateNow.Second);
                        }
                        else
                        {
                            var prodDate = this.ProdDate;
                            dtProductionDate = new DateTime(prodDate.Year, prodDate.Month, prodDate.Day, dateNow.Hour, dateNow.Minute, dateNow.Second);
                        }
                        // The barcode use-by date wins. Otherwise GetOffset days are added to the
                        // production date, and a zero or negative offset leaves the ExpDate value
                        // read at the start.
                        if (barcode.UseBy.HasValue)
                        {
                            dtExpiryDate = barcode.UseBy.Value;
                        }
                        else
                        {
                            intExpiryOffset = await GetOffset(OrderDetailList[ProcessIndex], IsFrozen, scConnection);
                            if (intExpiryOffset > 0)
                            {
                                dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                            }
                        }

                        // The offset is recomputed from the final dates as whole absolute days. An
                        // expiry 9 days 23 hours after production gives 9.
                        var tspDate = dtExpiryDate - dtProductionDate;
                        intExpiryOffset = (int)(Math.Abs(tspDate.TotalDays));
                        this.ExpiryDate = dtExpiryDate;
                        this.PackingDate = dtProductionDate;

                        // Weight-based lines always count one unit. Weight comes from the barcode,
                        // then the fixed weight, otherwise ProductWeightException leads to the
                        // weight popup.
                        if (this.OrderDetailList[ProcessIndex].OrderDetailWeightBase)
                        {
                            barcode.ProductQty = 1;
                            if (barcode.ProductWeight <= 0)
                            {
                                if (barcode.ProductFixedWeight > 0)
                                {
                                    barcode.ProductWeight = (decimal)barcode.ProductFixedWeight;
                                }
                                else
                                {
                                    throw new ProductWeightException("There is no valid weight, please enter a weight.");
                                }
                            }
                        }
                        // A false result ends the receive quietly. Close below is skipped, but the
                        // using block still disposes the connection and finally still runs.
                        if (!await CheckOrderDetailAsync(this.OrderDetailList[ProcessIndex], barcode.ProductQty, barcode.ProductWeight))
                        {
                            return;
                        }

                        // KG and CTN lines count one piece. Other types use the barcode quantity
                        // when it is above 1, e.g. 3 gives 3, otherwise the barcode's Pieces, e.g.
                        // 12. This applies only to pieces-dependant barcodes with Pieces above 0.
                        int intPieces = 1;
                        string strItemType = ReturnItemType(this.OrderDetailList[ProcessIndex].OrderDetailItemType);
                        if (strItemType == "KG")
                        {
                            intPieces = 1;
                        }
                        else if (strItemType == "CTN")
                        {
                            intPieces = 1;
                        }
                        else
                        {
                            if (barcode.PiecesDependant && barcode.Pieces > 0)
                            {
                                if (barcode.ProductQty > 1)
                                {
                                    intPieces = (int)barcode.ProductQty;
                                }
                                else
                                {
                                    intPieces = barcode.Pieces;
                                }
                            }
                            else
                            {
                                intPieces = 1;
                            }
                        }

                        // GetLocationID can also change SelectedPalletLocation when the product
                        // override applies.
                        long lngPalletLocationID = GetLocationID(barcode.ProductCategoryDescription, barcode.ProductCode);
                        barcode.ProductPackage = GetPackage(OrderDetailList[ProcessIndex], barcode.ProductPackage);
                        blnTransactionFresh = GetFresh(OrderDetailList[ProcessIndex], blnTransactionFresh);
                        // A new transaction is created only when none was reused above. A reused
                        // one is moved to the resolved location in site transfer mode.
                        if (lngTransactionID < 0)
                        {
                            lngTransactionID = DBSQLOrder.ReceiveTransaction(scConnection, barcode, this.SelectedPurchaseOrder, lngPalletLocationID, dtExpiryDate, intExpiryOffset, dtProductionDate,
                                                           intPieces, blnTransactionFresh, m_lngStateID, m_lngKillStartvalue, m_lngSizeID, lngBatchInID, lngBatchOutID, decPrice);
                        }
                        else
                        {
                            if (this.m_blnSiteTransfer)
                            {
                                DBSQLTransaction.Transfer(scConnection, lngTransactionID, lngPalletLocationID, SelectedPurchaseOrder.SupplierName, SelectedPurchaseOrder.OrderNumber);
                            }
                        }
                        // From here on, the barcode's serial is the transaction ID, which
                        // ReceieveCarton receives.
                        barcode.ProductSerialNo = lngTransactionID.ToString();
                        // -1 is passed when no pallet has been created.
                        long lngPalletID = -1;
                        if (this.PalletCreated)
                        {
                            lngPalletID = this.CurrentPallet.PalletID;
                        }

                        // The line returned by the database replaces the list entry, so totals and
                        // the display reflect the receipt.
                        this.OrderDetailList[ProcessIndex] = DBSQLOrder.ReceieveCarton(scConnection, barcode, this.SelectedPurchaseOrder,
                                                                    this.OrderDetailList[ProcessIndex], this.SelectedBatch, dtExpiryDate, lngPalletID, 1, this.DefaultPalletMix);

                        if (IsPrintOnScan == true && IsCyreBex == false)
                        {
                            PrintLabel(lngTransactionID);
                        }
                        // On unlocked orders the batch is cleared and ExpDate is set to yesterday.
                        // The next scan then fails the batch check until a new batch is entered.
                        if (this.IsOrderLocked == false)
                        {
                            this.ExpDate = DateTime.Now.AddDays(-1);
                            this.BatchNo = null;
                            this.SelectedBatch = null;
                        }

                        SetAsChanged(this.OrderDetailList[ProcessIndex]);

                        // The display dates shown during processing are reset to default after a
                        // successful receive.
                        this.ExpiryDate = default(DateTime);
                        this.PackingDate = default(DateTime);

                        EmitSuccess();
                    }
                    catch (ProductWeightException pwEx)
                    {
                        exProcess = pwEx;
                        intExceptionFlag = 1;
                    }
                    catch (PurchaseOrderException poEx)
                    {
                        exProcess = poEx;
                        intExceptionFlag = 2;
                    }
                    catch (Exception ex)
                    {
                        exProcess = ex;
                        intExceptionFlag = 3;
                    }
                    // Flag 0 means success and shows no dialog.
                    switch (intExceptionFlag)
                    {
                        case 1:
                            ProductWeightException pwexProcess = (ProductWeightException)exProcess;
                            if (await this.Error("Error", pwexProcess.Message, "Yes", "No"))
                            {
                                this.PopupShow(4);
                            }
                            break;
                        case 2:
                            PurchaseOrderException poexProcess = (PurchaseOrderException)exProcess;
                            if (await this.Error("Error", poexProcess.Message, "Yes", "No"))
                            {
                                this.PopupShow(1);
                            }
                            break;
                        case 3:
                            // AlertException and every other exception not caught above end up
                            // here with the generic message.
                            await ManageExceptions(exProcess, "An error has occured processing the barcode!", true);
                            break;
                    }
                }
                finally
                {
                    this.ScreenFinished();
                }
                // Close is reached after success or after a handled exception. The early return
                // above skips it, and disposal covers that path.
                scConnection.Close();
            }
        }
        #endregion
    }
}
