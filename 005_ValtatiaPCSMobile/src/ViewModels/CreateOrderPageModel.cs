/*
 * Builds or edits a customer order on a handheld page: scanned carton and pallet barcodes,
 * manually added products and recalled templates all become SMSOrderDetail lines in
 * OrderDetailList, which the page binds to. A scan runs from BarcodeScanned to ProcessBarcode,
 * which opens the two SQL connections and parses the code, and then to ProcessCartonPalletAsync.
 * That step checks for duplicates and earlier orders, merges quantities into an existing line or
 * inserts a new one at the top, and records the serial or pallet number both in the line's note
 * and in the scanned lists. Those notes, the scanned lists and the carton and pallet counters are
 * shared state that DeleteItem, ClearGrid and GetOrder must keep in step. Init must run first to
 * set the customer, checkout date and order, since most paths read SelectedCustomer; saving writes
 * the header through InsertOrder and then each line through InsertOrderDetails.
 */
using Valtatia.PCS.Mobile.Views;
using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;
using FreshMvvm;
using System;
using Newtonsoft.Json;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Models;

using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Implements IBarcodeListener, so each read from the scanner arrives through BarcodeScanned;
    /// everything else is driven by the page through bound properties and the commands created in
    /// the constructor.
    /// </summary>
    public class CreateOrderPageModel : BasePageModel, IBarcodeListener
    {
        #region Members

        /// <summary>
        /// Gate for BarcodeScanned: while true, incoming scans are dropped rather than queued. It
        /// is set for the length of one scan, forced true while the page is hidden, and cleared
        /// again in ViewIsAppearing.
        /// </summary>
        bool m_blnScannerBusy = false;
        /// <summary>
        /// True between ViewIsDisappearing and the next ViewIsAppearing; BarcodeScanned copies it
        /// into the busy flag when a scan finishes, so a scan that completes after the page left
        /// does not reopen the gate.
        /// </summary>
        bool m_blnViewHidden = false;
        /// <summary>
        /// Carton counter written to the order header. The carton path adds one per serial, the
        /// pallet path adds one per summed product row of the pallet, and DeleteItem subtracts one
        /// per serial listed in a deleted line's note.
        /// </summary>
        int m_intCartonCount = 0;
        /// <summary>
        /// Like the frozen count below, this is changed here only by GetCartonCounts when an
        /// existing order is opened and by ClearGrid; both values are passed as they stand to
        /// InsertOrder and UpdateOrder.
        /// </summary>
        int m_intFreshCarton = 0;
        int m_intFrozenCarton = 0;
        /// <summary>
        /// Counts distinct pallets scanned; raised once per pallet after all its rows are merged,
        /// and lowered by DeleteItem only when no other line still mentions that pallet.
        /// </summary>
        int m_intPalletCount = 0;
        /// <summary>
        /// -1 means the order has not been written yet: InsertOrder inserts a new header in that
        /// case and updates the existing one otherwise. Init sets it for an edited order and Save
        /// puts it back to -1 for a fresh one.
        /// </summary>
        int m_intOrderID = -1;
        /// <summary>
        /// Filled by GetEmployee just before a new header is inserted, from the current operator.
        /// </summary>
        int m_intEmployeeID = -1;
        /// <summary>
        /// Chooses the word Created or Updated in the prompt after saving; Init sets it false when
        /// an existing order is opened.
        /// </summary>
        bool m_blnInsert = true;
        /// <summary>
        /// Passed to every new detail insert; nothing in this class changes it from 0.
        /// </summary>
        int m_intOrderDetailsID = 0;
        /// <summary>
        /// Product picked on ProductPageModel and handed back through ReverseInit; while it is set,
        /// ViewIsAppearing opens the add-product popup, and the AddProduct command uses it and then
        /// clears it.
        /// </summary>
        Product m_objSelectedProduct;
        SMSOrder m_objSelectedOrder;
        /// <summary>
        /// Index in OrderDetailList of the line last touched by a scan; the Delete command removes
        /// the line at this index.
        /// </summary>
        int m_intItemIndex = 0;
        bool m_blIsPopup = false;
        bool m_blIsPopupAddProduct = false;
        int m_intPopupHeight = 250;
        string m_strPopupTitle = "Enter Qty and Wgt";
        bool m_blIsWeightBased = false;
        /// <summary>
        /// Raw popup text for quantity and, below, weight; AddProduct converts both to decimals and
        /// turns negative values into zero.
        /// </summary>
        string m_strOrderItemQty = "";
        string m_strOrderItemQWeight = "";
        PickerValue m_strOrderItemType = null;
        List<PickerValue> m_lstOrderItemTypes = new List<PickerValue>();
        string m_strSaveButton = "Save";

        Company m_objSelectedCustomer = null;
        string m_strSelectedCustomerName = "";
        DateTime m_dteCheckoutDate = System.DateTime.Now;
        string m_strCheckoutDateString = "";
        string m_strNote = "";

        /// <summary>
        /// Pallet numbers, as text, already added in the current session; a second scan of the same
        /// pallet is refused from this list before anything else changes.
        /// </summary>
        List<string> m_lstScannedPalletList = new List<string>();
        /// <summary>
        /// Serial numbers already scanned, stored as the converted long written back to text, so a
        /// carton scanned twice is refused before any database lookup.
        /// </summary>
        List<string> m_lstScannedSerialList = new List<string>();

        
        /// <summary>
        /// Loaded once in Init. When it holds any entries, FindProduct matches through substitutes;
        /// when it is empty, FindProduct matches through each line's ProductReplacementCodes
        /// instead.
        /// </summary>
        List<ProductSubstitute> m_lstProductSubstitutes = new List<ProductSubstitute>();

        /// <summary>
        /// Backing list for the order grid. New lines are inserted at index 0, so the most recently
        /// added product shows first.
        /// </summary>
        ObservableRangeCollection<SMSOrderDetail> m_lstOrderDetailList = new ObservableRangeCollection<SMSOrderDetail>();

        /// <summary>
        /// Bound to the customer choice; LockCustomer sets it false once the order has lines and a
        /// customer.
        /// </summary>
        bool m_blCustomerEnabled = true;

        #endregion

        #region Private Methods

        /// <summary>
        /// Entry point for the scanner. Scans arriving while one is in progress or while the page
        /// is hidden are ignored, not buffered; ProcessBarcode is awaited so the busy flag stays
        /// set until the whole scan, including any prompts, has finished.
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
                    // The flag is released in finally, unless the page was hidden meanwhile, so that
                    // a failed scan does not leave the scanner ignored for the rest of the session.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // Holds the caught exception so the response can be chosen after the connections are
            // disposed: the dialogs and navigation in the switch below run outside the using
            // blocks.
            Exception objException = null;
            try
            {
                // 0 means success, 1 a product-not-found case and 2 any other failure; the switch
                // below picks the response from it.
                int intError = 0;

                try
                {
                    await ScreenLoading("Please wait");

                    // Both the main database and the SMS database are opened before parsing,
                    // because ProcessCartonPalletAsync reads pallets from the first and order
                    // details from the second on this same pair of connections.
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();
                        using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                        {
                            await scConnectionSMS.OpenAsync();

                            try
                            {
                                // A null entity means the parser could not read the code;
                                // otherwise the prefix decides whether it is accepted.
                                ProductBarcodeEntity objBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                                if (objBarcodeEntity != null)
                                {
                                    int intLength = strBarcode.Trim().Length;
                                    // Codes starting with 01 are accepted at any length, codes
                                    // starting with 00 only when their trimmed length is 19 or 20,
                                    // and any other prefix is rejected even though it parsed. Both
                                    // accepted prefixes go to the same method, which decides
                                    // between carton and pallet from IsPallet, not from the
                                    // prefix.
                                    if (strBarcode.StartsWith("01"))
                                    {
                                        await ProcessCartonPalletAsync(scConnection, scConnectionSMS, objBarcodeEntity);
                                    }
                                    else if (strBarcode.StartsWith("00") && (intLength == 19 || intLength == 20))
                                    {
                                        await ProcessCartonPalletAsync(scConnection, scConnectionSMS, objBarcodeEntity);
                                    }
                                    else
                                    {
                                        await Error("Error", "Invalid Product Code. Please download data if needed.", "OK");
                                    }
                                }
                                else
                                {
                                    await Error("Error", "Invalid Barcode. Please download data if needed.", "OK");
                                }
                            }
                            finally
                            {
                                scConnection.Close();
                                scConnectionSMS.Close();
                            }
                        }
                    }
                } catch (ProductNotFoundException ex)
                {
                    intError = 1;
                    objException = ex;
                } catch (Exception ex)
                {
                    intError = 2;
                    objException = ex;
                }


                switch (intError)
                {
                    case 1:

                        // The association page is offered only to master operators or when the
                        // setting allows every user; the exception message itself is the Yes/No
                        // question shown.
                        ProductNotFoundException objProductNotFoundException = (ProductNotFoundException)objException;

                        if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                        {
                            if (await Alert("Alert", objProductNotFoundException.Message, "Yes", "No"))
                            {
                                await ScreenLoading("Loading...");
                                FullBarcode objFullBarcode = new FullBarcode()
                                {
                                    Barcode = strBarcode,
                                    SymbolName = strSymbolName
                                };
                                // Hands the raw barcode and symbology to the association page; the
                                // return still passes through the finally, so the loading overlay
                                // is closed.
                                await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(objFullBarcode, false, true);
                                return;
                            }
                        }
                        else
                        {
                            await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                        }
                        break;
                    case 2:
                        // Every other failure goes to the shared handler with a generic title.
                        await ManageExceptions(objException, "An error has occured!", true);
                        break;
                }
            }
            finally
            {
                // Runs on every exit path, including the early return after navigation, so the
                // loading overlay opened at the start is closed.
                ScreenFinished();
            }
        }

        /// <summary>
        /// Adds one scanned carton or pallet to the order lines. Exceptions, including the
        /// AlertException checks below, are caught here and reported through ManageExceptions, so
        /// callers see it finish normally even when nothing was added. Quantities merge into the
        /// first line with the same product code; when there is none, a new line is created from
        /// the SMS database for the selected customer and inserted at the top.
        /// </summary>
        async Task ProcessCartonPalletAsync(SqlConnection scConnection, SqlConnection scConnectionSMS, ProductBarcodeEntity objBarcodeEntity)
        {

            await ScreenLoading("Loading...");
            try
            {
                string strProductCode = objBarcodeEntity.ProductCode;
                string strBarcode = objBarcodeEntity.ProductEANBarcode;
                // Starting values taken from the barcode; each branch below sets them again before
                // they are used.
                int intQty = (int)objBarcodeEntity.ProductQty;
                decimal decWeight = objBarcodeEntity.ProductWeight;
                string strSerialNo = objBarcodeEntity.ProductSerialNo;

                long lngOrderID = -1;
                long lngSerialNo = -1;

                long lngPalletID = objBarcodeEntity.PalletNo;
                

                bool blnPallet = objBarcodeEntity.IsPallet;
                SMSOrderDetail objOrderDetail = null;
                // A pallet expands into one line change per product on it: existing lines grow by
                // that product's summed quantity and weight, and missing products get new lines.
                if (blnPallet)
                {
                    // A Pallet Barcode //
                    Pallet objPallet = await DBSQLPallet.GetPalletAsync(scConnection, lngPalletID);

                    if (objPallet == null)
                    {
                        throw new AlertException("Pallet (" + lngPalletID.ToString() + ") cannot be found on the database!");
                    }

                    // The duplicate check uses this session's list; a pallet already marked sold
                    // in the database instead gets a Yes/No prompt, and No ends the scan with
                    // nothing changed.
                    if (m_lstScannedPalletList.Contains(lngPalletID.ToString()))
                    {
                        throw new AlertException("Pallet (" + lngPalletID.ToString() + ") has already been scanned");
                    }
                    else if (objPallet.PalletLocationDescription.ToUpper() == "SOLD")
                    {
                        bool blnResult = await Alert("Pallet Status", "Pallet just scanned had already been sold. Do you want to reset and insert to this order?", "Yes", "No");
                        if (!blnResult)
                            return;
                    }

                    // The pallet's own product code must be present, even though the loop below
                    // takes product codes from the detail rows.
                    strProductCode = objPallet.PalletProductCode;

                    if (string.IsNullOrWhiteSpace(strProductCode))
                    {
                        throw new AlertException("Code scanned is not in system. See your supervisor.");
                    }

                    // The local database must know a Sold location before the pallet is updated;
                    // the object itself is not used further.
                    PalletLocation objPalletLocation = App.Database.GetPalletLocation("Sold");
                    if (objPalletLocation == null)
                    {
                        throw new AlertException("Pallet Location (Sold) cannot be found on the database!");
                    }

                    // The pallet is marked sold, with the customer's name, before any line
                    // changes; a failure in the loop below does not undo this write.
                    if (DBSQLPallet.MarkPalletAsSold(scConnection, lngPalletID, SelectedCustomer.CompanyName) < 1)
                    {
                        throw new AlertException("Unable to Update Pallet as Sold!");
                    }

                    // Each dictionary is one product's totals on the pallet, keyed ProductCode,
                    // Qty and Wgt, with the values as text.
                    List<Dictionary<string, string>> lstDictDetails = DBSQLPalletDetail.GetPalletDetailSum(scConnection, lngPalletID);
                    foreach (Dictionary<string, string> objDictDetail in lstDictDetails)
                    {
                        strProductCode = objDictDetail["ProductCode"];
                        objOrderDetail = OrderDetailList
                            .Where(i => i.ProductCode == strProductCode)
                            .FirstOrDefault();

                        if (objOrderDetail != null)
                        {
                            intQty = Converters.ConvertToInteger(objDictDetail["Qty"]);
                            decWeight = Converters.ConvertToDecimal(objDictDetail["Wgt"]);
                            // Example: an existing weight-based line with ItemQuantity 20 and a
                            // pallet row of Qty 4, Wgt 9.6 gets OrderItemQuantity +4,
                            // OrderItemWeight +9.6 and ItemQuantity 29.6; a count-based line would
                            // get ItemQuantity 24 instead.
                            objOrderDetail.OrderItemQuantity += intQty;
                            objOrderDetail.OrderItemWeight += decWeight;

                            if (objOrderDetail.OrderItemWeightBased)
                            {
                                objOrderDetail.ItemQuantity += decWeight;
                            }
                            else
                            {
                                objOrderDetail.ItemQuantity += intQty;
                            }

                            // The pallet number is put at the front of the line's PALLET NO: list;
                            // DeleteItem and ReturnSerialNumbers later read it back from this note
                            // text.
                            objOrderDetail.OrderItemNote = AppendNoteByKey("PALLET NO:", objOrderDetail.OrderItemNote, lngPalletID.ToString());

                            // Note shows the note of the line just changed, and ItemIndex points
                            // at that line so the Delete command acts on it.
                            Note = objOrderDetail.OrderItemNote;
                            ItemIndex = OrderDetailList.IndexOf(objOrderDetail);
                        }
                        else
                        {
                            SMSOrderDetail objNewOrderDetail = DBSQLSMSOrderDetail.CreateOrderDetail(scConnectionSMS, strProductCode, SelectedCustomer.CompanyID);

                            if (objNewOrderDetail == null)
                            {
                                throw new AlertException("Product (" + strProductCode + ") cannot be found or is inactive!");
                            }
                            // A new line takes the pallet totals as its starting values, and
                            // ProductPick marks it as picked.
                            objNewOrderDetail.OrderItemQuantity = Converters.ConvertToInteger(objDictDetail["Qty"]);
                            objNewOrderDetail.OrderItemWeight = Converters.ConvertToDecimal(objDictDetail["Wgt"]);
                            if (objNewOrderDetail.OrderItemWeightBased)
                            {
                                objNewOrderDetail.ItemQuantity = Converters.ConvertToDecimal(objDictDetail["Wgt"]);
                            }
                            else
                            {
                                objNewOrderDetail.ItemQuantity = Converters.ConvertToDecimal(objDictDetail["Qty"]);
                            }

                            objNewOrderDetail.OrderItemNote = AppendNoteByKey("PALLET NO:", objNewOrderDetail.OrderItemNote, lngPalletID.ToString());
                            Note = objNewOrderDetail.OrderItemNote;

                            objNewOrderDetail.ProductPick = true;
                            // Inserting at 0 moves every other line down one place, so ItemIndex
                            // is read back after the insert and is 0.
                            OrderDetailList.Insert(0, objNewOrderDetail);
                            ItemIndex = OrderDetailList.IndexOf(objNewOrderDetail);
                        }

                        // Counted once per product row, so a pallet holding three products adds 3
                        // to the carton count and 1 to the pallet count.
                        m_intCartonCount++;
                    }
                    // The pallet is recorded only after every row succeeded; when a row fails
                    // midway it stays out of the list and can be scanned again.
                    m_lstScannedPalletList.Add(lngPalletID.ToString());
                    m_intPalletCount++;
                }
                else
                {
                    // A Carton Barcode //
                    Product objProduct = App.Database.GetProduct(strProductCode, true);

                    if (objProduct == null)
                    {
                        throw new AlertException("Product Code (" + strProductCode + ") cannot be found on the database!");
                    }

                    if (string.IsNullOrWhiteSpace(strBarcode))
                    {
                        throw new AlertException("Code scanned is not in system. See your supervisor.");
                    }

                    strProductCode = objBarcodeEntity.ProductCode;

                    // The serial is checked and stored in its converted form, so the session list
                    // and the note hold the same text for it.
                    lngSerialNo = Converters.ConvertToLong(strSerialNo);

                    if (m_lstScannedSerialList.Contains(lngSerialNo.ToString()))
                    {
                        throw new AlertException("The Serial No (" + lngSerialNo.ToString() + ") has already been scanned!");
                    }

                    // An order ID above -1 means this product and serial already belong to an
                    // order in the SMS database, and the scan is refused.
                    lngOrderID = DBSQLSMSOrderDetail.GetOrderIDBySerialNo(scConnectionSMS, strProductCode, strSerialNo);

                    if (lngOrderID > -1)
                    {
                        throw new AlertException("Code had already been scanned in order: (" + lngOrderID.ToString() + ")");
                    }

                    objOrderDetail = OrderDetailList
                        .Where(i => i.ProductCode == strProductCode)
                        .FirstOrDefault();

                    if (objOrderDetail != null)
                    {
                        intQty = (int)objBarcodeEntity.ProductQty;
                        decWeight = objBarcodeEntity.ProductWeight;

                        // A barcode without a quantity, or with zero or less, counts as one
                        // carton. Example: quantity 0 and weight 12.4 on a weight-based line adds
                        // 1 to OrderItemQuantity and 12.4 to both OrderItemWeight and
                        // ItemQuantity.
                        if (intQty <= 0)
                        {
                            intQty = 1;
                        }

                        objOrderDetail.OrderItemQuantity += intQty;
                        objOrderDetail.OrderItemWeight += decWeight;

                        if (objOrderDetail.OrderItemWeightBased)
                        {
                            objOrderDetail.ItemQuantity += decWeight;
                        }
                        else
                        {
                            objOrderDetail.ItemQuantity += intQty;
                        }


                        // Serials stack in the note under SERIAL NO:, newest first;
                        // CheckExistsInNote and DeleteItem parse them back from this text.
                        objOrderDetail.OrderItemNote = AppendNoteByKey("SERIAL NO:", objOrderDetail.OrderItemNote, lngSerialNo.ToString());

                        Note = objOrderDetail.OrderItemNote;
                        ItemIndex = OrderDetailList.IndexOf(objOrderDetail);
                    }
                    else
                    {
                        SMSOrderDetail objNewOrderDetail = DBSQLSMSOrderDetail.CreateOrderDetail(scConnectionSMS, strProductCode, SelectedCustomer.CompanyID);

                        if (objNewOrderDetail == null)
                        {
                            throw new AlertException("Product (" + strProductCode + ") cannot be found or is inactive!");
                        }
                        intQty = (int)objBarcodeEntity.ProductQty;
                        decWeight = objBarcodeEntity.ProductWeight;

                        if (intQty <= 0)
                        {
                            intQty = 1;
                        }
                        objNewOrderDetail.OrderItemQuantity = intQty;
                        objNewOrderDetail.OrderItemWeight = decWeight;
                        if (objNewOrderDetail.OrderItemWeightBased)
                        {
                            objNewOrderDetail.ItemQuantity = decWeight;
                        }
                        else
                        {
                            objNewOrderDetail.ItemQuantity = intQty;
                        }
                        objNewOrderDetail.OrderItemNote = AppendNoteByKey("SERIAL NO:", objNewOrderDetail.OrderItemNote, lngSerialNo.ToString());
                        Note = objNewOrderDetail.OrderItemNote;
                        objNewOrderDetail.ProductPick = true;
                        OrderDetailList.Insert(0, objNewOrderDetail);
                        ItemIndex = OrderDetailList.IndexOf(objNewOrderDetail);
                    }

                    // As with pallets, the serial is recorded and counted only after the line was
                    // updated.
                    m_lstScannedSerialList.Add(lngSerialNo.ToString());
                    m_intCartonCount++;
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
        }

        /// <summary>
        /// Handles a barcode already parsed into an entity: it checks the product and its line in
        /// the order, makes sure a transaction row exists for the carton on the PCS connection,
        /// settles its production and use-by dates, and then hands the entity to
        /// ProcessCartonPalletAsync on the same connections. A weight problem reopens the
        /// add-product popup when the user answers Yes; other failures go to ManageExceptions.
        /// </summary>
        public async Task FixBarcodeAsync(ProductBarcodeEntity barcode)
        {
            try
            {
                await ScreenLoading("Please wait");

                // The local lookup here is by EAN, not by product code as in the carton path.
                Product objProduct = App.Database.GetProduct(barcode.ProductEANBarcode, true);

                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnectionSMS.Open();

                    using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        scConnectionPCS.Open();

                        // The external serial defaults to the scanned serial; after the
                        // transaction is resolved it is set from the transaction ID if it is still
                        // null.
                        if (barcode.ProductExternalSerialNo == null)
                        {
                            barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                        }

                        if (string.IsNullOrWhiteSpace(barcode.ProductEANBarcode))
                        {
                            throw new AlertException("The barcode does not contain a valid Product EAN!");
                        }

                        if (string.IsNullOrWhiteSpace(barcode.ProductCode))
                        {
                            throw new ProductNotFoundException("Product (" + barcode.FullBarcode + ") could not be found on your system, would you like to associate the barcode to a product?");
                        }

                        if (objProduct == null)
                        {
                            throw new AlertException("The Product could not be found, Please download data if needed.");
                        }

                        // FindProduct also accepts substitutes and replacement codes, so the line
                        // found may carry a different product code than the barcode.
                        ItemIndex = FindProduct(barcode.ProductCode);

                        if (ItemIndex == -1)
                        {
                            throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Order!");
                        }

                        // The read time keeps the current clock time but takes its date from the
                        // packed date, else the production date, else today. Example: packed on
                        // day D and scanned at 14:05:30 gives D at 14:05:30.
                        DateTime dtTransactionRead = DateTime.Now;
                        DateTime dtTimeOnly = DateTime.Now;

                        if (barcode.PackedDate != null)
                        {
                            DateTime PackedDate = (DateTime)barcode.PackedDate;
                            dtTransactionRead = new DateTime(PackedDate.Year, PackedDate.Month, PackedDate.Day, dtTimeOnly.Hour, dtTimeOnly.Minute, dtTimeOnly.Second);
                        }
                        else if (barcode.ProductionDate != null)
                        {
                            DateTime ProductionDate = (DateTime)barcode.ProductionDate;
                            dtTransactionRead = new DateTime(ProductionDate.Year, ProductionDate.Month, ProductionDate.Day, dtTimeOnly.Hour, dtTimeOnly.Minute, dtTimeOnly.Second);
                        }

                        long lngDefaultBatch = 0;

                        lngDefaultBatch = DBSQLBatch.CheckForDefaultBatch(scConnectionPCS);

                        // Weight-based lines count each carton as one unit. A missing or
                        // non-positive weight falls back to the product's fixed weight when that
                        // is positive; otherwise ProductWeightException sends the user to the
                        // popup through the catch below.
                        if (OrderDetailList[ItemIndex].OrderItemWeightBased)
                        {
                            barcode.ProductQty = 1; 
                            if (barcode.ProductWeight <= 0)
                            {
                                if (objProduct.ProductFixWeight > 0)
                                {
                                    barcode.ProductWeight = (decimal)objProduct.ProductFixWeight;
                                }
                                else
                                {
                                    throw new ProductWeightException("There is no valid weight, please enter a weight.");
                                }
                            }
                        }

                        // A barcode without a serial gets a new transaction row, whose returned
                        // value becomes the serial, plus its additional row.
                        if (string.IsNullOrWhiteSpace(barcode.ProductSerialNo))
                        {
					        barcode.ProductSerialNo = DBSQLTransaction.InsertNewTransaction(scConnectionPCS, barcode.ProductCode, barcode.ProductWeight, lngDefaultBatch, "", dtTransactionRead);
                            await DBSQLTransactionAdditional.InsertNew(scConnectionPCS, barcode.ProductSerialNo);
                        }


                        long lngTransactionID = Converters.ConvertToLong(barcode.ProductSerialNo);

                        //Look for the transaction
                        Transaction objTransaction = DBSQLTransaction.GetTransactionByID(scConnectionPCS, barcode);

                        // When the serial matches no transaction, one is inserted from the barcode
                        // and read back; the read-back must succeed before its additional row is
                        // added.
                        if (objTransaction == null)
                        {
                            if (DBSQLTransaction.InsertTransaction(scConnectionPCS, barcode, lngDefaultBatch) < 1)
                            {
                                throw new AlertException("Unable to insert Transaction row!");
                            }
                            objTransaction = DBSQLTransaction.GetTransactionByID(scConnectionPCS, barcode);
                            if (objTransaction == null)
                            {
                                throw new AlertException("Transaction returns a null!");
                            }
                            await DBSQLTransactionAdditional.InsertNew(scConnectionPCS, objTransaction.TransactionID);
                        }

                        // From here on the serial is the transaction ID, whichever path produced
                        // it.
                        barcode.ProductSerialNo = objTransaction.TransactionID.ToString();

                        lngTransactionID = Converters.ConvertToLong(barcode.ProductSerialNo);

                        if (barcode.ProductExternalSerialNo == null)
                        {
                            barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                        }

                        // Checks the note text of the target line rather than this session's
                        // scanned list, comparing the serial as a number.
                        if (CheckExistsInNote("SERIAL NO", OrderDetailList[ItemIndex].OrderItemNote, barcode.ProductSerialNo))
                        {
                            throw new AlertException("The Serial Number (" + barcode.ProductSerialNo + ") has already been picked!");
                        }

                        string strTansactionNote = "Order No: " + SelectedOrder.OrderID.ToString() + " / Customer: " + SelectedOrder.CompanyName;

                        // A deleted transaction is refused outright. A sold one is refused unless
                        // the PickSoldTransactions setting is on and the user confirms; the
                        // message names the buyer when one is recorded.
                        if (objTransaction.TransactionStateDescription.ToUpper() == "DELETE")
                        {
                            throw new AlertException("The transaction (" + barcode.ProductSerialNo + ") state has been set as Deleted!");
                        }
                        else if (objTransaction.TransactionSold)
                        {
                            string strMessage = "The transaction(" + barcode.ProductSerialNo + ") has already been sold";

                            if (!string.IsNullOrWhiteSpace(objTransaction.TransactionCustomer))
                            {
                                strMessage += " to (" + objTransaction.TransactionCustomer + ")";
                            }

                            if (AppSettings.Instance.PickSoldTransactions)
                            {
                                strMessage += ", Do you wish to continue?";

                                bool blnResult = await Alert("Transaction Sold", strMessage, "Yes", "No");

                                if (blnResult)
                                {
                                    strTansactionNote = strTansactionNote + " (" + objTransaction.TransactionNote + ")";
                                    //Continue Code
                                }
                                else
                                {
                                    //Cancel Code
                                    return;
                                }
                            }
                            else
                            {
                                await Error("Error", strMessage, "Ok");

                                return;
                            }
                        }

                        // Production prefers ProductionDate and falls back to PackedDate; the four
                        // cases fill whichever of production and use-by is missing from the other
                        // with the transaction's expiry offset in days. Example: production day D
                        // with offset 10 and no use-by gives use-by D+10, use-by U alone gives
                        // production U-10, and with neither both come from the transaction.
                        DateTime? dtProductionDate = barcode.ProductionDate == null ? barcode.PackedDate : barcode.ProductionDate;
                        DateTime? dtExpiryDate = barcode.UseBy;

                        if (dtProductionDate != null && dtExpiryDate != null)
                        {
                            barcode.ProductionDate = (DateTime)dtProductionDate;
                        }
                        else if (dtProductionDate != null && dtExpiryDate == null)
                        {
                            barcode.ProductionDate = (DateTime)dtProductionDate;
                            barcode.UseBy = ((DateTime)dtProductionDate).AddDays(objTransaction.TransactionExpiryOffset);

                        }
                        else if (dtProductionDate == null && dtExpiryDate != null)
                        {
                            barcode.UseBy = (DateTime)dtExpiryDate;
                            barcode.ProductionDate = ((DateTime)dtExpiryDate).AddDays(-(double)objTransaction.TransactionExpiryOffset);
                        }
                        else
                        {
                            barcode.UseBy = objTransaction.TransactionExpiryDate;
                            barcode.ProductionDate = objTransaction.TransactionDateTime;
                        }

                        dtProductionDate = null;
                        dtExpiryDate = null;
                        
                        // The carton-or-pallet step repeats its own checks, against the session
                        // serial list and earlier orders, on these connections and reports its own
                        // errors.
                        await ProcessCartonPalletAsync(scConnectionPCS, scConnectionSMS, barcode);

                        scConnectionPCS.Close();
                    }

                    scConnectionSMS.Close();
                }

            }
            catch (ProductWeightException ex)
            {
                // Yes reopens the add-product popup so a weight can be entered; No leaves the
                // order unchanged.
                bool blnResult = await Error("Error", ex.Message, "Yes", "No");
                if (blnResult)
                {
                    ShowPopup(1);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Compares as numbers: the serial is converted to long and looked for among the numbers
        /// parsed from the note under the given key.
        /// </summary>
        bool CheckExistsInNote (string strKey, string strNote, string strSerialNo)
        {
            return ReturnSerialNumbers(strKey, strNote).Contains(Converters.ConvertToLong(strSerialNo));
        }

        /// <summary>
        /// Parses the comma-separated numbers listed after a key in a line note. It finds KEY: or,
        /// failing that, KEYS:, cuts the note off at the other key when that comes later, strips
        /// the key, every S and every colon, then converts each comma item. Example: "SERIAL NO:
        /// 120987, 120988 PALLET NO: 5" with key SERIAL NO gives 120987 and 120988; a note without
        /// the key gives an empty list.
        /// </summary>
        List<long> ReturnSerialNumbers (string strKey, string strNote)
        {
            List<long> lstSerialNo = new List<long>();
            string strSerialNotes = strNote.Trim();
            int intKeyStart = strSerialNotes.IndexOf(strKey + ":");

            //Just incase the serial no key isnt ending with a semicolon, 
            //example: Serial Nos: 120987,120988...
            if (intKeyStart < 0)
            {
                intKeyStart = strSerialNotes.IndexOf(strKey + "S:");
            }

            if (intKeyStart < 0)
                return lstSerialNo;

            // Only the other known key is cut off, and only when it comes after this key; text
            // before this key is dropped by the Substring below.
            if (strKey == "SERIAL NO")
            {
                int intPalletStart = strSerialNotes.IndexOf("PALLET NO");
                if (intPalletStart > intKeyStart)
                {
                    // Remove(index) keeps only the text before the other key. intKeyStart comes
                    // before it, so the Substring that follows still works.
                    strSerialNotes = strSerialNotes.Remove(intPalletStart);
                }
            }
            else
            {
                int intSerialStart = strSerialNotes.IndexOf("SERIAL NO");
                if (intSerialStart > intKeyStart)
                {
                    strSerialNotes = strSerialNotes.Remove(intSerialStart);
                }
            }

            strSerialNotes = strSerialNotes.Substring(intKeyStart);
            strSerialNotes = strSerialNotes.Trim().Replace(strKey, "");
            // Removing every capital S drops the plural S of KEYS:, along with any other capital S
            // left in the text.
            strSerialNotes = strSerialNotes.Trim().Replace("S", "");
            strSerialNotes = strSerialNotes.Trim().Replace(":", "");
            strSerialNotes = strSerialNotes.Trim();

            string[] arrSerialNotes = strSerialNotes.Split(new char[] { ',' });
            foreach (string item in arrSerialNotes)
            {
                long lngSerialNo = Converters.ConvertToLong(item.Trim());

                // A negative result is treated as not a number: the item is retried using only its
                // first space-separated word, so "120989 spare" still yields 120989, and an item
                // that still fails is skipped.
                if (lngSerialNo < 0)
                {
                    //Just incase there is a description behind the Serial No
                    string[] arrSerial = item.Trim().Split(new char[] { ' ' });

                    //Detecting for where no description datas are behing serial no
                    if (arrSerial.Length > 0)
                    {
                        lngSerialNo = Converters.ConvertToLong(arrSerial[0]);
                        if (lngSerialNo > -1)
                        {
                            lstSerialNo.Add(lngSerialNo);
                        }
                    }
                }
                else
                {
                    lstSerialNo.Add(lngSerialNo);
                }
            }

            return lstSerialNo;
        }

        /// <summary>
        /// Returns the index of the order line a scanned product belongs to, or -1. With
        /// substitutes loaded, an exact code match wins; otherwise substitutes whose SubstituteCode
        /// is the scanned code are tried in SubstituteOrder, and the first whose main product is in
        /// the order is used. Example: scanning B with substitutes A (order 2) and C (order 1) and
        /// both in the order returns C's index. Without substitutes, a line matches on its own code
        /// or on its ProductReplacementCodes.
        /// </summary>
        int FindProduct(string strProductCode)
        {
            if (m_lstProductSubstitutes.Count > 0) //Found some substitutes
            {
                SMSOrderDetail objOrderDetail = OrderDetailList
                    .Where(i => i.ProductCode == strProductCode)
                    .FirstOrDefault();

                if (objOrderDetail != null)
                {
                    return OrderDetailList.IndexOf(objOrderDetail);
                }
                else
                {
                    //Loop through the subsitutes
                    foreach (ProductSubstitute psSub in m_lstProductSubstitutes.Where(i => i.SubstituteCode == strProductCode).OrderBy(i => i.SubstituteOrder).ToList())
                    {
                        objOrderDetail = OrderDetailList
                            .Where(i => i.ProductCode == psSub.ProductCode)
                            .FirstOrDefault();

                        if (objOrderDetail != null)
                        {
                            return OrderDetailList.IndexOf(objOrderDetail);
                        }
                    }
                    return -1;
                }

            }
            else
            {
                SMSOrderDetail objOrderDetail = OrderDetailList
                    .Where(i => i.ProductCode == strProductCode || i.ProductReplacementCodes.Contains(strProductCode))
                    .FirstOrDefault();

                // IndexOf of a null result gives -1 when no line matched.
                return OrderDetailList.IndexOf(objOrderDetail);
            }
        }

        /// <summary>
        /// Writes the header and then every line on one SMS connection. Save does not await it, so
        /// its errors are shown here through ManageExceptions rather than reaching Save's catch.
        /// </summary>
        async void SaveOrderAsync()
        {
            try
            {

                using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();
                    try
                    {
                        // The header goes first: InsertOrder stores its ID in m_intOrderID, which
                        // InsertOrderDetails uses for its lookups and updates.
                        m_intOrderID = InsertOrder(scConnectionSMS);
                        InsertOrderDetails(scConnectionSMS, m_intOrderID);
                    }
                    finally
                    {
                        scConnectionSMS.Close();
                    }
                }

            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Inserts a new header when m_intOrderID is below zero, else updates the checkout date,
        /// device note and the four counters of the existing order. Returns the order ID, which is
        /// also kept in m_intOrderID.
        /// </summary>
        int InsertOrder(SqlConnection scConnectionSMS)
        {
            DateTime CreatedDate = DateTime.Now;
            string Note = "";
            bool Sold = false;
            bool Released = false;
            DateTime ReleasedDate;
            bool Invoiced = false;
            string Time = "";
            bool Weighed = false;
            int CompanyID = SelectedCustomer.CompanyID;
            string OrderNote = "Created from " + AppSettings.Instance.DeviceName;
            bool OrderPicked = false;
            bool OrderSatisfied;
            bool OrderFulfilled;
            int NumberOfCartonsReceived = 0;
            string InvoiceNumber = "";
            bool Exported = false;
            DateTime LastUpdate = System.DateTime.Now;
            bool Lock = true;
            decimal DeliveryCharge = 0;
            string OrderType;
            int? CreditReasonID;
            int? EmployeeID;
            int? FreightCompanyID;

            if (SelectedCustomer == null)
            {
                throw new AlertException("Customer has not been set!");
            }

            // A new header uses the checkout date as released date, the current time as HHmmss
            // text, and the IDs of the N/A credit reason and N/A freight company; the carton and
            // pallet counters go in as they stand.
            if (m_intOrderID < 0)
            {
                GetEmployee(scConnectionSMS);

                ReleasedDate = CheckoutDate;
                Time = System.DateTime.Now.ToString("HHmmss");
                CompanyID = SelectedCustomer.CompanyID;
                OrderSatisfied = false;
                OrderFulfilled = false;
                NumberOfCartonsReceived = 0;
                InvoiceNumber = "";
                Exported = false;
                LastUpdate = System.DateTime.Now;
                Lock = true;
                DeliveryCharge = 0;
                OrderType = "";
                CreditReasonID = DBSQLCreditReason.GetCreditReasonID(scConnectionSMS, "N/A");
                EmployeeID = this.m_intEmployeeID;
                FreightCompanyID = DBSQLFreightCompany.GetFreightCompanyID(scConnectionSMS, "N/A");

                m_intOrderID = DBSQLSMSOrder.InsertOrder(
                                    scConnectionSMS,
                                    this.m_intEmployeeID,
                                    CreatedDate,
                                    Note,
                                    Sold,
                                    Released,
                                    ReleasedDate,
                                    Invoiced,
                                    Time,
                                    Weighed,
                                    CompanyID,
                                    OrderNote,
                                    OrderPicked,
                                    OrderSatisfied,
                                    OrderFulfilled,
                                    NumberOfCartonsReceived,
                                    this.m_intCartonCount,
                                    InvoiceNumber,
                                    Exported,
                                    LastUpdate,
                                    Lock,
                                    null,
                                    null,
                                    OrderType,
                                    InvoiceNumber,
                                    CreditReasonID,
                                    EmployeeID,
                                    FreightCompanyID,
                                    false,
                                    DeliveryCharge,
                                    null,
                                    null,
                                    null,
                                    null,
                                    null,
                                    null,
                                    null,
                                    null,
                                    m_intFreshCarton,
                                    m_intFrozenCarton,
                                    m_intPalletCount);
            }
            else
            {
                // Only a result below zero is treated as a failed update.
                if (DBSQLSMSOrder.UpdateOrder(scConnectionSMS, m_intOrderID, CheckoutDate, OrderNote, m_intCartonCount, m_intFreshCarton, m_intFrozenCarton, m_intPalletCount) < 0)
                {
                    throw new AlertException("Unable to update SMS Order!");
                }
            }

            return m_intOrderID;
        }

        /// <summary>
        /// Upserts each line by product: CheckProductInOrder decides between Update and Insert, and
        /// either returning fewer than one row stops the loop with an AlertException. This method
        /// opens no transaction of its own, so lines written before a failing one stay written.
        /// </summary>
        void InsertOrderDetails(SqlConnection scConnectionSMS, int intOrderID)
        {
            int intProductID;
            string strOrderItemType;
            decimal decItemUnitPrice;
            decimal decItemQuantity;
            decimal decWeight;
            decimal decQty = 0;
            bool blnFree = false;
            string strNote = "";
            string strDispatch = "";
            string strConsignmentNumber = "";
            string strFreightCostSuppliesOrVariation = "";
         
            decimal decOrderCost = 0;
            bool blPick;

            foreach (SMSOrderDetail objSMSOrderDetail in this.OrderDetailList)
            {
                intProductID = objSMSOrderDetail.ProductID;
                strOrderItemType = objSMSOrderDetail.OrderItemType;
                decItemUnitPrice = objSMSOrderDetail.ItemUnitPrice;
                decItemQuantity = objSMSOrderDetail.ItemQuantity;
                decQty = objSMSOrderDetail.OrderItemQuantity;
                decWeight = objSMSOrderDetail.OrderItemWeight;
                strNote = objSMSOrderDetail.OrderItemNote;
                decOrderCost = objSMSOrderDetail.OrderItemCost;
                blPick = objSMSOrderDetail.OrderItemWeightBased;

                // For weight-based lines the stored item quantity is the weight. Example: quantity
                // 3 and weight 7.5 is saved with item quantity 7.5, while the same line
                // count-based keeps its ItemQuantity.
                if (blPick)
                {
                    decItemQuantity = decWeight;
                }

                if (DBSQLSMSOrderDetail.CheckProductInOrder(scConnectionSMS, m_intOrderID, intProductID))
                {
                    if (DBSQLSMSOrderDetail.Update(scConnectionSMS, m_intOrderID, intProductID, strOrderItemType, decItemUnitPrice, decItemQuantity, decWeight, decQty, strNote) < 1)
                    {
                        throw new AlertException("Unable to Update SMS Order Details");
                    }
                }
                else
                {
                    if (DBSQLSMSOrderDetail.Insert(scConnectionSMS, intOrderID, intProductID, strOrderItemType, decItemUnitPrice, decItemQuantity, decWeight, blnFree, strDispatch, blPick, false, strNote, decQty, m_intOrderDetailsID, strConsignmentNumber, strFreightCostSuppliesOrVariation, false, decOrderCost, null, null, null, null) < 1)
                    {
                        throw new AlertException("Unable to Create SMS Order Details");
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the current operator to an employee ID on the SMS database; InsertOrder calls
        /// it before each new header.
        /// </summary>
        void GetEmployee(SqlConnection scConnectionSMS)
        {
            m_intEmployeeID = DBSQLEmployee.GetEmployeeID(scConnectionSMS, AppSettings.Instance.Operator);
        }

        /// <summary>
        /// Loads an existing order for editing. Its lines replace the grid only when it has some;
        /// ClearGrid runs before GetCartonCounts, so the counters it zeroes are then refilled from
        /// the stored order, and LockAll is called on the order last.
        /// </summary>
        void GetOrder(SqlConnection scConnectionSMS, int intOrderID)
        {
            List<SMSOrderDetail> lstOrderDetails = DBSQLSMSOrderDetail.GetPickOrderDetailsByID(scConnectionSMS, intOrderID);
            if (lstOrderDetails.Count > 0)
            {
                ClearGrid();
                OrderDetailList.AddRange(lstOrderDetails);
            }

            DBSQLSMSOrder.GetCartonCounts(scConnectionSMS, intOrderID, ref m_intCartonCount, ref m_intFreshCarton, ref m_intFrozenCarton, ref m_intPalletCount);

            DBSQLSMSOrder.LockAll(scConnectionSMS, intOrderID);
        }

        /// <summary>
        /// Adds a product chosen in the popup. A product already in the order, a missing item type
        /// or an empty code is refused before the database is asked for a new line. Quantity and
        /// weight text is converted and negatives become 0; ItemQuantity takes the weight for
        /// weight-based lines and the quantity otherwise. Example: quantity "2" and weight "-1" on
        /// a count-based line gives ItemQuantity 2, with an empty note, so DeleteItem has no
        /// serials or pallets to undo for it.
        /// </summary>
        void AddProduct(SqlConnection scConnectionSMS, Product objProduct)
        {
            decimal decQty = 0;
            decimal decWeight = 0;


            string strProductCode = objProduct.ProductCode;

            SMSOrderDetail objOrderDetail = OrderDetailList
                .Where(i => i.ProductCode == strProductCode)
                .FirstOrDefault();

            if (objOrderDetail != null)
            {
                throw new AlertException("Product (" + strProductCode + ") already exist in order...");
            }

            if (OrderItemType == null)
            {
                throw new AlertException("Order Item Type has not been selected!");
            }

            if (string.IsNullOrWhiteSpace(strProductCode))
            {
                throw new AlertException("The Product Code is null!");
            }

            SMSOrderDetail objNewOrderDetail = DBSQLSMSOrderDetail.CreateOrderDetail(scConnectionSMS, strProductCode, SelectedCustomer.CompanyID);

            if (objNewOrderDetail == null)
            {
                throw new AlertException("Product (" + strProductCode + ") cannot be found or is inactive!");
            }

            decQty = Converters.ConvertToDecimal(this.OrderItemQty);

            if (decQty < 0)
            {
                decQty = 0;
            }

            decWeight = Converters.ConvertToDecimal(this.OrderItemQWeight);

            if (decWeight < 0)
            {
                decWeight = 0;
            }

            if (objNewOrderDetail.OrderItemWeightBased)
            {
                objNewOrderDetail.ItemQuantity = decWeight;
            }
            else
            {
                objNewOrderDetail.ItemQuantity = decQty;
            }

            objNewOrderDetail.OrderItemType = OrderItemType.Value;
            objNewOrderDetail.OrderItemNote = "";
            OrderDetailList.Insert(0, objNewOrderDetail);
        }

        /// <summary>
        /// Maps a unit code to a picker value: kg, ea and ctn in any letter case become KILO, EACH
        /// and CARTON; blank becomes KILO or CARTON by weight basis; anything else comes back
        /// unchanged. Example: "Ctn" gives CARTON and "PCS" stays PCS.
        /// </summary>
        string GetOrderItemType(string strOrderItemType, bool blWeightBased)
        {
            string strType = strOrderItemType;
            if (string.IsNullOrWhiteSpace(strType))
            {

                if (blWeightBased)
                {
                    strType = "KILO";
                }
                else
                {
                    strType = "CARTON";
                }
            }
            else if (strType.ToLower() == "kg")
            {
                strType = "KILO";
            }
            else if (strType.ToLower() == "ea")
            {
                strType = "EACH";
            }
            else if (strType.ToLower() == "ctn")
            {
                strType = "CARTON";
            }

            return strType;
        }

        /// <summary>
        /// Empties the lines together with the scanned lists and all four counters, which must stay
        /// in step with the lines; the order ID, note and customer are left as they are.
        /// </summary>
        void ClearGrid()
        {
            OrderDetailList.Clear();
            this.m_lstScannedPalletList.Clear();
            this.m_lstScannedSerialList.Clear();
            this.m_intCartonCount = 0;
            this.m_intFreshCarton = 0;
            this.m_intFrozenCarton = 0;
            this.m_intPalletCount = 0;

        }

        /// <summary>
        /// Appends template lines without clearing first, so RecallTemplate clears the grid before
        /// calling it; it works from the connection string rather than an open connection.
        /// </summary>
        void GetTemplates(long lngOrderTemplateID)
        {
            List<SMSOrderDetail> lstOrderDetails = DBSQLOrderTemplateDetails.GetTemplates(MyDeclaration.SQLSMSConnectionString, lngOrderTemplateID);
            if (lstOrderDetails.Count > 0)
            {
                OrderDetailList.AddRange(lstOrderDetails);
            }
        }

        /// <summary>
        /// Removes one line and undoes its scan bookkeeping from its note: each listed serial
        /// leaves the scanned list and lowers the carton count by one, and each listed pallet is
        /// forgotten only when no other line's note still contains it. Example: pallet 42 filled
        /// lines for products A and B; deleting A keeps 42 because B mentions it, and deleting B
        /// afterwards removes 42 and lowers the pallet count.
        /// </summary>
        void DeleteItem(int intItemIndex)
        {
            if (OrderDetailList == null)
                throw new AlertException("Orderdetail List is null!");

            if (intItemIndex < 0 || intItemIndex >= OrderDetailList.Count)
            {
                throw new AlertException("Item Index (" + intItemIndex.ToString() + ") is not found!");
            }

            string strNote = OrderDetailList[intItemIndex].OrderItemNote;
            string strProductCode = OrderDetailList[intItemIndex].ProductCode;

            // Serial strings are removed from the scanned list by exact text match with the items
            // read from the note.
            List<string> lstSerialNos = ReturnOrderNoteList("SERIAL NO", strNote);

            if (lstSerialNos.Count > 0)
            {
                foreach (string strSerialNo in lstSerialNos)
                {
                    this.m_lstScannedSerialList.Remove(strSerialNo);
                    m_intCartonCount--;
                }
            }

            List<string> lstPalletNos = ReturnOrderNoteList("PALLET NO", strNote);

            if (lstPalletNos.Count > 0)
            {
                //If Pallet
                foreach (string item in lstPalletNos)
                {
                    if (OrderDetailList
                        .Where
                            (
                                i =>
                                    (
                                        i.OrderItemNote.Contains(item) &&
                                        i.ProductCode != strProductCode
                                    )
                            ).Count() == 0
                        )
                    {
                        m_lstScannedPalletList.Remove(item);
                        m_intPalletCount--;
                    }
                }
            }

            OrderDetailList.RemoveAt(intItemIndex);
            Note = "";
        }

        /// <summary>
        /// Text version of ReturnSerialNumbers used by DeleteItem: it takes everything after the
        /// first occurrence of the key, strips the key and colons, and splits on commas without
        /// converting or cutting at another key. Example: "SERIAL NO: 7, 5" gives "7" and "5".
        /// </summary>
        List<string> ReturnOrderNoteList(string strKey, string strNote)
        {
            string strSerialNotes = strNote.Trim();
            List<string> lstSerialNo = new List<string>();
            int intSerialStart = strSerialNotes.IndexOf(strKey);

            if (intSerialStart < 0)
                return lstSerialNo;

            if (intSerialStart >= 0)
            {
                strSerialNotes = strSerialNotes.Substring(intSerialStart);
                strSerialNotes = strSerialNotes.Trim().Replace(strKey, "");
                strSerialNotes = strSerialNotes.Trim().Replace(":", "");
                strSerialNotes = strSerialNotes.Trim();
            }

            string[] arrSerialNotes = strSerialNotes.Split(new char[] { ',' });
            foreach (string item in arrSerialNotes)
            {
                lstSerialNo.Add(item.Trim());
            }

            return lstSerialNo;
        }

        /// <summary>
        /// Adds a value under a key in a note. When the key is present, the value and a comma go in
        /// right after the key plus one character, so values stack newest first; otherwise the key
        /// and value are appended, with a space before them when the note is not empty. Example
        /// with key PALLET NO: on an empty note: 5 gives "PALLET NO: 5", then 7 gives "PALLET NO:
        /// 7, 5".
        /// </summary>
        string AppendNoteByKey (string strKey, string strOrderNote, string strValue)
        {
            string strResult = strOrderNote ?? "";
            // The extra 1 skips the space written after the key; when the key is absent this start
            // value is computed but not used.
            int intStart = strResult.IndexOf(strKey) + (strKey.Length + 1);
            if (strResult.Contains(strKey))
            {
                return strResult.Insert(intStart, strValue + ", ");
            }
            else if(strResult.Length > 0)
            {
                return strResult + " " + strKey + " " + strValue;
            }
            else
            {
                return strResult + strKey + " " + strValue;
            }
        }

        /// <summary>
        /// Selects the picker entry whose Value equals the product's order type from the SMS
        /// database; when nothing matches, or any step throws, OrderItemType keeps its previous
        /// value.
        /// </summary>
        void SetOrderItemType(string strProductCode)
        {
            string strType = "";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnection.Open();
                    try
                    {
                        strType = DBSQLProduct.GetProductTypeOrder(scConnection, strProductCode);
                    }
                    finally
                    {
                        scConnection.Close();
                    }

                    int intItemIndex = this.OrderItemTypes.IndexOf(this.OrderItemTypes.Where(o => o.Value.Equals(strType)).FirstOrDefault());
                    if (intItemIndex > -1)
                    {
                        OrderItemType = OrderItemTypes[intItemIndex];
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Turns the customer choice off once the order has lines and a customer; nothing in this
        /// class turns it back on.
        /// </summary>
        public void LockCustomer()
        {
            if (this.OrderDetailList.Count > 0 && this.SelectedCustomer != null)
            {
                this.CustomerEnabled = false;
            }
        }
        
        /// <summary>
        /// Index 1 opens the add-product form at height 250; any other index opens the popup with
        /// the add-product part turned off.
        /// </summary>
        public void ShowPopup(int intIndex)
        {
            this.IsPopupAddProduct = false;

            if (intIndex == 1)
            {
                this.IsPopupAddProduct = true;
                this.PopupHeight = 250;
            }

            IsPopup = true;
        }



        #endregion

        #region Commands

        public Command SaveCommand { get; }
        bool m_blnSaveCommandCanExecute = true;

        /// <summary>
        /// The command disables itself until the finally block, so a second tap cannot start a
        /// parallel save. An empty order is refused; after confirmation the save starts, and the
        /// user then chooses between a fresh order on this page, which resets lines, counters, note
        /// and order ID, or going back to the root page.
        /// </summary>
        async void Save()
        {
            m_blnSaveCommandCanExecute = false;
            SaveCommand.ChangeCanExecute();

            await ScreenLoading("Saving Order");

            // The wording follows m_blnInsert, which Init sets from whether an existing order was
            // passed in.
            string strInsert = "Created";

            if (!m_blnInsert)
            {
                strInsert = "Updated";
            }

            try
            {
                if (this.OrderDetailList.Count < 1)
                    throw new AlertException("Order Detail List is Empty!");

                if (await Alert("Alert", "Are you sure you wish to " + SaveButton + " the order!", "Yes", "No"))
                {
                    //Kick off the SaveOrderAsync method to save in the background
                    SaveOrderAsync();

                    if (await Alert(strInsert + " Order - " + m_intOrderID.ToString(), "Create another order?", "Yes", "No"))
                    {
                        ClearGrid();
                        Note = "";
                        m_intOrderID = -1;
                        m_blnInsert = true;
                        SaveButton = "Save";
                    }
                    else
                    {
                        await CoreMethods.PopToRoot(true);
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
                m_blnSaveCommandCanExecute = true;
                SaveCommand.ChangeCanExecute();
            }


        }

        public Command AddProductCommand { get; }
        bool m_blnAddProductCommandCanExecute = true;

        /// <summary>
        /// Runs the popup's add action on its own SMS connection. Whether or not the add succeeded,
        /// the finally block clears the inputs, the chosen product and the popup, so after a failed
        /// add the product has to be picked again.
        /// </summary>
        async void AddProduct()
        {
            m_blnAddProductCommandCanExecute = false;
            AddProductCommand.ChangeCanExecute();

            try
            {

                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    scConnection.Open();
                    try
                    {
                        AddProduct(scConnection, m_objSelectedProduct);
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                OrderItemQty = "";
                OrderItemQWeight = "";
                m_objSelectedProduct = null;
                IsPopup = false;
                ScreenFinished();
                m_blnAddProductCommandCanExecute = true;
                AddProductCommand.ChangeCanExecute();
            }
        }

        public Command ShowAddProductCommand { get; }
        bool m_blnShowAddProductCommandCanExecute = true;

        /// <summary>
        /// Opens the product list; the choice comes back through ReverseInit, and ViewIsAppearing
        /// then shows the popup for it.
        /// </summary>
        async void ShowAddProduct()
        {
            m_blnShowAddProductCommandCanExecute = false;
            ShowAddProductCommand.ChangeCanExecute();

            try
            {
                await CoreMethods.PushPageModel<ProductPageModel>();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                m_blnShowAddProductCommandCanExecute = true;
                ShowAddProductCommand.ChangeCanExecute();
            }
        }

        public Command RecallTemplateCommand { get; }
        bool m_blnRecallTemplateCommandCanExecute = true;

        /// <summary>
        /// After confirmation the grid is cleared before the template lookup, so the current lines
        /// are gone even when no template is loaded. Templates load only when GetTemplateID returns
        /// 1 or less, with the template ID coming back through the ref argument.
        /// </summary>
        async void RecallTemplate()
        {
            m_blnRecallTemplateCommandCanExecute = false;
            RecallTemplateCommand.ChangeCanExecute();

            try
            {
                if (await Alert("Alert", "Are you sure you wish to recall a template?", "Yes", "No"))
                {
                    long lngOrderTemplateID = -1;

                    ClearGrid();

                    if (DBSQLOrderTemplateDetails.GetTemplateID(MyDeclaration.SQLSMSConnectionString, SelectedCustomer.CompanyID, ref lngOrderTemplateID) <= 1)
                    {
                        GetTemplates(lngOrderTemplateID);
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
                m_blnRecallTemplateCommandCanExecute = true;
                RecallTemplateCommand.ChangeCanExecute();
            }
        }

        public Command DeleteCommand { get; }
        bool m_blnDeleteCommandCanExecute = true;

        /// <summary>
        /// Deletes the line at ItemIndex, which each scan points at the line it last changed.
        /// </summary>
        async void Delete()
        {
            m_blnDeleteCommandCanExecute = false;
            DeleteCommand.ChangeCanExecute();

            try
            {
                if (await Alert("Alert", "Are you sure you wish to delete!", "Yes", "No"))
                {
                    DeleteItem(this.ItemIndex);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();
            }
        }

        #endregion

        #region Public Properties

        public SMSOrder SelectedOrder
        {
            get
            {
                return this.m_objSelectedOrder;
            }
            set
            {
                this.m_objSelectedOrder = value;
                RaisePropertyChanged("SelectedOrder");
            }
        }

        public int ItemIndex
        {
            get
            {
                return this.m_intItemIndex;
            }
            set
            {
                this.m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        public bool IsPopup
        {
            get
            {
                return this.m_blIsPopup;
            }
            set
            {
                this.m_blIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        public bool IsPopupAddProduct
        {
            get
            {
                return this.m_blIsPopupAddProduct;
            }
            set
            {
                this.m_blIsPopupAddProduct = value;
                RaisePropertyChanged("IsPopupAddProduct");
            }
        }

        public int PopupHeight
        {
            get
            {
                return this.m_intPopupHeight;
            }
            set
            {
                this.m_intPopupHeight = value;
                RaisePropertyChanged("PopupHeight");
            }
        }

        public string PopupTitle
        {
            get
            {
                return this.m_strPopupTitle;
            }
            set
            {
                this.m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        public bool IsWeightBased
        {
            get
            {
                return this.m_blIsWeightBased;
            }
            set
            {
                this.m_blIsWeightBased = value;
                RaisePropertyChanged("IsWeightBased");
            }
        }

        public string OrderItemQty
        {
            get
            {
                return this.m_strOrderItemQty;
            }
            set
            {
                this.m_strOrderItemQty = value;
                RaisePropertyChanged("OrderItemQty");
            }
        }

        public string OrderItemQWeight
        {
            get
            {
                return this.m_strOrderItemQWeight;
            }
            set
            {
                this.m_strOrderItemQWeight = value;
                RaisePropertyChanged("OrderItemQWeight");
            }
        }

        public PickerValue OrderItemType
        {
            get
            {
                return this.m_strOrderItemType;
            }
            set
            {
                this.m_strOrderItemType = value;
                RaisePropertyChanged("OrderItemType");
            }
        }

        public List<PickerValue> OrderItemTypes
        {
            get
            {
                return this.m_lstOrderItemTypes;
            }
            set
            {
                this.m_lstOrderItemTypes = value;
                RaisePropertyChanged("OrderItemTypes");
            }
        }

        public string SaveButton
        {
            get
            {
                return this.m_strSaveButton;
            }
            set
            {
                this.m_strSaveButton = value;
                RaisePropertyChanged("SaveButton");
            }
        }

        public ObservableRangeCollection<SMSOrderDetail> OrderDetailList
        {
            get
            {
                return m_lstOrderDetailList;
            }
            set
            {
                m_lstOrderDetailList = value;
                RaisePropertyChanged("OrderDetailList");
            }
        }

        public Company SelectedCustomer
        {
            get
            {
                return this.m_objSelectedCustomer;
            }
            set
            {
                this.m_objSelectedCustomer = value;
                RaisePropertyChanged("SelectedCustomer");
            }
        }

        public string SelectedCustomerName
        {
            get
            {
                return this.m_strSelectedCustomerName;
            }
            set
            {
                this.m_strSelectedCustomerName = value;
                RaisePropertyChanged("SelectedCustomerName");
            }
        }

        public DateTime CheckoutDate
        {
            get
            {
                return this.m_dteCheckoutDate;
            }
            set
            {
                this.m_dteCheckoutDate = value;
                RaisePropertyChanged("CheckoutDate");
            }
        }

        public string CheckoutDateString
        {
            get
            {
                return this.m_strCheckoutDateString;
            }
            set
            {
                this.m_strCheckoutDateString = value;
                RaisePropertyChanged("CheckoutDateString");
            }
        }

        /// <summary>
        /// Shows the note of the line most recently changed by a scan; DeleteItem and a fresh order
        /// blank it.
        /// </summary>
        public string Note
        {
            get
            {
                return this.m_strNote;
            }
            set
            {
                this.m_strNote = value;
                RaisePropertyChanged("Note");
            }
        }

        public bool CustomerEnabled
        {
            get
            {
                return this.m_blCustomerEnabled;
            }
            set
            {
                this.m_blCustomerEnabled = value;
                RaisePropertyChanged("CustomerEnabled");
            }
        }
        #endregion


        #region Initialising
        /// <summary>
        /// Each command's CanExecute reads its own flag, which the handler clears on entry and
        /// restores in its finally block, calling ChangeCanExecute both times.
        /// </summary>
        public CreateOrderPageModel()
        {
            SaveCommand = new Command(Save, () => m_blnSaveCommandCanExecute);
            AddProductCommand = new Command(AddProduct, () => m_blnAddProductCommandCanExecute);
            ShowAddProductCommand = new Command(ShowAddProduct, () => m_blnShowAddProductCommandCanExecute);
            RecallTemplateCommand = new Command(RecallTemplate, () => m_blnRecallTemplateCommandCanExecute);
            DeleteCommand = new Command(Delete, () => m_blnDeleteCommandCanExecute);
        }

        /// <summary>
        /// Expects a dictionary holding SelectedCustomer (Company), CheckoutDate (DateTime) and
        /// Order (SMSOrder); anything else is reported as no customer selected. The item type
        /// picker is filled first and the substitutes are loaded before the order. An OrderID of -1
        /// starts a new order with the Save button; any other ID switches to Update and loads that
        /// order's lines and counters.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                this.OrderItemTypes = new List<PickerValue>
                {
                    new PickerValue("KILO", "KILO"),
                    new PickerValue("CARTON", "CARTON"),
                    new PickerValue("EACH", "EACH"),
                    new PickerValue("PCS", "PCS")
                };

                if (initData is Dictionary<string, object>)
                {
                    Dictionary<string, object> dicInitData = (Dictionary<string, object>)initData;
                    
                    this.SelectedCustomer = ((Company)dicInitData["SelectedCustomer"]);
                    this.SelectedCustomerName = SelectedCustomer.CompanyName;
                    this.CheckoutDate = ((DateTime)dicInitData["CheckoutDate"]);
                    this.CheckoutDateString = CheckoutDate.ToShortDateString();
                    this.m_lstProductSubstitutes = await App.Database.GetProductSubstitutes();
                    SelectedOrder = ((SMSOrder)dicInitData["Order"]);
                    int intOrderID = SelectedOrder.OrderID;

                    if (intOrderID != -1)
                    {
                        m_intOrderID = intOrderID;
                        SaveButton = "Update";
                        m_blnInsert = false;
                        using (SqlConnection scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                        {
                            await scConnectionSMS.OpenAsync();
                            try
                            {
                                GetOrder(scConnectionSMS, m_intOrderID);
                            }
                            finally
                            {
                                scConnectionSMS.Close();
                            }
                        }
                    }
                    else
                    {
                        SaveButton = "Save";
                        m_blnInsert = true;
                    }
                }
                else
                {
                    throw new AlertException("Customer has not been selected!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Receives the product chosen on the product page, resets the popup inputs and titles the
        /// popup with the product code; a product with no weight basis is treated as weight-based.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);
            try
            {
                Product objProduct = returnedData as Product;
                if (objProduct != null)
                {
                    OrderItemQty = "";
                    OrderItemQWeight = "";
                    m_objSelectedProduct = objProduct;
                    if (m_objSelectedProduct.ProductWeightBase != null)
                    {
                        IsWeightBased = m_objSelectedProduct.ProductWeightBase.Value;
                    }
                    else
                    {
                        IsWeightBased = true;
                    }
                    PopupTitle = m_objSelectedProduct.ProductCode;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Reopens the scanner gate on every appearance. When a product is waiting from
        /// ReverseInit, the add-product popup opens after a 1.5 second wait under the loading
        /// overlay.
        /// </summary>
        protected override async void ViewIsAppearing(object sender, EventArgs e)
        {
            base.ViewIsAppearing(sender, e);
            m_blnViewHidden = false;
            m_blnScannerBusy = false;

            if (this.m_objSelectedProduct != null)
            {
                await ScreenLoading("Loading...");
                await Task.Delay(1500);
                ShowPopup(1);
                ScreenFinished();
            }
        }

        /// <summary>
        /// Closes the scanner gate while the page is not shown; BarcodeScanned keeps it closed if a
        /// scan finishes during that time.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }
        #endregion
    }
}
