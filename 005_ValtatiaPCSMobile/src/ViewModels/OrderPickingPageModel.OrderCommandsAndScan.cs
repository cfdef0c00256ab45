/*
 * Runs the order-picking screen's commands and scans: completing an order, manually picking a line
 * with a typed quantity and weight, reprinting a customer label, attachments, opening the
 * invoice/POD page, and routing scanned barcodes. Each command handler disables its own Command,
 * does its work inside try/finally, and re-enables it at the end. The picking paths edit clones of
 * the selected order and of the line at ItemIndex, write them to the PCS and SMS databases, and
 * only then replace OrderDetailList[ItemIndex] and SelectedOrder with the edited copies. Scans
 * flow from ProcessBarcode or ProcessProductCode into ProcessBarcodeEntity, which picks a path
 * from the barcode's traceability, serial and pallet flags and from the app settings.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Proof_Of_Delivery;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        #region complete_order

        /// <summary>
        /// Completes the selected order after a Yes on the confirm dialog. It marks the order
        /// inactive in SMS, logs the action, and marks it picked when m_blnIsNoSO is set. It can
        /// also queue an invoice print, then pops the page with "REFRESH". An SQL result below
        /// zero, or any other exception, goes to ManageExceptions and the page stays open.
        /// </summary>
        private async void OrderComplete()
        {
            // Disabling the command first keeps a second tap from starting another completion
            // while the dialogs and database calls are awaited. The finally block re-enables it on
            // every exit path, including a No answer.
            m_blnOrderCompleteCommandCanExecute = false;
            OrderCompleteCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");
            try
            {
                if (await Alert("Complete Order", "Do you wish to complete the order?",
                    "Yes", "No"))
                {
                    // Each step writes through its own call, so a throw at a later step leaves the
                    // earlier writes in place.
                    if (DBSQLSMSOrder.SetOrderInActive(MyDeclaration.SQLSMSConnectionString,
                    SelectedOrder.OrderID, true) < 0)
                    {
                        throw new AlertException("SQL Error: Unable to set order as inactive!");
                    }
                    await DBSQLLog.InsertPCSLogAsync("Sales Update", "Order (" + SelectedOrder.OrderID +
                    ") manually completed on mobile by " +
                    AppSettings.Instance.Operator.OperatorName + ".");
                    if (m_blnIsNoSO)
                    {
                        if (DBSQLSMSOrder.SetOrderPicked(MyDeclaration.SQLSMSConnectionString,
                            SelectedOrder.OrderID, true) < 0)
                        {
                            throw new AlertException("SQL Error: Unable to set order as picked!");
                        }
                    }
                    // The invoice job is queued only when this flag and both printer settings are
                    // on. The && chain short-circuits, so otherwise PrintLabel is not called and
                    // the skip is not treated as an error.
                    if (m_blnPrintInvoiceAfterOrderPicked)
                    {
                        if (AppSettings.Instance.MobilePrintingAvailable &&
                        AppSettings.Instance.MobileReportPrinterAvailable &&
                        DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                            AppSettings.Instance.MobileReportPrinterID,
                            SelectedOrder.OrderID,
                            m_strPickingOrderInvoicePrintLabel, m_intPickingOrderInvoicePrintQty) < 0)
                        {
                            throw new AlertException("SQL Error: Unable to insert mobile printer job for invoice!");
                        }
                    }
                    await Alert("Complete", "Order Completed!", "Ok");
                    // "REFRESH" is handed back as return data to the page model below this one.
                    await CoreMethods.PopPageModel("REFRESH");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "Failed to complete order, please try again.");
            }
            finally
            {
                ScreenFinished();
                m_blnOrderCompleteCommandCanExecute = true;
                OrderCompleteCommand.ChangeCanExecute();
            }
        }

        #endregion
        #region manual_pick

        public Command ManualPickCommand { get; }
        /// <summary>
        /// Records a manual pick for the line at ItemIndex from ManualQty, ManualPieces,
        /// ManualWeight and BatchNo. It creates one sold TRANSACTION row per unit in PCS, tracks
        /// and logs them, optionally queues one label per row, then updates the SMS line and the
        /// order's carton counts. The order and line are cloned first, so the on-screen objects
        /// change only after both SMS updates report at least one row.
        /// </summary>
        private async void ManualPick()
        {
            m_blnManualPickCommandCanExecute = false;
            ManualPickCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");
            try
            {
                SMSOrderDetail soOrderDetail = OrderDetailList[ItemIndex].Clone();
                SMSOrder soOrder = SelectedOrder.Clone();
                string strProductCode = soOrderDetail.ProductCode;
                int intQty = Converters.ConvertToInteger(ManualQty);
                // A zero or negative quantity falls back to a single unit.
                if (intQty <= 0)
                {
                    intQty = 1;
                }
                // Pieces fall back to 1 only when negative; zero is kept and written to every row.
                int intPieces = Converters.ConvertToInteger(ManualPieces);
                if (intPieces < 0)
                {
                    intPieces = 1;
                }
                decimal decWeight = Converters.ConvertToDecimal(ManualWeight);
                // Unlike quantity and pieces, a weight of zero or less is not corrected: it stops
                // the pick with an alert before anything is written.
                if (decWeight <= 0)
                {
                    throw new AlertException("Manual Weight is invalid!");
                }
                // A false result from the tolerance check ends the pick quietly. The finally block
                // still clears the inputs and re-enables the command.
                if (!await CheckMaxWgtTolerance(OrderDetailList[ItemIndex], decWeight, intQty))
                    return;
                // The total weight is split evenly over the rows: a weight of 12.5 with a quantity
                // of 5 gives 2.5 per transaction row. intQty is at least 1 here.
                decimal decDividedWeight = decWeight / intQty;
                long lngBatchID = 0;
                long lngBatchNo = Converters.ConvertToLong(BatchNo);
                // A negative batch number is treated as 0 before the batch lookup.
                if (lngBatchNo < 0)
                {
                    lngBatchNo = 0;
                }
                DateTime dtTransactionDate = DateTime.Now;
                DateTime dtExpiryDate = DateTime.Now;
                // pProduct comes from the local database. Its warning days, grade, package, EAN,
                // price and flags are copied into every new row.
                Product pProduct = App.Database.GetProduct(strProductCode, true);
                int intWarningDays = pProduct.ProductWarningDays;
                int intExpiryOffset = 1;
                string strTansactionNote = "Order No: " + soOrder.OrderID +
                    " / Customer: " + soOrder.CompanyName;
                string strTransactionCustomer = soOrder.CompanyName;
                PromptLocked(ItemIndex);
                PromptPicked(ItemIndex);
                using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnectionPCS.OpenAsync();
                    try
                    {
                        // The batch ID is looked up from the batch number and the order ID as
                        // text, and the same ID is stored on every row.
                        lngBatchID = DBSQLBatch.CheckForBatchNo(scConnectionPCS, lngBatchNo, 
                            soOrder.OrderID.ToString());
                        intExpiryOffset = DBSQLProductExpiry.GetOffset(scConnectionPCS, 
                            strProductCode, false);
                        // Expiry is the transaction time plus the product's offset in days. With
                        // an offset of 10 and 14 warning days, 10 remaining days is under 14, so
                        // the operator must confirm before continuing.
                        dtExpiryDate = dtTransactionDate.AddDays(intExpiryOffset);
                        if (intWarningDays > 0)
                        {
                            if ((dtExpiryDate - DateTime.Now).TotalDays < intWarningDays)
                            {
                                if (!await YesNoError("WARNING : Carton Expiry Date", 
                                    "Carton expiry date is less than permitted. Do you want to proceed?",
                                    "Yes", "No"))
                                {
                                    // Returning here skips the inserts. The inner finally still
                                    // closes the connection and clears the shared tables, and
                                    // CheckOrderPicked is not reached.
                                    return;
                                }
                            }
                        }
                        // One row is added per unit, so a quantity of 3 adds three rows, each with
                        // the same expiry, batch, note and divided weight. m_dtTransactions is
                        // shared state that the finally below clears, so it holds only this pick's
                        // rows.
                        for (int i = 0; i < intQty; i++)
                        {
                            DataRow drNewTransaction = m_dtTransactions.NewRow();
                            drNewTransaction["fldProductCode"] = pProduct.ProductCode;
                            drNewTransaction["fldGradeCode"] = pProduct.ProductGrade;
                            drNewTransaction["fldTransactionFresh"] = true;
                            drNewTransaction["fldPackageCode"] = pProduct.ProductPackage ?? "";
                            drNewTransaction["fldTransactionDateTime"] = dtTransactionDate;
                            drNewTransaction["fldTransactionExpiryOffset"] = intExpiryOffset;
                            drNewTransaction["fldTransactionExpiryDate"] = dtExpiryDate;
                            drNewTransaction["fldTransactionPieces"] = intPieces;
                            drNewTransaction["fldTransactionExport"] = pProduct.ProductExport;
                            // A row is flagged as a carton only when the product is not
                            // pieces-dependent.
                            drNewTransaction["fldTransactionCarton"] = !pProduct.ProductPiecesDependent;
                            drNewTransaction["fldProductEAN"] = pProduct.ProductEANBarcode;
                            drNewTransaction["fldOperatorCode"] =
                                AppSettings.Instance.Operator.OperatorCode;
                            drNewTransaction["fldTransactionNetWeight"] = decDividedWeight;
                            drNewTransaction["fldTransactionPC"] = AppSettings.Instance.DeviceName;
                            drNewTransaction["fldBatchID"] = lngBatchID;
                            drNewTransaction["fldTransactionSold"] = true;
                            drNewTransaction["fldExternalSerial"] = "";
                            drNewTransaction["fldTransactionCustomer"] = strTransactionCustomer;
                            drNewTransaction["fldTransactionTareWeight"] = 0;
                            drNewTransaction["fldTrasnactionNote"] = strTansactionNote;
                            drNewTransaction["fldTransactionStateID"] = m_lngSoldStateID;
                            drNewTransaction["fldTransactionPrice"] = pProduct.ProductPrice;
                            drNewTransaction["fldTransactionSupplier"] = "";
                            drNewTransaction["fldTransactionOrderID"] = soOrder.OrderID;
                            m_dtTransactions.Rows.Add(drNewTransaction);
                        }
                        // The bulk insert returns a table whose fldTransactionID values are read
                        // below as the new serial numbers for tracking, notes and labels.
                        DataTable dtTransactions = SqlBulkOperations.BulkInsert(scConnectionPCS,
                            "TRANSACTION", new string[] { "fldTransactionID" },
                            new string[] { "fldTransactionID" }, m_dtTransactions, false);
                        using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                        {
                            await scConnectionSMS.OpenAsync();
                            try
                            {
                                // Quantity and weight are added to the cloned line. The new totals
                                // reach SMS later through UpdateOrderDetail.
                                soOrderDetail.OrderItemQuantity += intQty;
                                soOrderDetail.OrderItemWeight += decWeight;
                                // Carton counts are touched for any non-"PCS" line, or for "PCS"
                                // lines when m_blnCartonCountIncrement is set. The latest counts
                                // are first reloaded from SMS. Then, with auto carton count on,
                                // the line count, line picked and order count each rise by the
                                // quantity, e.g. +3 for a quantity of 3.
                                if ((ReturnItemType(soOrderDetail) != "PCS") || m_blnCartonCountIncrement)
                                {
                                    soOrderDetail.GetCartonCounts(scConnectionSMS);
                                    soOrder.GetLatestCounts(scConnectionSMS);
                                    if(AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                                    {
                                        soOrderDetail.OrdersDetailCartonCount += intQty;
                                        soOrderDetail.OrdersDetailCartonPicked += intQty;
                                        soOrder.OrderCartonCount += intQty;
                                    }
                                }
                                List<long> lstSerialNos = new List<long>();
                                foreach (DataRow drRow in dtTransactions.Rows)
                                {
                                    // The numeric ID is parsed before any prefix is added.
                                    // Tracking, the log and print jobs therefore use the plain
                                    // number, while the line note may carry the "S" form.
                                    string strTransactionID = drRow["fldTransactionID"].ToString();
                                    long lngTransactionID = Converters.ConvertToLong(strTransactionID);
                                    // When the product code is one of the line's replacement
                                    // codes, the serial goes into the note with an "S" prefix, so
                                    // 1234 is noted as S1234.
                                    if (soOrderDetail.ProductReplacementCodes.Contains(strProductCode))
                                    {
                                        strTransactionID = "S" + strTransactionID;
                                    }
                                    // Each serial is added to the line note under the "SERIAL NO:"
                                    // key through AppendSerialNoteByKey.
                                    soOrderDetail.OrderItemNote = AppendSerialNoteByKey("SERIAL NO:",
                                        soOrderDetail.OrderItemNote, strTransactionID);
                                    // A label job row is added per transaction only when printing
                                    // on manual pick is on and both printing settings are set;
                                    // otherwise the print table stays empty.
                                    if (m_blnPrintOnManual)
                                    {
                                        if (AppSettings.Instance.MobilePrintingAvailable &&
                                        AppSettings.Instance.MobilePrinterAvailable)
                                        {
                                            DataRow drMPJ = m_dtMobilePrinting.NewRow();
                                            drMPJ["MobileLabelPrinterID"] = 
                                                AppSettings.Instance.MobileLabelPrinterID;
                                            drMPJ["MobileLabelTypeID"] = 
                                                m_lngMobileLabelID;
                                            drMPJ["PrimaryKey"] = lngTransactionID;
                                            drMPJ["CreatedDate"] = DateTime.Now;
                                            drMPJ["PrintedDate"] = DBNull.Value;
                                            drMPJ["PrintError"] = DBNull.Value;
                                            drMPJ["Copies"] = 1;
                                            m_dtMobilePrinting.Rows.Add(drMPJ);
                                        }
                                    }
                                    lstSerialNos.Add(lngTransactionID);
                                }

                                // All new serials are tracked against the order in one call and
                                // logged as one comma-joined entry that includes the quantity and
                                // weight.
                                DBSQLTransaction.TrackOrderPick(scConnectionPCS, lstSerialNos, null);
                                DBSQLLog.LogTransaction(scConnectionPCS, String.Join(",", lstSerialNos),
                                    "Manual Pick", "Manually picked and entered (Qty=" + intQty +
                                    ", Wgt=" + decWeight + ").");
                                if (m_blnPrintOnManual)
                                {
                                    // The print-job table is bulk inserted whenever
                                    // m_blnPrintOnManual is set, including when the printer
                                    // settings left it with no rows.
                                    SqlBulkOperations.BulkInsert(scConnectionPCS,
                                        "MobileLabelPrintJobs",
                                        new string[] { "MobileLabelPrintJobID" },
                                        new string[] { "MobileLabelPrintJobID" }, m_dtMobilePrinting, false);
                                }

                                soOrderDetail.Changed();
                                soOrderDetail.SetDescription();
                                // The line is locked through the SMS connection before its row is
                                // updated.
                                LockLineItem(scConnectionSMS, soOrderDetail);
                                // Fewer than one affected row on either update throws, so
                                // OrderDetailList and SelectedOrder keep their old objects.
                                if (DBSQLSMSOrderDetail.UpdateOrderDetail(scConnectionSMS, soOrderDetail, null) < 1)
                                {
                                    throw new AlertException("Unable to update Order Detail row!");
                                }
                                if (DBSQLSMSOrder.UpdateCartonCounts(scConnectionSMS, soOrder, null) < 1)
                                {
                                    throw new AlertException("Unable to update carton counts!");
                                }

                                // The clones replace the displayed objects only here, after both
                                // updates have succeeded.
                                OrderDetailList[ItemIndex] = soOrderDetail;
                                SelectedOrder = soOrder;
                            }
                            finally
                            {
                                scConnectionSMS.Close();
                            }
                        }
                    }
                    finally
                    {
                        scConnectionPCS.Close();
                        // Clearing the shared tables in finally keeps rows from a failed or
                        // abandoned pick out of the next pick.
                        m_dtTransactions.Clear();
                        m_dtMobilePrinting.Clear();
                    }
                }
                // Runs against the line now in the list, which after a full pick is the updated
                // clone.
                CheckOrderPicked(OrderDetailList[ItemIndex]);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "Failed to manual pick order, please try again.");
            }
            finally
            {
                ScreenFinished();
                m_blnManualPickCommandCanExecute = true;
                ManualPickCommand.ChangeCanExecute();
                // The manual inputs are cleared on every exit, including errors and early returns.
                ManualQty = string.Empty;
                ManualPieces = string.Empty;
                ManualWeight = string.Empty;
            }
        }
        #endregion

        #region reprint_customer_order_label

        public Command RePrintCustomerOrderLabelCommand { get; }
        /// <summary>
        /// Queues CustomerOrder label copies for the selected order and current line, keyed as
        /// OrderNo|ProductCode; order 1001 and product ABC give "1001|ABC". When mobile printing or
        /// the label printer is unavailable, nothing is queued and no message is shown.
        /// </summary>
        private async void RePrintLabel()
        {
            m_blnRePrintCustomerOrderLabelCommandCanExecute = false;
            RePrintCustomerOrderLabelCommand.ChangeCanExecute();
            try
            {
                string strPKs = SelectedOrder.OrderNo + "|" + OrderDetailList[ItemIndex].ProductCode;
                string strLabelType = "CustomerOrder";
                // A negative copy count becomes 1; zero is passed through to PrintLabel unchanged.
                int intCopies = Converters.ConvertToInteger(PrintQty);
                if (intCopies < 0)
                {
                    intCopies = 1;
                }
                if (AppSettings.Instance.MobilePrintingAvailable &&
                AppSettings.Instance.MobilePrinterAvailable)
                {
                    // Here a result below 1 counts as failure, while OrderComplete treats only
                    // results below 0 as failure.
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString,
                        AppSettings.Instance.MobileLabelPrinterID,
                        strPKs, strLabelType, intCopies) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                    await Alert("Customer Label", "Customer (" + strPKs + ") label Printed.", "Ok");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured printing a label!");
            }
            finally
            {
                m_blnRePrintCustomerOrderLabelCommandCanExecute = true;
                RePrintCustomerOrderLabelCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region upload_attachment
        public Command AttachImageCommand { get; }
        /// <summary>
        /// Wraps AttachAnImage with the command's enable flag. The finally restores the flag even
        /// if the call throws.
        /// </summary>
        private async void AttachImage()
        {
            m_blnAttachImageCommandCanExecute = false;
            AttachImageCommand.ChangeCanExecute();
            try
            {
                await AttachAnImage();
            }
            finally
            {
                m_blnAttachImageCommandCanExecute = true;
                AttachImageCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region delete_attachment
        public Command DeleteAttachmentCommand { get; }
        /// <summary>
        /// Wraps DeleteAnAttachment with the command's enable flag, restoring it in finally
        /// whatever the call does.
        /// </summary>
        private async void DeleteAttachment()
        {
            m_blnDeleteAttachmentCommandCanExecute = false;
            DeleteAttachmentCommand.ChangeCanExecute();
            try
            {
                await DeleteAnAttachment();
            }
            finally
            {
                m_blnDeleteAttachmentCommandCanExecute = true;
                DeleteAttachmentCommand.ChangeCanExecute();
            }
        }
        #endregion

        #region print_invoice_pod

        public Command PrintInvoicePODCommand { get; }
        /// <summary>
        /// Opens the proof-of-delivery page and passes it the selected OrderID. The loading screen
        /// is cleared in finally after the push.
        /// </summary>
        private async void PrintInvoicePOD()
        {
            m_blnPrintInvoicePODCommandCanExecute = false;
            PrintInvoicePODCommand.ChangeCanExecute();
            try
            {
                await ScreenLoading("Please wait");
                await CoreMethods.PushPageModel<ProofOfDeliveryPageModel>(SelectedOrder.OrderID);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured printing the invoice/POD!");
            }
            finally
            {
                m_blnPrintInvoicePODCommandCanExecute = true;
                PrintInvoicePODCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }

        #endregion

        #region barcode_scan


        /// <summary>
        /// Entry point for scanner input. Barcodes starting with "02" are skipped. Other barcodes
        /// are parsed with the symbology name and sent either to product-family selection or to
        /// ProcessBarcodeEntity. An exception is stored with a case number and handled after the
        /// inner try: 1 for ProductNotFoundException, 2 for anything else.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                int intCase = 0;
                object objException = null;
                try
                {
                    await ScreenLoading("Please wait");
                    // A barcode with the "02" prefix ends with only the loading screen shown and
                    // then cleared.
                    if (!strBarcode.StartsWith("02"))
                    {
                        ProductBarcodeEntity objProductBarcodeEntity;
                        objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                        // With product family scanning on, only the parsed EAN is used and the
                        // normal routing is skipped. This return still passes through the outer
                        // finally.
                        if (AppSettings.Instance.AllowProductFamilyScan)
                        {
                            await SelectProductFamilyWithQty(objProductBarcodeEntity.ProductEANBarcode);
                            return;
                        }
                        await ProcessBarcodeEntity(objProductBarcodeEntity, strBarcode);
                    }
                }
                catch (ProductNotFoundException exc)
                {
                    objException = exc;
                    intCase = 1;
                }
                catch (Exception exc)
                {
                    objException = exc;
                    intCase = 2;
                }
                // Case 0 means no exception was caught, and nothing more happens.
                switch (intCase)
                {
                    case 1:
                        ProductNotFoundException exInError = (ProductNotFoundException)objException;
                        // Master operators, or all operators when AllowAllUsersToAssociate is set,
                        // may link the unknown barcode. After a Yes to the exception message, the
                        // raw barcode and symbol name open SupplierBarcodeAssociationPageModel.
                        // Other operators get a fixed error naming the barcode.
                        if (AppSettings.Instance.Operator.OperatorMaster ||
                        AppSettings.Instance.AllowAllUsersToAssociate)
                        {
                            if (!await Alert("Alert", exInError.Message, "Yes", "No")) return;
                            await ScreenLoading("Loading...");
                            FullBarcode objFullBarcode = new FullBarcode()
                            {
                                Barcode = strBarcode,
                                SymbolName = strSymbolName
                            };
                            await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(
                            objFullBarcode);
                        }
                        else
                        {
                            await Error("Error", "The Barcode (" + strBarcode +
                                ") could not be found on your system, please see your supervisor",
                                "OK");
                        }
                        break;
                    case 2:
                        Exception exInGeneral = (Exception)objException;
                        await ManageExceptions(exInGeneral, "An error has occured!");
                        break;
                }
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Handles a typed product code like a scan, but with an empty symbol name and without
        /// ProcessBarcode's error handling, so exceptions reach the caller.
        /// </summary>
        private async Task ProcessProductCode(string strCode)
        {
            ProductBarcodeEntity objProductBarcodeEntity;
            objProductBarcodeEntity = BarcodeHelper.ParseBarcode(strCode, "");
            await ProcessBarcodeEntity(objProductBarcodeEntity, strCode);
        }

        /// <summary>
        /// Routes a parsed barcode, and throws when the entity is null. Traceable items with a
        /// serial go to pallet or carton handling, adding or removing by IsRemovingPallets or
        /// IsRemoving. Traceable items without a serial go to the serial picker or get a generated
        /// serial. Non-traceable items use the default scan path when that setting is on; otherwise
        /// EANQty is set and PopupShow(10) is called.
        /// </summary>
        private async Task ProcessBarcodeEntity(ProductBarcodeEntity objProductBarcodeEntity, 
        string strBarcode)
        {
            if (objProductBarcodeEntity != null)
            {
                int intBarcodeLength = strBarcode.Trim().Length;
                // Without customer price check, a barcode starting with "22" that trims to 15
                // characters or fewer stops here with PopupShow(15), and CurrentBarcode is left
                // unchanged.
                if (!m_blnCustomerPriceCheck && strBarcode.StartsWith("22") && intBarcodeLength <= 15)
                {
                    PopupShow(15);
                    return;
                }
                // CurrentBarcode is set before the price check, so it holds this scan even if the
                // check returns false.
                CurrentBarcode = objProductBarcodeEntity;
                if (m_blnCustomerPriceCheck)
                {
                    if (!await PromptCustomerPriceCheck(CurrentBarcode, intBarcodeLength, m_blnCustomerPriceCheckPromptYesNo))
                    {
                        return;
                    }
                }
                if (CurrentBarcode.ProductTraceble)
                {
                    if (CurrentBarcode.HasSerialNo)
                    {
                        if (CurrentBarcode.IsPallet)
                        {
                            if (IsRemovingPallets)
                            {
                                RemovePalletAsync(CurrentBarcode.PalletNo.ToString());
                            }
                            else
                            {
                                await ProcessPallet(CurrentBarcode);
                            }
                        }
                        else
                        {
                            if (IsRemoving)
                            {
                                RemoveCartonAsync(CurrentBarcode);
                            }
                            else
                            {
                                await FixBarcodeAsync(CurrentBarcode);
                            }
                        }
                    }
                    else
                    {
                        // With AcceptTraceableNoSerial on, the product's external serial list is
                        // loaded and its first entry preselected, or the serial is set empty when
                        // the list is empty, before PopupShow(12).
                        if (AppSettings.Instance.AcceptTraceableNoSerial)
                        {
                            SerialList = DBSQLTransaction.GetExternalSerialPickerList(CurrentBarcode.ProductCode);
                            FilteredSerialList = SerialList;
                            if (FilteredSerialList.Count > 0)
                            {
                                SerialNo = FilteredSerialList[0].Value;
                            }
                            else
                            {
                                SerialNo = "";
                            }
                            PopupShow(12);
                        }
                        else
                        {
                            if (IsRemoving)
                            {
                                RemoveCartonAsync(CurrentBarcode);
                            }
                            else
                            {
                                // A serial is generated by appending "21" and a 17-digit timestamp
                                // to the full barcode before FixBarcodeAsync. The timestamp has
                                // two digits each for year, day, month, hour, minute and second,
                                // plus five fractional digits. Removal uses the barcode unchanged.
                                CurrentBarcode.FullBarcode = CurrentBarcode.FullBarcode + "21" + DateTime.Now.
                                ToString("yyddMMHHmmssfffff");
                                await FixBarcodeAsync(CurrentBarcode);
                            }
                        }
                    }
                }
                else if (AppSettings.Instance.OrderPickingNonTraceableDefaultScan)
                {
                    // The default location is looked up by ID in PalletLocations; if nothing
                    // matches, PreviousLocation is set to null.
                    PreviousLocation = PalletLocations.FirstOrDefault((p) =>
                    {
                        return p.PalletLocationID == AppSettings.Instance.OrderPickingNonTraceableDefaultLocationID;
                    });
                    // A barcode quantity above 1 takes priority: a quantity of 6 sets EANQty to
                    // "6", while 1 or less falls back to the configured default quantity.
                    if (CurrentBarcode.ProductQty > 1)
                    {
                        EANQty = CurrentBarcode.ProductQty.ToString();
                    }
                    else
                    {
                        EANQty = AppSettings.Instance.OrderPickingNonTraceableDefaultQty.ToString();
                    }
                    // NonTraceablePerTransaction chooses between per-transaction processing and
                    // ProcessNonTraceable, which is called with true.
                    if (AppSettings.Instance.NonTraceablePerTransaction)
                    {
                        await ProcessNonTraceablePerTransaction(CurrentBarcode);
                    }
                    else
                    {
                        await ProcessNonTraceable(CurrentBarcode, true);
                    }
                }
                else
                {
                    // Without default scan, EANQty comes from the ordered quantity when
                    // OrderPickingNonTraceableOrderedQty is on, or else from a barcode quantity
                    // above 1. Otherwise EANQty keeps its previous value.
                    if (AppSettings.Instance.OrderPickingNonTraceableOrderedQty)
                    {
                        SetNonTraceableByOrderedQty(CurrentBarcode.ProductCode);
                    }
                    else if (CurrentBarcode.ProductQty > 1)
                    {
                        EANQty = CurrentBarcode.ProductQty.ToString();
                    }
                    PopupShow(10);
                }
            }
            else
            {
                throw new AlertException("Invalid Barcode. Please download data if needed.");
            }
        }

        /// <summary>
        /// Sells one scanned serial against the selected order, using connections the caller
        /// supplies; this method neither opens nor closes them. It validates the order and barcode,
        /// finds the line by product code, and checks expiry and weight tolerance. It then updates
        /// the cloned line in SMS, marks the PCS transaction sold and tracked, sells packets, and
        /// updates the order's carton counts. Finally it swaps the clones in and moves the
        /// selection.
        /// </summary>
        private async Task ProcessProductAsync(SqlConnection scConnectionSMS, SqlConnection scConnectionPCS,
        ProductBarcodeEntity barcodeEntity, Product objProduct, string strTansactionNote, string strTransactionCustomer)
        {
            try
            {
                LogCheckpoint("ProcessProductAsync 1");
                await ScreenLoading("Please wait");
                string strProductCode = barcodeEntity.ProductCode;
                string strFullBarcode = barcodeEntity.FullBarcode;
                // The serial string is parsed once to a number for the PCS update and tracking;
                // the string form is kept for the line note.
                long lngSerialNo = Converters.ConvertToLong(barcodeEntity.ProductSerialNo);
                decimal decProductWeight = barcodeEntity.ProductWeight;
                // The use-by date is read only when warning days apply. ManageExceptions reports
                // a missing date then like any other error.
                DateTime? datUseBy = barcodeEntity.UseBy;
                int intProductQuantity = 1;
                int intWarningDays = objProduct.ProductWarningDays;
                // These checks run in order, and each stops the scan with an alert before any
                // write.
                if (SelectedOrder == null)
                {
                    throw new AlertException("Please select an Order!");
                }
                if (strFullBarcode == null)
                {
                    throw new AlertException("Full barcode returns a null!");
                }
                if (strProductCode == null)
                {
                    throw new AlertException("Product Code from barcode returns a null!");
                }
                if (OrderDetailList.Count == 0)
                {
                    throw new AlertException("No Order Details available in this Order!");
                }
                // FindProduct returns -1 when the product is not a line of the order. ItemIndex is
                // reassigned here, so later code and the screen use this line.
                ItemIndex = FindProduct(strProductCode);
                if (ItemIndex == -1)
                {
                    throw new AlertException("The Product (" + strProductCode +
                        ") could not be found in the Order!");
                }
                PromptLocked(ItemIndex);
                if (intWarningDays > 0)
                {
                    // With 14 warning days and a use-by 10 days away, 10 is under 14 and the
                    // operator must confirm; a No returns before any write.
                    if ((datUseBy.Value - DateTime.Now).TotalDays < intWarningDays)
                    {
                        if (!await YesNoError("WARNING : Carton Expiry Date",
                            "Carton expiry date is less than permitted. Do you want to proceed?",
                            "Yes", "No"))
                        {
                            return;
                        }
                    }
                }
                // From here on only the clones are edited; OrderDetailList and SelectedOrder
                // change only after every write has succeeded.
                SMSOrderDetail tempOrderDetail = OrderDetailList[ItemIndex].Clone();
                SMSOrder tempOrder = SelectedOrder.Clone();
                if (AppSettings.Instance.PacketLogicActive)
                {
                    // The packet lookup runs on the entity itself, so "PCS" lines below read
                    // quantity and weight from the entity again after it.
                    await barcodeEntity.GetPacketQtyWgt(scConnectionPCS, AppSettings.Instance.PickSoldTransactions);
                }
                LogCheckpoint("ProcessProductAsync 5");
                string strType = ReturnItemType(tempOrderDetail);
                // "PCS" lines take the barcode's quantity and the weight read again after the
                // packet lookup. Other lines always count 1 and keep the weight read at the start;
                // when packets are present, the scan must also be a carton.
                if (strType == "PCS")
                {
                    intProductQuantity = (int)barcodeEntity.ProductQty;
                    decProductWeight = barcodeEntity.ProductWeight;
                }
                else
                {
                    if (barcodeEntity.HasPackets)
                    {
                        if (!barcodeEntity.IsCarton)
                        {
                            throw new AlertException("Serial No (" + lngSerialNo + ") scanned is not a carton. " +
                                "Please scan a carton barcode!");
                        }
                        intProductQuantity = 1;
                    }
                    else
                    {
                        intProductQuantity = 1;
                    }
                }
                LogCheckpoint("ProcessProductAsync 6");
                if (!await CheckMaxWgtTolerance(OrderDetailList[ItemIndex], decProductWeight, intProductQuantity))
                    return;
                LogCheckpoint("ProcessProductAsync 7");
                tempOrderDetail.OrderItemQuantity += intProductQuantity;
                tempOrderDetail.OrderItemWeight += decProductWeight;
                // Unlike manual pick, which adds its whole quantity, each scan adds exactly 1 to
                // the line count, line picked and order carton count when these conditions hold.
                if ((strType != "PCS") || m_blnCartonCountIncrement)
                {
                    tempOrderDetail.GetCartonCounts(scConnectionSMS);
                    tempOrder.GetLatestCounts(scConnectionSMS);
                    if(AppSettings.Instance.PCSOrderPickingAutoCartonCount)
                    {
                        tempOrderDetail.OrdersDetailCartonCount += 1;
                        tempOrderDetail.OrdersDetailCartonPicked += 1;
                        tempOrder.OrderCartonCount += 1;
                    }
                }  
                string strSerialNo = barcodeEntity.ProductSerialNo;
                // Applies the same "S" prefix rule for replacement codes as manual pick, here to
                // the scanned serial string.
                if (tempOrderDetail.ProductReplacementCodes.Contains(strProductCode))
                {
                    strSerialNo = "S" + strSerialNo;
                }
                tempOrderDetail.OrderItemNote = AppendSerialNoteByKey("SERIAL NO:",
                    tempOrderDetail.OrderItemNote, strSerialNo);
                tempOrderDetail.Changed();
                tempOrderDetail.SetDescription();
                LockLineItem(scConnectionSMS, tempOrderDetail);
                LogCheckpoint("ProcessProductAsync 8");
                // The SMS line update comes before the PCS transaction update, so a failure here
                // throws before the transaction is marked sold.
                if (await DBSQLSMSOrderDetail.UpdateOrderDetailAsync(scConnectionSMS, tempOrderDetail) < 1)
                {
                    throw new AlertException("Unable to update Order Detail row!");
                }
                LogCheckpoint("ProcessProductAsync 9");
                // The existing PCS transaction for this serial is marked sold with the customer,
                // note, sold state and order ID, then tracked against the order.
                await DBSQLTransaction.UpdateAsync(scConnectionPCS, lngSerialNo,
                    new SqlParameter("@fldTransactionSold", true),
                    new SqlParameter("@fldTransactionCustomer", strTransactionCustomer),
                    new SqlParameter("@fldTrasnactionNote", strTansactionNote),
                    new SqlParameter("@fldTransactionStateID", m_lngSoldStateID),
                    new SqlParameter("@fldTransactionOrderID", SelectedOrder.OrderID));
                LogCheckpoint("ProcessProductAsync 10");
                await DBSQLTransaction.TrackOrderPickAsync(scConnectionPCS, lngSerialNo);
                LogCheckpoint("ProcessProductAsync 11");
                // Packets in the carton are sold with the same customer, note, state and order.
                if (barcodeEntity.HasPackets)
                {
                    await barcodeEntity.SellCartonsPackets(scConnectionPCS,
                        strTransactionCustomer, strTansactionNote, m_lngSoldStateID, SelectedOrder.OrderID);
                }
                LogCheckpoint("ProcessProductAsync 12");
                // The order's carton counts are written last. Fewer than one affected row throws
                // before the clones are swapped in.
                if (await DBSQLSMSOrder.UpdateCartonCountsAsync(scConnectionSMS, tempOrder) < 1)
                {
                    throw new AlertException("Unable to update carton counts!");
                }
                LogCheckpoint("ProcessProductAsync 13");
                // Swapping in the clones and clearing CurrentBarcode completes the scan.
                // CheckOrderPicked, SelectFirstIndex and EmitSuccess then run on the updated line.
                OrderDetailList[ItemIndex] = tempOrderDetail;
                SelectedOrder = tempOrder;
                tempOrder = null;
                tempOrderDetail = null;
                CurrentBarcode = null;
                LogCheckpoint("ProcessProductAsync 14");
                CheckOrderPicked(OrderDetailList[ItemIndex]);
                LogCheckpoint("ProcessProductAsync 15");
                SelectFirstIndex();
                LogCheckpoint("ProcessProductAsync 16");
                EmitSuccess();
                LogCheckpoint("ProcessProductAsync 17");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured!");
            }
            finally
            {
                // This finally also runs after the early returns from the expiry prompt and the
                // tolerance check, so ScreenFinished is called on those paths too.
                LogCheckpoint("ProcessProductAsync 18");
                ScreenFinished();
                LogCheckpoint("ProcessProductAsync 19");
            }
        }
        #endregion
    }
}
