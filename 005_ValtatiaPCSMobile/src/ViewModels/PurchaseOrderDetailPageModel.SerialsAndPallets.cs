/*
 * Receives stock against the selected purchase order from three kinds of scan: a product code
 * paired with an external serial, a remote pallet, and a non-traceable item with a typed quantity.
 * Each handler shows a loading screen, opens its own SQL Server connection from the app settings
 * and checks the scan against page state such as batch number, temperature, dates and the order
 * detail list. It then writes the receipt through the database helper classes, updates the
 * matching OrderDetailList row and marks it changed. The serial and non-traceable paths share
 * date, freshness and batch rules and turn failures into dialogs after their inner try ends. The
 * pallet path runs its writes in one SQL transaction, committed after the pallet is completed and,
 * when configured, printed.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views;
using Syncfusion.SfDataGrid.XForms;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        #region Override Functions
        /// <summary>
        /// Receives one carton identified by a product code plus the supplier's own serial. The
        /// product code is parsed into a barcode entity, which then carries the external serial, so
        /// duplicates are found by the pair of product code and serial. Validation failures are
        /// thrown and become dialogs at the end. A false result from CheckOrderDetailAsync ends the
        /// method quietly with no success signal.
        /// </summary>
        public async Task ProcessExternalSerial(string strProductCode, string strExternalSerial)
        {
            // The loading screen is paired with ScreenFinished in the finally block below, so it
            // is dismissed on every exit from the processing logic, including the early return
            // after the line check.
            await ScreenLoading("Please wait");
            using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                try
                {
                    // The exception caught below is stored here with a code: 1 for a weight error,
                    // 2 for a purchase order error and 3 for anything else. The switch after the
                    // try acts on it, so the dialogs are awaited outside the catch blocks. Code 0
                    // means success and shows nothing.
                    object objError = null;
                    int intError = 0;
                    try
                    {
                        await scConnection.OpenAsync();
                        // A null result from the parser means the product code is unknown, and the
                        // scan stops with an alert before any database write.
                        ProductBarcodeEntity barcode = BarcodeHelper.ParseBarcode(strProductCode, "", true);
                        if (barcode == null)
                        {
                            throw new AlertException("Product (" + strProductCode + ") could not be found!");
                        }
                        // The external serial replaces both serial fields, so what is written
                        // below identifies the carton by the supplier's serial rather than by the
                        // product code that was parsed.
                        barcode.ProductExternalSerialNo = strExternalSerial;
                        barcode.FullBarcode = strExternalSerial;

                        // The page values are only defaults. Dates on the barcode override them
                        // further down.
                        DateTime dtProductionDate = this.ProdDate;
                        DateTime dtExpiryDate = this.ExpDate;
                        int intExpiryOffset = 0;
                        // The converted value is used only for the freshness flag, which is
                        // computed after the blank check on Temperature below has passed.
                        decimal decTemp = Temperature.ConvertToDecimal();
                        bool blnProductWeightBase = false;

                        decimal decPrice = GetPrice(strProductCode, barcode);

                        // A non-null lookup for this product code and external serial means the
                        // carton was already received, so a second scan of the same serial is
                        // rejected.
                        if (DBSQLTransaction.GetTransactionByID(scConnection, strProductCode, strExternalSerial) != null)
                        {
                            throw new AlertException("The Serial No: (" + barcode.ProductExternalSerialNo + ") has already been recieved!");
                        }

                        if (barcode.ProductWeightBase != null)
                        {
                            blnProductWeightBase = barcode.ProductWeightBase.Value;
                        }

                        // Date and batch checks run before the order is touched. A missing batch
                        // throws PurchaseOrderException, which later asks the user and opens popup
                        // 1 on Yes.
                        CheckExpProdDate();
                        if (string.IsNullOrWhiteSpace(BatchNo))
                        {
                            throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                        }

                        await CheckNewBatch(scConnection, strProductCode);

                        if (string.IsNullOrWhiteSpace(Temperature))
                        {
                            throw new AlertException("Order Temperature Invalid!");
                        }
                        // A temperature above -5 marks the transaction fresh: -2 gives true and
                        // -18 gives false. GetFresh may still change this further down.
                        bool blnTransactionFresh = decTemp > -5; //Trend from v1 of receiving application

                        //Set receieved status if there has been no receiving yet
                        var orderDetail = OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault();
                        // When no detail line has any quantity received yet, this is the first
                        // receipt on the order, so the order's received date is stamped now. Later
                        // scans skip this step.
                        if (orderDetail == null)
                        {
                            DBSQLOrder.UpdateRecievedDate(scConnection, SelectedPurchaseOrder.OrderID, DateTime.Now);
                        }

                        CheckOrderDetailNoPO(scConnection, barcode.ProductCode, blnProductWeightBase, barcode.ProductQty, barcode.ProductWeight);

                        // IndexOf returns -1 for a null FirstOrDefault result, so a product with
                        // no line in OrderDetailList falls into the range check and is reported.
                        // The code match ignores case.
                        int index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());
                        if (index < 0 || index >= OrderDetailList.Count)
                        {
                            throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                        }

                        // The production date takes its calendar day from the packed date, else
                        // from the production date on the barcode, else from the page's ProdDate,
                        // and always takes the current time of day. A packed date of the 3rd
                        // scanned at 14:25:10 gives the 3rd at 14:25:10.
                        var dteNow = DateTime.Now;
                        if (barcode.PackedDate != null)
                        {
                            dtProductionDate = new DateTime(barcode.PackedDate.Value.Year, barcode.PackedDate.Value.Month,
                                barcode.PackedDate.Value.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }
                        else if (barcode.ProductionDate != null)
                        {
                            dtProductionDate = new DateTime(barcode.ProductionDate.Value.Year, barcode.ProductionDate.Value.Month,
                                barcode.ProductionDate.Value.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }
                        else
                        {
                            dtProductionDate = new DateTime(ProdDate.Year, ProdDate.Month,
                                ProdDate.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }

                        // Expiry comes from the barcode's use-by date when present. Otherwise the
                        // offset from GetOffset for this line and frozen state is added to the
                        // production date. When that offset is 0 or less, the page's ExpDate is
                        // kept.
                        if (barcode.UseBy != null)
                        {
                            dtExpiryDate = barcode.UseBy.Value;
                        }
                        else
                        {
                            intExpiryOffset = await GetOffset(OrderDetailList[index], IsFrozen, scConnection);
                            if (intExpiryOffset > 0)
                            {
                                dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                            }
                        }
                        // The offset stored with the transaction is recomputed as the whole-day
                        // gap between the two dates, truncated and made positive. Production on
                        // the 3rd at 14:25 and expiry on the 10th at 00:00 is about 6.4 days,
                        // stored as 6.
                        intExpiryOffset = (int)Math.Abs((dtExpiryDate - dtProductionDate).TotalDays);

                        // These properties hold the dates of this scan while the checks and
                        // receive calls below run. They are reset to default after a successful
                        // receive.
                        ExpiryDate = dtExpiryDate;
                        PackingDate = dtProductionDate;

                        // For weight-based lines each scan is one unit: quantity is forced to 1,
                        // and a missing weight falls back to the fixed weight. A null or
                        // non-positive fixed weight makes the comparison false and throws
                        // ProductWeightException, which asks the user and opens popup 4 on Yes.
                        if (OrderDetailList[index].OrderDetailWeightBase)
                        {
                            barcode.ProductQty = 1;
                            if (barcode.ProductWeight <= 0)
                            {
                                if (barcode.ProductFixedWeight > 0)
                                {
                                    barcode.ProductWeight = barcode.ProductFixedWeight.Value;
                                }
                                else //this is an extra check to ensure that a product with no valid weight is not entered
                                {
                                    throw new ProductWeightException("There is no valid weight, please enter a weight.");
                                }
                            }
                        }

                        // When the line check returns false, the scan ends with no receipt written
                        // and no success signal. The finally block still clears the loading
                        // screen.
                        if (!await CheckOrderDetailAsync(OrderDetailList[index], barcode.ProductQty, barcode.ProductWeight))
                        {
                            return;
                        }

                        // Pieces stay 1 for KG and CTN lines and for items that are not
                        // pieces-dependent. A pieces-dependent item with a positive piece count
                        // uses the quantity when it exceeds 1, else the piece count: quantity 3
                        // gives 3, and quantity 1 with 6 pieces gives 6. The quantity is
                        // truncated, so 2.5 gives 2.
                        int intPieces = 1;
                        string strProductType = ReturnItemType(OrderDetailList[index].OrderDetailItemType);
                        if (strProductType == "KG")
                        {
                            intPieces = 1;
                        }
                        else if (strProductType == "CTN")
                        {
                            intPieces = 1;
                        }
                        else if (barcode.PiecesDependant && barcode.Pieces > 0)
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

                        long lngLocationID = GetLocationID(barcode.ProductCategoryDescription, barcode.ProductCode);
                        barcode.ProductPackage = GetPackage(OrderDetailList[ItemIndex], barcode.ProductPackage);
                        blnTransactionFresh = GetFresh(OrderDetailList[ItemIndex], blnTransactionFresh);

                        // The transaction insert returns the new serial id. It becomes the
                        // barcode's serial number and is the id passed to PrintLabel below.
                        long lngSerialID = DBSQLOrder.ReceiveTransaction(scConnection, barcode, SelectedPurchaseOrder, lngLocationID, dtExpiryDate, intExpiryOffset,
                            dtProductionDate, intPieces, blnTransactionFresh, m_lngStateID, m_lngKillStartvalue, m_lngSizeID,
                            lngBatchInID, lngBatchOutID, decPrice);

                        barcode.ProductSerialNo = lngSerialID.ToString();
                        // The carton is linked to CurrentPallet only when PalletCreated is set.
                        // Otherwise -1 is passed as the pallet id.
                        long lngPalletID = -1;
                        if (PalletCreated)
                        {
                            lngPalletID = CurrentPallet.PalletID;
                        }

                        // The receive call returns the updated order line, which replaces the list
                        // entry, so the list holds the line as it stands after this carton. The
                        // carton is received with a quantity of 1.
                        OrderDetailList[index] = DBSQLOrder.ReceieveCarton(scConnection, barcode, SelectedPurchaseOrder, 
                            OrderDetailList[index], SelectedBatch, dtExpiryDate, lngPalletID, 1, DefaultPalletMix);

                        // Labels print on scan only when print-on-scan is on and the CyreBex mode
                        // is off.
                        if (IsPrintOnScan && !IsCyreBex)
                        {
                            PrintLabel(lngSerialID);
                        }

                        // Unless the order is locked, expiry is reset to yesterday and the batch
                        // is cleared. The next scan then fails the batch check and asks for a new
                        // batch number.
                        if (!IsOrderLocked)
                        {
                            ExpDate = DateTime.Now.AddDays(-1);
                            BatchNo = null;
                            SelectedBatch = null;
                        }
                        SetAsChanged(OrderDetailList[index]);
                        ExpiryDate = default(DateTime);
                        PackingDate = default(DateTime);

                        EmitSuccess();
                    }
                    catch (ProductWeightException ex)
                    {
                        objError = ex;
                        intError = 1;
                    }
                    catch (PurchaseOrderException ex)
                    {
                        objError = ex;
                        intError = 2;
                    }
                    catch (Exception ex)
                    {
                        objError = ex;
                        intError = 3;
                    }
                    // Codes 1 and 2 ask a Yes/No question with the exception text. Yes opens popup
                    // 4 after a weight error or popup 1 after a batch error. Code 3 goes to
                    // ManageExceptions with a general message.
                    switch (intError)
                    {
                        case 1:
                            ProductWeightException pwe = (ProductWeightException)objError;
                            if (await Error("Error", pwe.Message, "Yes", "No"))
                            {
                                PopupShow(4);
                            }

                            break;

                        case 2:
                            PurchaseOrderException poe = (PurchaseOrderException)objError;
                            if (await Error("Error", poe.Message, "Yes", "No"))
                            {
                                PopupShow(1);
                            }

                            break;

                        case 3:
                            Exception ex2 = (Exception)objError;
                            await ManageExceptions(ex2, "An error has occured processing the barcode!");
                            break;
                    }
                }
                finally
                {
                    ScreenFinished();
                }

                // On the early return this line is skipped, and the using block disposes the
                // connection, which closes it.
                scConnection.Close();
            }
        }

        /// <summary>
        /// Receives a whole remote pallet into the selected order. After checks on the barcode and
        /// order, it either hands the pallet to the scan cache or works inside one SQL transaction.
        /// There it validates the remote pallet, creates a local pallet, links and receives its
        /// cartons, merges the returned order lines into OrderDetailList, updates prices, completes
        /// the pallet and prints its label.
        /// </summary>
        public async Task ProcessPalletRemote(ProductBarcodeEntity barcode)
        {
            await ScreenLoading("Please wait");
            using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                try
                {
                    // These checks on the barcode and order run before any write, and their alerts
                    // are reported by the outer catch.
                    if (!barcode.IsPallet)
                    {
                        throw new AlertException("Barcode is not a pallet!");
                    }

                    if (SelectedPurchaseOrder == null)
                    {
                        throw new AlertException("Order has not been selected!");
                    }
                    // CheckNewBatch is called here without a connection. SelectedBatch is read a
                    // few lines down, so a batch must be selected by this point, and a null one
                    // ends in the outer catch.
                    await CheckNewBatch(null);
                    long lngPalletID = barcode.PalletNo;
                    string strSupplierName = SelectedPurchaseOrder.SupplierName;
                    string strSupplierCode = SelectedPurchaseOrder.SupplierCode;
                    string strOrderNumber = SelectedPurchaseOrder.OrderNumber;
                    Guid gOrderID = SelectedPurchaseOrder.OrderID;
                    string strBatchNumber = SelectedBatch.BatchNo.ToString();

                    //Set receieved status if there has been no receiving yet
                    var tempOrder = OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault();
                    // The first-receipt date stamp is written on the connection outside the
                    // transaction opened below, so a later rollback does not undo it.
                    if (tempOrder == null)
                    {
                        Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLOrder.UpdateRecievedDate(scConnection, gOrderID, DateTime.Now);
                    }

                    // With no pallet location selected, the pallet gets location 0 and the
                    // description N/A.
                    long lngPalletLocationID = 0;
                    string strPalletLocationDescription = "N/A";
                    if (SelectedPalletLocation != null)
                    {
                        lngPalletLocationID = SelectedPalletLocation.PalletLocationID;
                        strPalletLocationDescription = SelectedPalletLocation.PalletLocationDescription;
                    }
                    // The new local pallet starts empty and not completed, with the order number
                    // as its note. Its id is filled in by the insert inside the transaction.
                    Pallet pPallet = new Pallet
                    {
                        PalletQuantity = 0,
                        PalletWeight = 0.0M,
                        PalletTotalQuantity = 0,
                        PalletTotalWeight = 0.0M,
                        PalletState = false,
                        PalletDateTime = DateTime.Now,
                        OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                        PalletProductCode = "",
                        PalletProductDescription = "",
                        PalletLocationID = lngPalletLocationID,
                        PalletLocationDescription = strPalletLocationDescription,
                        PalletNote = strOrderNumber,
                        PalletCompleted = false,
                        BatchID = "",
                        BayCode = ""
                    };

                    // In cache mode the pallet goes to CachePalletRemote, and none of the
                    // transaction checks or writes below run.
                    if (m_blnCacheScans)
                    {
                        await CachePalletRemote(scConnection, lngPalletID, pPallet);
                        return;
                    }
                    // All writes below share this transaction, and an exception rolls them back.
                    // Leaving the block without Commit, as the No answers below do, disposes the
                    // transaction uncommitted, which rolls it back.
                    using (SqlTransaction stTransaction = scConnection.BeginTransaction("RemotePallet"))
                    {
                        try
                        {
                            // An unknown pallet number stops the receive before anything is
                            // written.
                            if (!DBSQLPalletRemote.Exists(scConnection, stTransaction, lngPalletID))
                            {
                                throw new AlertException("Pallet Remote (" + lngPalletID.ToString() + ") not found!");
                            }

                            // When CheckPalletRemote returns true for this supplier, the received,
                            // carton and product checks and the link are all scoped by supplier
                            // code. Otherwise the same steps run on the whole remote pallet.
                            if (DBSQLPalletRemote.CheckPalletRemote(scConnection, stTransaction, lngPalletID, strSupplierCode))
                            {
                                if (DBSQLPalletRemote.CheckPalletRemoteExists(scConnection, stTransaction, lngPalletID, strSupplierCode))
                                {
                                    throw new AlertException("Pallet Remote (" + lngPalletID.ToString() + ") has already been receieved!");
                                }

                                if (!DBSQLPalletRemote.IsAvailableCartonsBySupplier(scConnection, stTransaction, lngPalletID, strSupplierCode))
                                {
                                    throw new AlertException("Pallet Remote (" + lngPalletID.ToString() + ") has no available cartons for supplier (" + strSupplierName + ")!");
                                }

                                // Product codes on the remote pallet that are missing from the
                                // order lines are listed for the user. Answering No leaves without
                                // receiving anything.
                                List<string> lstNoProducts = DBSQLPalletRemote.CheckCodeNonExist(scConnection, stTransaction, OrderDetailList.ToList<OrderDetail>(), lngPalletID, strSupplierCode);
                                if (lstNoProducts.Count > 0)
                                {
                                    if (!await YesNoError("Alert", "Product(s) (" + string.Join(", ", lstNoProducts) + ") don't exist in order, do you wish to add them?", "Yes", "No"))
                                    {
                                        return;
                                    }
                                }

                                // The local pallet is inserted first so that its new id can be
                                // linked to the remote pallet number, together with supplier,
                                // order, location and batch ids.
                                pPallet.PalletID = await DBSQLPallet.InsertPalletAsync(scConnection, stTransaction, pPallet);
                                Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLOrder.CreatePalletRemoteBySupplier(scConnection, stTransaction, lngPalletID, pPallet.PalletID,
                                    strSupplierName, SelectedPurchaseOrder.OrderNumber, lngPalletLocationID, lngBatchInID, lngBatchOutID,
                                    strSupplierCode);
                            }

                            else
                            {
                                if (DBSQLPalletRemote.CheckPalletRemoteExists(scConnection, stTransaction, lngPalletID))
                                {
                                    throw new AlertException("Pallet Remote (" + lngPalletID.ToString() + ") has already been receieved!");
                                }

                                if (!DBSQLPalletRemote.IsAvailableCartons(scConnection, stTransaction, lngPalletID))
                                {
                                    throw new AlertException("Pallet Remote (" + lngPalletID.ToString() + ") has no available cartons!");
                                }

                                List<string> lstNoProducts = DBSQLPalletRemote.CheckCodeNonExist(scConnection, stTransaction, OrderDetailList.ToList<OrderDetail>(), lngPalletID);
                                if (lstNoProducts.Count > 0)
                                {
                                    if (!await YesNoError("Alert", "Product(s) (" + string.Join(", ", lstNoProducts) + ") don't exist in order, do you wish to add them?", "Yes", "No"))
                                    {
                                        return;
                                    }
                                }
                                pPallet.PalletID = await DBSQLPallet.InsertPalletAsync(scConnection, stTransaction, pPallet);
                                Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLOrder.CreatePalletRemote(scConnection, stTransaction, lngPalletID, pPallet.PalletID,
                                    SelectedPurchaseOrder.SupplierName, SelectedPurchaseOrder.OrderNumber, lngPalletLocationID,
                                    lngBatchInID, lngBatchOutID);
                            }

                            // Receiving returns the affected order lines. Each one replaces the
                            // list entry with the same OrderDetailID or, when there is none, is
                            // inserted at the top of the list, and every one is marked changed.
                            List<OrderDetail> lstOrderDetails = Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLOrder.ReceivePalletRemote(scConnection, stTransaction,
                                pPallet.PalletID, strBatchNumber, strOrderNumber, gOrderID);
                            int index = -1;
                            foreach (OrderDetail odOrderDetail in lstOrderDetails)
                            {
                                index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.OrderDetailID == odOrderDetail.OrderDetailID).FirstOrDefault());
                                if (index < 0)
                                {
                                    OrderDetailList.Insert(0, odOrderDetail);
                                }
                                else
                                {
                                    OrderDetailList[index] = odOrderDetail;
                                }
                                SetAsChanged(odOrderDetail);
                            }
                            // Prices are updated for the whole order within the same transaction,
                            // after the cartons are received.
                            await Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLOrder.UpdateTransactionPrices(scConnection, gOrderID, stTransaction);

                            // Fewer than one affected row means completion failed, which throws
                            // and rolls the whole receive back.
                            if (await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, stTransaction, pPallet, PalletUseByCartonExp) < 1)
                            {
                                throw new AlertException("Pallet was not completed!");
                            }

                            // A label is printed only when both printing settings are on, and a
                            // print result below 1 throws and rolls the receive back. The print
                            // call gets its own connection string rather than this transaction.
                            // When printing is not configured, only a notice is shown and the
                            // receive still commits.
                            if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                            {
                                if ((DBSQLMobileLabelPrinter.PrintPallet(MyDeclaration.SQLConnectionString, pPallet, "PalletLabel")) >= 1)
                                {
                                    await Alert("Pallet Received", "Printing new Pallet Label: (" + pPallet.PalletID.ToString() + ").", "OK");
                                }
                                else
                                {
                                    throw new AlertException("Pallet was not printed!");
                                }
                            }
                            else
                            {
                                await Error("Alert", "Mobile Printing not configured on the device!", "OK");
                            }

                            // Same reset of expiry and batch as in the other handlers, done before
                            // the commit.
                            if (!IsOrderLocked)
                            {
                                ExpDate = DateTime.Now.AddDays(-1);
                                BatchNo = null;
                                SelectedBatch = null;
                            }
                            // Commit is the last database step, and EmitSuccess follows only a
                            // commit.
                            stTransaction.Commit();
                            EmitSuccess();
                        }
                        catch (Exception ex)
                        {
                            // Errors inside the transaction are shown first and then rolled back.
                            await ManageExceptions(ex, "An error has occured processing the remote pallet!");
                            stTransaction.Rollback();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches failures raised before the transaction starts, such as the barcode
                    // and order checks, and any raised by the cache path.
                    await ManageExceptions(ex, "An error has occured processing the remote pallet!");
                }
                finally
                {
                    // Closing the connection and dismissing the loading screen run on every path
                    // through the try, including the early returns.
                    scConnection.Close();
                    ScreenFinished();
                }
            }
        }

        /// <summary>
        /// Receives a non-traceable item whose quantity is typed into EANQty rather than read from
        /// the barcode. It follows the same batch, temperature, date, freshness and line checks as
        /// the external-serial handler. It writes through NonTraceable.ReceiveTransaction, passes
        /// the barcode's piece count directly and receives the typed quantity in one carton call
        /// with no pallet.
        /// </summary>
        public async Task ProcessNonTraceable(ProductBarcodeEntity barcode)
        {
            await ScreenLoading("Please wait");
            using (var scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                try
                {
                    object objError = null;
                    int intError = 0;
                    try
                    {
                        // A quantity of zero or below, such as an EANQty of 0, stops the scan
                        // before any lookup. The typed value then overrides the barcode's
                        // quantity.
                        decimal decQty = EANQty.ConvertToDecimal();
                        if (decQty <= 0)
                        {
                            throw new AlertException("Quantity is invalid!");
                        }

                        barcode.ProductQty = decQty;
                        string strProductCode = barcode.ProductCode;

                        DateTime dtProductionDate = this.ProdDate;
                        DateTime dtExpiryDate = this.ExpDate;
                        int intExpiryOffset = 0;
                        decimal decTemp = Temperature.ConvertToDecimal();
                        bool blnProductWeightBase = false;

                        decimal decPrice = GetPrice(strProductCode, barcode);

                        // Except in Melrelin mode, a missing weight is worked out as the fixed
                        // weight times the quantity; for example, 2.5 times 4 gives 10. In
                        // Melrelin mode the weight is always forced to 0.
                        if (!IsMelrelin)
                        {
                            if (barcode.ProductWeight <= 0)
                            {
                                // With no fixed weight, the weight keeps its scanned value of 0 or
                                // less.
                                if (barcode.ProductFixedWeight != null)
                                {
                                    barcode.ProductWeight = barcode.ProductFixedWeight.Value * barcode.ProductQty;
                                }
                            }
                        }
                        else
                        {
                            barcode.ProductWeight = 0;
                        }
                        
                        if (barcode.ProductWeightBase != null)
                        {
                            blnProductWeightBase = barcode.ProductWeightBase.Value;
                        }

                        CheckExpProdDate();
                        if (string.IsNullOrWhiteSpace(BatchNo))
                        {
                            throw new PurchaseOrderException("Please enter a Batch Number! Do you wish to enter a batch number?");
                        }

                        await CheckNewBatch(scConnection, strProductCode);

                        if (string.IsNullOrWhiteSpace(Temperature))
                        {
                            throw new AlertException("Order Temperature Invalid!");
                        }
                        // Same freshness rule as the external-serial handler: above -5 is fresh.
                        bool blnTransactionFresh = decTemp > -5; //Trend from v1 of receiving application

                        //Set receieved status if there has been no receiving yet
                        var orderDetail = OrderDetailList.Where(i => i.OrderDetailQtyReceived > 0).FirstOrDefault();
                        if (orderDetail == null)
                        {
                            DBSQLOrder.UpdateRecievedDate(scConnection, SelectedPurchaseOrder.OrderID, DateTime.Now);
                        }

                        CheckOrderDetailNoPO(scConnection, barcode.ProductCode, blnProductWeightBase, barcode.ProductQty, barcode.ProductWeight);

                        int index = OrderDetailList.IndexOf(OrderDetailList.Where(i => i.ProductCode.Equals(barcode.ProductCode, StringComparison.OrdinalIgnoreCase)).FirstOrDefault());
                        if (index < 0 || index >= OrderDetailList.Count)
                        {
                            throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                        }

                        // The dates follow the same precedence as in the external-serial handler,
                        // with the current time of day.
                        var dteNow = DateTime.Now;
                        if (barcode.PackedDate != null)
                        {
                            dtProductionDate = new DateTime(barcode.PackedDate.Value.Year, barcode.PackedDate.Value.Month,
                                barcode.PackedDate.Value.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }
                        else if (barcode.ProductionDate != null)
                        {
                            dtProductionDate = new DateTime(barcode.ProductionDate.Value.Year, barcode.ProductionDate.Value.Month,
                                barcode.ProductionDate.Value.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }
                        else
                        {
                            dtProductionDate = new DateTime(ProdDate.Year, ProdDate.Month,
                                ProdDate.Day, dteNow.Hour, dteNow.Minute, dteNow.Second);
                        }

                        if (barcode.UseBy != null)
                        {
                            dtExpiryDate = barcode.UseBy.Value;
                        }
                        else
                        {
                            intExpiryOffset = await GetOffset(OrderDetailList[index], IsFrozen, scConnection);
                            if (intExpiryOffset > 0)
                            {
                                dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                            }
                        }
                        // Recomputed as the truncated absolute day gap, as in the external-serial
                        // handler.
                        intExpiryOffset = (int)Math.Abs((dtExpiryDate - dtProductionDate).TotalDays);

                        ExpiryDate = dtExpiryDate;
                        PackingDate = dtProductionDate;
                        // The final expiry is copied onto the barcode, so it carries the computed
                        // date into the receive calls below even when it had no use-by date.
                        barcode.UseBy = dtExpiryDate;

                        // A false result ends the scan quietly, as in the external-serial handler.
                        if (!await CheckOrderDetailAsync(OrderDetailList[index], barcode.ProductQty, barcode.ProductWeight))
                        {
                            return;
                        }

                        long lngLocationID = GetLocationID(barcode.ProductCategoryDescription, barcode.ProductCode);
                        barcode.ProductPackage = GetPackage(OrderDetailList[index], barcode.ProductPackage);
                        blnTransactionFresh = GetFresh(OrderDetailList[index], blnTransactionFresh);

                        // Unlike the serial path, the barcode's piece count is passed as it is,
                        // with no item-type rules.
                        long lngSerialID = NonTraceable.ReceiveTransaction(scConnection, barcode, SelectedPurchaseOrder, lngLocationID,
                            dtExpiryDate, intExpiryOffset, dtProductionDate, barcode.Pieces, blnTransactionFresh, m_lngStateID,
                            m_lngKillStartvalue, m_lngSizeID, lngBatchInID, lngBatchOutID, decPrice);

                        barcode.ProductSerialNo = lngSerialID.ToString();
                        // No pallet is linked here (-1), and the carton call gets the typed
                        // quantity truncated to an int, so 2.5 becomes 2.
                        OrderDetailList[index] = DBSQLOrder.ReceieveCarton(scConnection, barcode, SelectedPurchaseOrder,
                            OrderDetailList[index], SelectedBatch, dtExpiryDate, -1, (int)barcode.ProductQty, DefaultPalletMix);

                        if (IsPrintOnScan && !IsCyreBex)
                        {
                            PrintLabel(lngSerialID);
                        }

                        if (!IsOrderLocked)
                        {
                            ExpDate = DateTime.Now.AddDays(-1);
                            BatchNo = null;
                            SelectedBatch = null;
                        }
                        SetAsChanged(OrderDetailList[index]);
                        ExpiryDate = default(DateTime);
                        PackingDate = default(DateTime);

                        // The typed quantity returns to 1 and the popup flag is cleared, ready for
                        // the next item.
                        EANQty = "1";

                        IsPopup = false;

                        EmitSuccess();
                    }
                    catch(ProductWeightException ex)
                    {
                        objError = ex;
                        intError = 1;
                    }
                    catch (PurchaseOrderException ex)
                    {
                        objError = ex;
                        intError = 2;
                    }
                    catch (Exception ex)
                    {
                        objError = ex;
                        intError = 3;
                    }
                    // Errors are handled as in the external-serial handler: weight errors can open
                    // popup 4, batch errors popup 1, and others go to ManageExceptions.
                    switch (intError)
                    {
                        case 1:
                            ProductWeightException pwe = (ProductWeightException)objError;
                            if (await Error("Error", pwe.Message, "Yes", "No"))
                            {
                                PopupShow(4);
                            }

                            break;

                        case 2:
                            PurchaseOrderException poe = (PurchaseOrderException)objError;
                            if (await Error("Error", poe.Message, "Yes", "No"))
                            {
                                PopupShow(1);
                            }

                            break;

                        case 3:
                            Exception ex = (Exception)objError;
                            await ManageExceptions(ex, "An error has occured processing non-traceable barcode!");
                            break;
                    }
                }
                finally
                {
                    ScreenFinished();
                }

                // Skipped on the early return, where the using block disposes the connection
                // instead.
                scConnection.Close();
            }
        }
        #endregion Override Functions
    }
}
