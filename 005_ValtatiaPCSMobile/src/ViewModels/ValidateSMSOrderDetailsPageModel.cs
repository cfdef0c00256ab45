/*
 * Drives a page that checks off the lines of an SMS order against scanned stock. Init reads the
 * pick-weight tolerance, makes sure the ValidateOrders table exists and loads the order's lines
 * into AllValidatedOrders; ValidatedOrders is the subset the view shows, chosen by SortOrders.
 * Scans arrive through BarcodeScanned. Pallet codes add every matching line from a pallet summary.
 * Product codes go first through FixBarcodeAsync, which resolves or creates the stock transaction,
 * then through ProcessProductBarcode, which adds the item to its line and marks the transaction
 * sold. Each change edits a clone of the line, saves it, then replaces the list entry, while
 * ItemIndex is the shared pointer to the current line for scans, popups and commands.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// The page model is also the barcode listener, so scanner input lands directly in
    /// BarcodeScanned.
    /// </summary>
    public class ValidateSMSOrderDetailsPageModel : BasePageModel, IBarcodeListener
    {
        #region Fields
        /// <summary>
        /// Index into AllValidatedOrders, not into the possibly filtered ValidatedOrders; each scan
        /// lookup sets it, and PopupShow, UpdateValidatedCommand and ClearCommand read it.
        /// </summary>
        private int m_intItemIndex;
        private int m_intPopupHeight = 300;
        private string m_strPopupTitle = "";
        private string m_strValidatedQty = "";
        private string m_strValidatedWeight = "";
        private bool m_blnIsPopup = false;
        private bool m_blnIsPopupUpdate = false;
        private bool m_blnIsPopupProductWeight = false;
        private bool m_blnIsShowAll = false;
        private string m_strShowAllText = "Show All";
        private Entry m_objSelectedEntry;
        private ObservableRangeCollection<ValidateSMSOrders> m_lstValidatedOrders = new ObservableRangeCollection<ValidateSMSOrders>();
        private ObservableRangeCollection<ValidateSMSOrders> m_lstAllValidatedOrders = new ObservableRangeCollection<ValidateSMSOrders>();
        private ValidateSMSOrders m_objSelectedValidatedOrder;
        private SMSOrder m_objSelectedOrder;
        private ProductBarcodeEntity m_objCurrentBarode;
        /// <summary>
        /// Percentage loaded by SetConfigsAsync; only lines whose item type maps to KG use it.
        /// </summary>
        private decimal m_decPickWeightTolerance;
        /// <summary>
        /// Set while a scan is being handled and while the page is hidden, so BarcodeScanned drops
        /// input in both cases.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Pallet numbers already applied during this page model's lifetime; held only in memory,
        /// so it starts empty for each new instance.
        /// </summary>
        private readonly HashSet<long> m_lstAppliedPallets = new HashSet<long>();
        #endregion

        #region Properties
        public int ItemIndex
        {
            get
            {
                return m_intItemIndex;
            }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }
        public bool IsPopup
        {
            get { return this.m_blnIsPopup; }
            set { this.m_blnIsPopup = value; RaisePropertyChanged("IsPopup"); }
        }
        public bool IsPopupUpdate
        {
            get { return this.m_blnIsPopupUpdate; }
            set { this.m_blnIsPopupUpdate = value; RaisePropertyChanged("IsPopupUpdate"); }
        }
        public bool IsPopupProductWeight
        {
            get { return this.m_blnIsPopupProductWeight; }
            set { this.m_blnIsPopupProductWeight = value; RaisePropertyChanged("IsPopupProductWeight"); }
        }
        public bool IsShowAll
        {
            get { return this.m_blnIsShowAll; }
            // The list is rebuilt before the change notification, so bindings see ValidatedOrders
            // and ShowAllText already matching the new mode.
            set { this.m_blnIsShowAll = value; SortOrders(m_blnIsShowAll); RaisePropertyChanged("IsShowAll"); }
        }
        public int PopupHeight
        {
            get { return this.m_intPopupHeight; }
            set { this.m_intPopupHeight = value; RaisePropertyChanged("PopupHeight"); }
        }
        public string PopupTitle
        {
            get { return this.m_strPopupTitle; }
            set { this.m_strPopupTitle = value; RaisePropertyChanged("PopupTitle"); }
        }
        public string ValidatedQty
        {
            get { return this.m_strValidatedQty; }
            set { this.m_strValidatedQty = value; RaisePropertyChanged("ValidatedQty"); }
        }
        public string ValidatedWeight
        {
            get { return this.m_strValidatedWeight; }
            set { this.m_strValidatedWeight = value; RaisePropertyChanged("ValidatedWeight"); }
        }
        public string ShowAllText
        {
            get { return this.m_strShowAllText; }
            set { this.m_strShowAllText = value; RaisePropertyChanged("ShowAllText"); }
        }
        public Entry SelectedEntry
        {
            get { return this.m_objSelectedEntry; }
            set { this.m_objSelectedEntry = value; RaisePropertyChanged("SelectedEntry"); }
        }
        public ObservableRangeCollection<ValidateSMSOrders> ValidatedOrders
        {
            get { return this.m_lstValidatedOrders; }
            set { this.m_lstValidatedOrders = value; RaisePropertyChanged("ValidatedOrders"); }
        }
        /// <summary>
        /// Holds every line of the order; ValidatedOrders is either this same instance or a
        /// filtered copy built from it.
        /// </summary>
        public ObservableRangeCollection<ValidateSMSOrders> AllValidatedOrders
        {
            get { return this.m_lstAllValidatedOrders; }
            set { this.m_lstAllValidatedOrders = value; RaisePropertyChanged("AllValidatedOrders"); }
        }
        public ValidateSMSOrders SelectedValidatedOrder
        {
            get { return this.m_objSelectedValidatedOrder; }
            set { this.m_objSelectedValidatedOrder = value; RaisePropertyChanged("SelectedValidatedOrder"); }
        }

        public SMSOrder SelectedOrder
        {
            get { return this.m_objSelectedOrder; }
            set { this.m_objSelectedOrder = value; RaisePropertyChanged("SelectedOrder"); }
        }
        public ProductBarcodeEntity CurrentBarcode
        {
            get { return this.m_objCurrentBarode; }
            set { this.m_objCurrentBarode = value; RaisePropertyChanged("CurrentBarcode"); }
        }
        #endregion

        #region Barcode Events

        /// <summary>
        /// The busy flag is set before the first await, so a second scan arriving while the first
        /// is processed returns at once; the finally clears the flag even when processing throws.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (m_blnScannerBusy)
            {
                return;
            }
            m_blnScannerBusy = true;
            try
            {
                await ProcessBarcode(strBarcode, strSymbologyName);
            }
            finally
            {
                m_blnScannerBusy = false;
            }
        }
        /// <summary>
        /// Routes a scan by its shape once BarcodeHelper.ParseBarcode accepts it. A code starting
        /// with 00 whose trimmed length is 19 or 20 goes to the pallet path, and any other code
        /// longer than 12 characters is a product. For example, a 20-character code starting with
        /// 00 is a pallet, while a 14-character code is a product even if it starts with 00.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                ProductBarcodeEntity barcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (barcodeEntity != null)
                {
                    int intBarcodeLength = strBarcode.Trim().Length;
                    if (strBarcode.StartsWith("00") && (intBarcodeLength == 19 || intBarcodeLength == 20))
                    {
                        // Valid pallet barcode found
                        await ProcessPalletAsync(barcodeEntity);
                        // Returning inside the try still runs the finally, so ScreenFinished is
                        // called on every route.
                        return;
                    }
                    else if (intBarcodeLength > 12)
                    {
                        // Valid product barcode found
                        CurrentBarcode = barcodeEntity;
                        // CurrentBarcode is set first because FixBarcodeAsync ends by passing
                        // CurrentBarcode, not its argument, on to ProcessProductBarcode.
                        await FixBarcodeAsync(CurrentBarcode);
                        return;
                    }

                    // Codes of 12 characters or fewer end here, and the catch below reports the
                    // alert.
                    throw new AlertException("Invalid Barcode. Please download data if needed.");
                }

                // Reached only when ParseBarcode returns null.
                await Error("Error", "Invalid Pallet Code. Please download data if needed.", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Counts one scanned item against its order line, after FixBarcodeAsync has found or
        /// created the item's transaction and checked that it is not sold or deleted. The line is
        /// found by product code or replacement code and refused if already validated. It then
        /// grows by the piece count for EACH lines, or by one otherwise, and by the item weight.
        /// The transaction is marked sold and the line saved before the list entry is replaced.
        /// </summary>
        private async Task ProcessProductBarcode(ProductBarcodeEntity objBarcode)
        {
            try
            {
                await ScreenLoading("Please wait");

                string strProductCode = objBarcode.ProductCode;
                string strFullBarcode = objBarcode.FullBarcode;
                long lngProductSerialNo = Converters.ConvertToLong(objBarcode.ProductSerialNo);
                decimal decProductWeight = objBarcode.ProductWeight;
                // Default count added per scan for any item type other than EACH.
                int intOrderDetailMultiple = 1;

                if (SelectedOrder == null)
                {
                    throw new AlertException("Please select a Purchase Order!");
                }
                if (strFullBarcode == null) { throw new AlertException("Full barcode returns a null!"); }
                if (strProductCode == null) { throw new AlertException("Product Code from barcode returns a null!"); }
                if (AllValidatedOrders.Count == 0) { throw new AlertException("No Order Details available in this Purchase Order!"); }

                // FirstOrDefault yields null when nothing matches, and IndexOf(null) then gives
                // -1, which the next check turns into an alert.
                ItemIndex = AllValidatedOrders.IndexOf(AllValidatedOrders.
                   Where(i => i.ProductCode == strProductCode || i.ProductReplacementCodes.Contains(strProductCode)).FirstOrDefault());

                if (ItemIndex == -1)
                {
                    throw new AlertException("The Product (" + strProductCode + ") could not be found in the Purchase Order!");
                }

                // make edits to a temp variable, then write to list to avoid inconstistency with screen RaisePropertyChanged
                ValidateSMSOrders tempOrderDetail = AllValidatedOrders[ItemIndex].Clone();
                // Stops a completed line from being counted further; ClearCommand is the way to
                // reset it.
                if (tempOrderDetail.Validated)
                {
                    throw new AlertException("The Product (" + strProductCode + ") has already been validated!");
                }

                if (ReturnItemType(tempOrderDetail.ItemType) == "EACH")
                {
                    // For EACH lines one scan can stand for several pieces, so the count comes
                    // from the transaction's piece total in the database.
                    intOrderDetailMultiple = DBSQLSMSOrderDetail.TransactionPieces(MyDeclaration.SQLConnectionString, strProductCode, lngProductSerialNo);
                }

                tempOrderDetail.ValidatedQty += intOrderDetailMultiple;
                tempOrderDetail.ValidatedWeight += decProductWeight;
                // Must run before the update so the saved row carries the new Validated flag;
                // CheckOrderValidated has no await before its checks, so the flag is already set
                // when it returns.
                CheckOrderValidated(tempOrderDetail);

                // Once the transaction state reads sold, FixBarcodeAsync rejects later scans of
                // the same transaction.
                if (DBSQLTransaction.SetTransactionSoldState(lngProductSerialNo, strProductCode, "sold", true) < 0)
                {
                    throw new AlertException("Unable to set the transaction state!");
                }
                if (DBSQLValidateSMSOrders.UpdateValidatedOrder(MyDeclaration.SQLSMSConnectionString, tempOrderDetail) < 1)
                {
                    throw new AlertException("Unable to update validated order item!");
                }

                // The list entry is replaced only after both database calls succeed, so a thrown
                // alert leaves AllValidatedOrders as it was.
                AllValidatedOrders[ItemIndex] = tempOrderDetail;
                SortOrders(m_blnIsShowAll);

                tempOrderDetail = null;

                EmitSuccess();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");

                // Drops the parsed barcode of the failed scan.
                CurrentBarcode = null;
            }
            finally
            {
                ScreenFinished();

                // Removes focus from the bound entry, if there is one, after every attempt.
                CloseEntry(SelectedEntry);
            }
        }
        /// <summary>
        /// Applies a whole pallet to the order. The barcode must parse as a pallet with a positive
        /// number, and that number must not already be in m_lstAppliedPallets. The database returns
        /// the pallet's summary rows, each with a product code, quantity, weight and piece count.
        /// Every row whose product maps to an unvalidated line adds to that line. Unlike the
        /// product path, no transaction state is changed here.
        /// </summary>
        private async Task ProcessPalletAsync(ProductBarcodeEntity barcodeEntity)
        {
            try
            {
                if (!barcodeEntity.IsPallet)
                {
                    throw new AlertException("Pallet Barcode Invalid!");
                }
                if (barcodeEntity.PalletNo < 1)
                {
                    throw new AlertException("Pallet ID Invalid!");
                }

                long palletID = barcodeEntity.PalletNo;
                palletID.ToString();

                // Stops the same pallet from being counted twice while this page model lives.
                if (m_lstAppliedPallets.Contains(palletID))
                {
                    throw new AlertException("The Pallet (" + palletID.ToString() + ") has already been applied to the order!");
                }

                List<Dictionary<string, object>> listPalletSummary = DBSQLSMSOrder.GetPalletSummary(MyDeclaration.SQLConnectionString, palletID);
                ValidateSMSOrders tempOrderDetail = null;

                // The pallet is accepted only if at least one summary product matches an
                // unvalidated line by its main product code; this check does not look at
                // replacement codes.
                if (CheckPalletExistsInOrder(listPalletSummary))
                {
                    foreach (Dictionary<string, object> dict in listPalletSummary)
                    {
                        // Unlike the guard above, the per-row lookup also matches replacement
                        // codes.
                        ItemIndex = AllValidatedOrders.IndexOf(AllValidatedOrders.
                            Where(i => i.ProductCode == dict["ProductCode"].ToString() || i.ProductReplacementCodes.Contains(dict["ProductCode"].ToString())).FirstOrDefault());

                        if (ItemIndex != -1)
                        {
                            tempOrderDetail = AllValidatedOrders[ItemIndex].Clone();
                            // Rows for lines that are already complete are skipped without a
                            // message, so a pallet can apply only in part.
                            if (tempOrderDetail != null && !tempOrderDetail.Validated)
                            {
                                decimal decQuantity = Converters.ConvertToDecimal(dict["ProductQuantity"].ToString());
                                decimal decWeight = Converters.ConvertToDecimal(dict["ProductWeight"].ToString());

                                if (ReturnItemType(tempOrderDetail.ItemType) == "EACH")
                                {
                                    // For EACH lines the pallet quantity is scaled by pieces per
                                    // transaction; for example, a row with quantity 3 and 12
                                    // transaction pieces adds 36.
                                    decQuantity *= Converters.ConvertToDecimal(dict["TransactionPieces"].ToString());
                                }
                                
                                tempOrderDetail.ValidatedQty += decQuantity;
                                tempOrderDetail.ValidatedWeight += decWeight;
                                CheckOrderValidated(tempOrderDetail);

                                // Each row is saved on its own; if a later row fails, the rows
                                // saved before it keep their updates.
                                if (DBSQLValidateSMSOrders.UpdateValidatedOrder(MyDeclaration.SQLSMSConnectionString, tempOrderDetail) < 1)
                                {
                                    throw new AlertException("Unable to update validated order item!");
                                }

                                // The pallet is recorded only once a row has been written, so a
                                // pallet where no row applied can be scanned again.
                                m_lstAppliedPallets.Add(palletID);
                                AllValidatedOrders[ItemIndex] = tempOrderDetail;
                                SortOrders(m_blnIsShowAll);
                                // EmitSuccess fires once per applied row, not once per pallet.
                                EmitSuccess();
                            }
                        }
                    }
                }
                else
                {
                    throw new AlertException("The Pallet (" + palletID.ToString() + ") does not exist in the order!");
                }

                tempOrderDetail = null;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing pallet barcode!");
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Returns true as soon as one unvalidated line's ProductCode equals the ProductCode of any
        /// summary row. An empty summary, or an order whose matching lines are all validated, gives
        /// false.
        /// </summary>
        private bool CheckPalletExistsInOrder(List<Dictionary<string, object>> listPalletSummary)
        {
            foreach (ValidateSMSOrders objOrderDetail in AllValidatedOrders)
            {
                if (listPalletSummary.Any(x => x["ProductCode"].ToString() == objOrderDetail.ProductCode))
                {
                    if (!objOrderDetail.Validated)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Builds AllValidatedOrders for an order. Saved validation rows are loaded first. Then
        /// each order detail whose ProductID has no saved row gets a fresh row with zero quantity
        /// and weight, stamped with the current time and operator; this method does not write those
        /// rows to the database. It is async void and Init calls it without await, but nothing is
        /// awaited outside the catch, so it runs to completion before Init continues.
        /// </summary>
        private async void GetValidatedOrders(int intOrderID)
        {
            try
            {
                List<SMSOrderDetail> listOrderDetails = DBSQLSMSOrderDetail.GetOrderDetailsByID(MyDeclaration.SQLSMSConnectionString, intOrderID);
                AllValidatedOrders = new ObservableRangeCollection<ValidateSMSOrders>(DBSQLValidateSMSOrders.GetValidatedOrders(MyDeclaration.SQLSMSConnectionString, intOrderID));

                foreach (SMSOrderDetail objOrderDetail in listOrderDetails)
                {
                    // Matching is by ProductID, so a detail that already has a saved row keeps its
                    // saved counts.
                    if (AllValidatedOrders.Where(x => x.ProductID == objOrderDetail.ProductID).FirstOrDefault() == null)
                    {
                        AllValidatedOrders.Add(new ValidateSMSOrders()
                        {
                            OrderID = objOrderDetail.OrderID,
                            ProductID = objOrderDetail.ProductID,
                            ValidatedQty = 0,
                            ValidatedWeight = 0,
                            Validated = false,
                            ValidateOrdersDateTime = DateTime.Now,
                            OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                            ProductCode = objOrderDetail.ProductCode,
                            ProductDescription = objOrderDetail.ProductDescription,
                            ProductReplacementCodes = objOrderDetail.ProductReplacementCodes,
                            ItemType = objOrderDetail.OrderItemType,
                            ItemQty = objOrderDetail.ItemQuantity,
                        });
                    }
                }
                // Applies the current filter to the freshly built list.
                SortOrders(m_blnIsShowAll);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured getting validated orders!");
            }
        }

        /// <summary>
        /// Turns an item type into upper case and maps the long forms KILO and CARTON to KG and
        /// CTN, so callers compare against one spelling; for example, kilo gives KG and each gives
        /// EACH. A null type throws on ToUpper.
        /// </summary>
        private string ReturnItemType(string strItemType)
        {
            switch (strItemType.ToUpper())
            {
                case "KILO":
                    return "KG";
                case "CARTON":
                    return "CTN";
                default:
                    return strItemType.ToUpper();
            }
        }

        /// <summary>
        /// Marks a line complete but never clears the flag. KG lines compare weight against ItemQty
        /// less the tolerance percentage, and every other type compares quantity against ItemQty.
        /// </summary>
        private async void CheckOrderValidated(ValidateSMSOrders objOrder)
        {
            try
            {
                if (ReturnItemType(objOrder.ItemType) == "KG")
                {
                    // Example: ItemQty 20 with a 5 percent tolerance gives 20 - 20 * 5 / 100 = 19,
                    // so a validated weight of 19.2 completes the line while 18.9 does not. With a
                    // tolerance of 0 the full ItemQty is needed.
                    decimal decMinWeight = objOrder.ItemQty - (objOrder.ItemQty * m_decPickWeightTolerance / 100);
                    if (objOrder.ValidatedWeight >= decMinWeight)
                    {
                        objOrder.Validated = true;
                    }
                }
                else
                {
                    // Example: ItemQty 10 needs a validated quantity of at least 10, and 12 also
                    // completes the line.
                    if (objOrder.ValidatedQty >= objOrder.ItemQty)
                    {
                        objOrder.Validated = true;
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured checking validated orders!");
            }
        }
        #endregion

        #region Core Methods

        /// <summary>
        /// Reads the PICKWGTTOLERANCE percentage from the local database. When the key is missing,
        /// a default of 0 is built and inserted on the server, and 0 is used even if that insert
        /// fails. A non-numeric stored value makes Convert.ToDecimal throw, and the catch in Init
        /// reports it.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            Config config = App.Database.GetConfig("PICKWGTTOLERANCE");
            if (config == null)
            {
                config = new Config();
                config.ConfigKey = "PICKWGTTOLERANCE";
                config.ConfigValue = "0";
                config.ConfigDescription = "PICKWGTTOLERANCE - Order picking wgt tolerance in percentage..";
                if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, config) < 1)
                {
                    await Error("Error", "Config table was not updated!");
                }
            }
            m_decPickWeightTolerance = Convert.ToDecimal(config.ConfigValue);
        }
        /// <summary>
        /// Rebuilds ValidatedOrders for the current filter. In show-all mode it points at the
        /// AllValidatedOrders instance itself, so later entry replacements appear directly.
        /// Otherwise it is a new collection of unvalidated lines, which has to be rebuilt after
        /// each change. ShowAllText names the mode the toggle will switch to.
        /// </summary>
        private async void SortOrders(bool blnAll)
        {
            try
            {
                if (blnAll)
                {
                    ShowAllText = "Show Only Non-Valid";
                    ValidatedOrders = AllValidatedOrders;
                }
                else
                {
                    ShowAllText = "Show All";
                    ValidatedOrders = new ObservableRangeCollection<ValidateSMSOrders>(AllValidatedOrders.Where(i => !i.Validated).ToList());
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured sorting orders!");
            }
        }

        /// <summary>
        /// Turns a parsed product barcode into a known stock transaction before counting it. It
        /// requires an EAN and a product code, finds the product locally and the matching order
        /// line, and derives a pack date. It fills a missing weight for KG lines and creates a
        /// transaction when the barcode has no serial or the serial is unknown. It refuses
        /// transactions that are sold or deleted, completes the production and use-by dates, then
        /// hands CurrentBarcode to ProcessProductBarcode.
        /// </summary>
        public async Task FixBarcodeAsync(ProductBarcodeEntity barcode)
        {
            try
            {
                await ScreenLoading("Please wait");

                // The external serial defaults to the serial from the barcode; it is set again
                // after the transaction is resolved if it is still null then.
                if (barcode.ProductExternalSerialNo == null)
                {
                    barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                }

                if (string.IsNullOrWhiteSpace(barcode.ProductEANBarcode))
                {
                    throw new AlertException("The barcode does not contain a valid Product EAN!");
                }

                #region Check if Product Exists on iPhone/iPad

                // An empty product code means the EAN did not resolve to a product;
                // ProductNotFoundException carries a question for the user.
                if (string.IsNullOrWhiteSpace(barcode.ProductCode))
                {
                    throw new ProductNotFoundException("Product (" + barcode.FullBarcode + ") could not be found on your system, would you like to associate the barcode to a product?");
                }

                var objProduct = App.Database.GetProduct(barcode.ProductEANBarcode, true);
                if (objProduct == null)
                {
                    throw new AlertException("The Product could not be found, Please download data if needed.");
                }

                // Sets ItemIndex so that the weight popup and ProcessProductBarcode refer to this
                // line.
                ItemIndex = AllValidatedOrders.IndexOf(AllValidatedOrders.Where(i => (i.ProductCode == barcode.ProductCode || i.ProductReplacementCodes.Contains(barcode.ProductCode))).FirstOrDefault());

                if (ItemIndex == -1)
                {
                    throw new AlertException("The Product (" + barcode.ProductCode + ") could not be found in the Purchase Order!");
                }

                #endregion

                #region Check or Insert and Check Transaction

                DateTime packDateTime = DateTime.Now;
                DateTime currentDateTime = DateTime.Now;

                // The pack date takes its day from PackedDate, or else from ProductionDate, and
                // its time of day from now; with neither, it is simply the current time.
                if (barcode.PackedDate != null)
                {
                    DateTime packDate = (DateTime)barcode.PackedDate;
                    packDateTime = new DateTime(packDate.Year, packDate.Month, packDate.Day, currentDateTime.Hour, currentDateTime.Minute, currentDateTime.Second);
                }
                else if (barcode.ProductionDate != null)
                {
                    DateTime packDate = (DateTime)barcode.ProductionDate;
                    packDateTime = new DateTime(packDate.Year, packDate.Month, packDate.Day, currentDateTime.Hour, currentDateTime.Minute, currentDateTime.Second);
                }

                long lngDefaultBatch = 0;
                lngDefaultBatch = DBSQLBatch.CheckForDefaultBatch(MyDeclaration.SQLConnectionString);

                // KG lines count one item per scan and need a weight. A zero or negative weight
                // falls back to the product's fixed weight, and if there is none the user is asked
                // for one.
                if (ReturnItemType(AllValidatedOrders[ItemIndex].ItemType) == "KG")
                {
                    barcode.ProductQty = 1M;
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

                // The new transaction uses the default batch and the pack date, and its returned
                // serial is written back so the lookup below finds it; an additional-data row is
                // created alongside it.
                if (string.IsNullOrWhiteSpace(barcode.ProductSerialNo))
                {
                    // generated barcodes will not contain a transaction ID
                    barcode.ProductSerialNo = DBSQLTransaction.InsertNewTransaction(
                                                    MyDeclaration.SQLConnectionString,
                                                    barcode.ProductCode,
                                                    barcode.ProductWeight,
                                                    lngDefaultBatch, "", packDateTime);
                    await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, barcode.ProductSerialNo);
                }

                long lngProductSerialNo = Converters.ConvertToLong(barcode.ProductSerialNo);

                // When no transaction matches the barcode, a row is inserted, read back and given
                // its additional-data row; if the read-back still finds nothing, an alert is
                // raised.
                Transaction transaction = DBSQLTransaction.GetTransactionByID(MyDeclaration.SQLConnectionString, barcode);
                if (transaction == null)
                {
                    if (DBSQLTransaction.InsertTransaction(MyDeclaration.SQLConnectionString, barcode, lngDefaultBatch) < 1)
                    {
                        throw new AlertException("Unable to insert Transaction row!");
                    }

                    transaction = DBSQLTransaction.GetTransactionByID(MyDeclaration.SQLConnectionString, barcode);
                    if (transaction == null)
                    {
                        throw new AlertException("Transaction returns a null!");
                    }

                    await DBSQLTransactionAdditional.InsertNew(MyDeclaration.SQLConnectionString, transaction.TransactionID);
                }
                // From here on the barcode's serial is the database transaction ID, whatever the
                // scan carried.
                barcode.ProductSerialNo = transaction.TransactionID.ToString();
                var transactionExternalSerialNo = Converters.ConvertToLong(barcode.ProductSerialNo);

                if (barcode.ProductExternalSerialNo == null)
                {
                    barcode.ProductExternalSerialNo = barcode.ProductSerialNo;
                }

                #endregion

                #region Check Transaction

                string strTransState = transaction.TransactionStateDescription.ToUpper();
                // ToUpper makes the state check ignore case; sold is the state that
                // ProcessProductBarcode requests after counting an item.
                if (strTransState == "SOLD" || strTransState == "DELETE")
                {
                    throw new AlertException("The transaction (" + barcode.ProductSerialNo + ") state has been set as Sold or Delete!");
                }

                #endregion

                #region Check Use By Dates

                // The production date prefers ProductionDate and falls back to PackedDate.
                DateTime? prodDate = barcode.ProductionDate == null ? barcode.PackedDate : barcode.ProductionDate;
                DateTime? useBy = barcode.UseBy;

                if (prodDate != null && useBy != null)
                {
                    barcode.ProductionDate = prodDate;
                }
                // With only a production date, use-by comes from the transaction's expiry offset;
                // for example, an offset of 10 gives a use-by 10 days after production.
                if (prodDate != null && useBy == null)
                {
                    barcode.ProductionDate = prodDate;
                    barcode.UseBy = ((DateTime)prodDate).AddDays(transaction.TransactionExpiryOffset);
                }
                else if (prodDate == null && useBy != null)
                {
                    // With only a use-by date, the production date is set the same offset earlier.
                    barcode.UseBy = (DateTime)useBy;
                    barcode.ProductionDate = ((DateTime)useBy).AddDays(-transaction.TransactionExpiryOffset);
                }
                else
                {
                    barcode.UseBy = transaction.TransactionExpiryDate;
                    barcode.ProductionDate = transaction.TransactionDateTime;
                }

                #endregion

                prodDate = null;
                useBy = null;

                // CurrentBarcode is passed rather than barcode; on the scan path both refer to the
                // same object.
                await ProcessProductBarcode(CurrentBarcode);
            }
            catch (ProductWeightException weightEx) {
                // A missing weight offers the weight popup, and answering Yes opens it for the
                // line at ItemIndex, which was set above.
                if (await Error("Error", weightEx.Message, "Yes", "No"))
                    PopupShow(1);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
        }

        /// <summary>
        /// Shows one of two popups for the line at ItemIndex, so ItemIndex must be a valid index
        /// into AllValidatedOrders. Index 1 asks for a product weight and index 2 edits the
        /// validated quantity and weight. Both flags are cleared first so that only one content
        /// area shows; any other index shows the popup with neither.
        /// </summary>
        public void PopupShow(int intIndex)
        {
            this.IsPopupProductWeight = false;
            this.IsPopupUpdate = false;
            switch (intIndex)
            {
                case 1:
                    this.IsPopupProductWeight = true;
                    this.PopupHeight = 200;
                    this.PopupTitle = "Enter Product Weight (" + AllValidatedOrders[ItemIndex].ProductCode + ")";
                    break;
                case 2:
                    this.IsPopupUpdate = true;
                    this.PopupHeight = 260;
                    this.PopupTitle = AllValidatedOrders[ItemIndex].ProductCode;
                    break;
            }
            this.IsPopup = true;
        }
        public void PopupClose()
        {
            IsPopup = false;
        }
        public void CloseEntry(Entry objEntry)
        {
            if (objEntry != null)
            {
                objEntry.Unfocus();
            }
        }
        public int GetIndexOfOrder(int intIndex)
        {
            return AllValidatedOrders.IndexOf(ValidatedOrders[intIndex]);
        }
        #endregion


        #region Command Methods

        /// <summary>
        /// A new Command is built on each get. It overwrites, rather than adds to, the current
        /// line's quantity and weight with the values typed in the popup.
        /// </summary>
        public Command UpdateValidatedCommand
        {
            get
            {
                return new Command(async () =>
                {
                    await ScreenLoading("Loading...");
                    try
                    {
                        decimal decValQty = Converters.ConvertToDecimal(ValidatedQty);
                        decimal decValWeight = Converters.ConvertToDecimal(ValidatedWeight);
                        // -1 is treated as unparseable input, so a typed value of -1 is also
                        // rejected.
                        if (decValQty == -1)
                        {
                            throw new AlertException("The Validated Quantity is invalid");
                        }
                        if (decValWeight == -1)
                        {
                            throw new AlertException("The Validated Weight is invalid");
                        }

                        ValidateSMSOrders tempOrderDetail = AllValidatedOrders[ItemIndex].Clone();
                        // Completed lines are locked here as on the scan path; ClearCommand resets
                        // them.
                        if (tempOrderDetail.Validated)
                        {
                            throw new AlertException("The Product (" + tempOrderDetail.ProductCode + ") has already been validated!");
                        }

                        tempOrderDetail.ValidatedQty = decValQty;
                        tempOrderDetail.ValidatedWeight = decValWeight;
                        CheckOrderValidated(tempOrderDetail);

                        if (DBSQLValidateSMSOrders.UpdateValidatedOrder(MyDeclaration.SQLSMSConnectionString, tempOrderDetail) < 1)
                        {
                            throw new AlertException("Unable to update validated order item!");
                        }

                        // The popup closes only after the row is saved, so a failure leaves it
                        // open for correction.
                        PopupClose();
                        AllValidatedOrders[ItemIndex] = tempOrderDetail;
                        SortOrders(m_blnIsShowAll);
                        tempOrderDetail = null;
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured updating!");
                    }
                    finally
                    {
                        ScreenFinished();
                        CloseEntry(SelectedEntry);
                    }
                });
            }
        }

        /// <summary>
        /// Clears both inputs before showing the edit popup, so earlier text is not carried over.
        /// </summary>
        public Command EditOrderDetailCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        ValidatedQty = "";
                        ValidatedWeight = "";
                        PopupShow(2);
                    }
                    catch (Exception ex)
                    {
                        await Error("Error", ex.Message, "OK");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// After confirmation, resets the current line: quantity and weight go to zero and
        /// Validated to false, then the row is saved and the list entry replaced.
        /// </summary>
        public Command ClearCommand
        {
            get
            {
                return new Command(async () =>
                {
                    await ScreenLoading("Loading...");
                    try
                    {
                        if (await Alert("Alert", "Are you sure you want to RESET the product (" + AllValidatedOrders[ItemIndex].ProductCode + ") pick?", "Yes", "No"))
                        {
                            ValidateSMSOrders tempOrderDetail = AllValidatedOrders[ItemIndex].Clone();
                            tempOrderDetail.ValidatedQty = 0.0M;
                            tempOrderDetail.ValidatedWeight = 0.0M;
                            tempOrderDetail.Validated = false;

                            await Alert("Alert", "Successfully Reset (" + tempOrderDetail.ProductCode + ") ready to re-pick!", "OK");

                            if (DBSQLValidateSMSOrders.UpdateValidatedOrder(MyDeclaration.SQLSMSConnectionString, tempOrderDetail) < 1)
                            {
                                throw new AlertException("Unable to update validated order item!");
                            }

                            AllValidatedOrders[ItemIndex] = tempOrderDetail;
                            tempOrderDetail = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured clearing data!");
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }
        #endregion


        #region On Override Methods

        /// <summary>
        /// Re-enables scanning whenever the page appears.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Blocks scans while the page is hidden; BarcodeScanned checks the same flag.
            m_blnScannerBusy = true;
        }

        /// <summary>
        /// The steps run in order: the tolerance is loaded before any line is checked, and the
        /// table is ensured before validation rows are read. A create call that returns less than 1
        /// is still accepted if the table exists afterwards.
        /// </summary>
        public async override void Init(object initData)
        {
            base.Init(initData);
            try
            {
                await SetConfigsAsync();

                if (!DBSQLGeneral.TableExists(MyDeclaration.SQLSMSConnectionString, "ValidateOrders"))
                {
                    if (DBSQLValidateSMSOrders.CreateTable(MyDeclaration.SQLSMSConnectionString) < 1 && !DBSQLGeneral.TableExists(MyDeclaration.SQLSMSConnectionString, "ValidateOrders"))
                    {
                        throw new AlertException("Unable to create ValidateOrders Table!");
                    }
                }

                if (initData != null)
                {
                    // Only an SMSOrder starts loading; any other data leaves the list empty.
                    if (initData is SMSOrder)
                    {
                        SelectedOrder = initData as SMSOrder;
                        GetValidatedOrders(SelectedOrder.OrderID);
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured initial load!");
            }
            finally
            {
                ScreenFinished();
            }
        }
    #endregion
    }
}
