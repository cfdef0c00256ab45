/*
 * Handles returning products to stock, for both scanned barcodes and products picked from a list.
 * Scans enter through BarcodeScanned and are parsed. Traceable cartons that carry a serial go
 * through ProcessCarton into ReviveCarton. ReviveCarton uses the PCS and SMS SQL Server
 * connections to update the order note, recall the sub-operation, take the carton off its pallet,
 * log the return and revive the transaction, then adds a ReturnedCarton row to ReturnList.
 * Non-traceable products open a popup, and the quantity or weight entered there flows through
 * ProcessNonTraceable into ReviveNonTraceable, which increases stock at NonTraceableLocation. Init
 * must run first so that the return-location config and both location lists are loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views.Products 
{ 
    public class ProductReturnPageModel : BasePageModel, Interfaces.IBarcodeListener
    {
    #region Barcoder
        /// <summary>
        /// Gate that drops scans while one is still being processed. It is also forced on when the
        /// view disappears and off when it appears, so scans made while the page is hidden are
        /// ignored rather than queued.
        /// </summary>
        private bool m_blnScannerBusy;
        /// <summary>
        /// Called by the scanner listener. A scan that arrives while an earlier one is still
        /// awaited is discarded.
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
                    // Reset in finally so the scanner is released even if processing throws.
                    m_blnScannerBusy = false;
                }
            }
        }

    #endregion Barcoder

        /// <summary>
        /// These backing fields hold the product shown on screen. They are filled by the
        /// SetProductDetails overloads and read by the non-traceable popup.
        /// </summary>
        private string m_strProductCode = "";
        private string m_strProductDescription = "";
        private bool m_blnWeightBased;
        private Product m_pSelectedProduct;
        public string ProductCode
        {
            get
            {
                return m_strProductCode;
            }
            set
            {
                m_strProductCode = value;
                RaisePropertyChanged("ProductCode");
            }
        }
        public string ProductDescription
        {
            get
            {
                return m_strProductDescription;
            }
            set
            {
                m_strProductDescription = value;
                RaisePropertyChanged("ProductDescription");
            }
        }
        public bool WeightBased
        {
            get
            {
                return m_blnWeightBased;
            }
            set
            {
                m_blnWeightBased = value;
                RaisePropertyChanged("WeightBased");
            }
        }
        public Product SelectedProduct
        {
            get
            {
                return m_pSelectedProduct;
            }
            set
            {
                m_pSelectedProduct = value;
                RaisePropertyChanged("SelectedProduct");
                // Setting SelectedProduct has a side effect: it copies the code, description and
                // weight flag into the display properties through the Product overload.
                SetProductDetails(m_pSelectedProduct);
            }
        }

        private ProductBarcodeEntity m_pbeBarcode;
        public ProductBarcodeEntity Barcode
        {
            get
            {
                return m_pbeBarcode;
            }
            set
            {
                m_pbeBarcode = value;
                RaisePropertyChanged("Barcode");
                // Setting Barcode refreshes the display properties the same way through the
                // ProductBarcodeEntity overload. Assigning null leaves the previous details in
                // place because that overload ignores null.
                SetProductDetails(m_pbeBarcode);
            }
        }

        private string m_strPopupTitle = "";
        public string PopupTitle
        {
            get
            {
                return m_strPopupTitle;
            }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }
        private bool m_blnIsPopup;
        public bool IsPopup
        {
            get
            {
                return m_blnIsPopup;
            }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        /// <summary>
        /// PopupNonTraceable turns this on, but PopupClose only clears IsPopup, so this flag stays
        /// true after the first popup.
        /// </summary>
        private bool m_blnIsPopupNonTraceable;
        public bool IsPopupNonTraceable
        {
            get
            {
                return m_blnIsPopupNonTraceable;
            }
            set
            {
                m_blnIsPopupNonTraceable = value;
                RaisePropertyChanged("IsPopupNonTraceable");
            }
        }

        /// <summary>
        /// Label for the popup entry, switched between quantity and weight wording by
        /// SetProductDetails.
        /// </summary>
        private string m_strNonTraceableLabel = "Stock Qty";
        public string NonTraceableLabel
        {
            get
            {
                return m_strNonTraceableLabel;
            }
            set
            {
                m_strNonTraceableLabel = value;
                RaisePropertyChanged("NonTraceableLabel");
            }
        }

        /// <summary>
        /// Raw text from the popup entry. ProcessNonTraceable parses it as a decimal weight or an
        /// integer quantity, depending on WeightBased.
        /// </summary>
        private string m_strNonTraceableQtyWgt = "";
        public string NonTraceableQtyWgt
        {
            get
            {
                return m_strNonTraceableQtyWgt;
            }
            set
            {
                m_strNonTraceableQtyWgt = value;
                RaisePropertyChanged("NonTraceableQtyWgt");
            }
        }

        /// <summary>
        /// Location whose stock is increased for non-traceable returns. It is chosen in Init, and
        /// ProcessNonTraceableCarton rejects the return when it is null.
        /// </summary>
        private PalletLocation m_plNonTraceableLocation;
        public PalletLocation NonTraceableLocation
        {
            get
            {
                return m_plNonTraceableLocation;
            }
            set
            {
                m_plNonTraceableLocation = value;
                RaisePropertyChanged("NonTraceableLocation");
            }
        }

        private List<PalletLocation> m_lstNonTraceableLocations = new List<PalletLocation>();
        public List<PalletLocation> NonTraceableLocations
        {
            get
            {
                return m_lstNonTraceableLocations;
            }
            set
            {
                m_lstNonTraceableLocations = value;
                RaisePropertyChanged("NonTraceableLocations");
            }
        }

        /// <summary>
        /// Taken from the PCSProductReturnLocation config. The setter raises a change only when the
        /// value actually differs.
        /// </summary>
        private bool m_blnIsReturnLocation;
        public bool IsReturnLocation
        {
            get
            {
                return m_blnIsReturnLocation;
            }
            set
            {
                if (m_blnIsReturnLocation != value)
                {
                    m_blnIsReturnLocation = value;

                    RaisePropertyChanged("IsReturnLocation");
                }
            }
        }

        /// <summary>
        /// Written to the transaction by ReviveCarton only when IsReturnLocation is true and this
        /// is not null.
        /// </summary>
        private PalletLocation m_plSelectedPalletLocation;
        public PalletLocation SelectedPalletLocation
        {
            get
            {
                return m_plSelectedPalletLocation;
            }
            set
            {
                m_plSelectedPalletLocation = value;
                RaisePropertyChanged("SelectedPalletLocation");
            }
        }

        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();
        public List<PalletLocation> PalletLocations
        {
            get
            {
                return m_lstPalletLocations;
            }
            set
            {
                m_lstPalletLocations = value;
                RaisePropertyChanged("PalletLocations");
            }
        }

        private List<xAbbreviatedType> m_lstAbbreviatedTypes = new List<xAbbreviatedType>();

        /// <summary>
        /// Reassigned from ReturnList.Count after every insert rather than incremented.
        /// </summary>
        private int m_intTotalScannedCount;
        public int TotalScannedCount
        {
            get
            {
                return m_intTotalScannedCount;
            }
            set
            {
                m_intTotalScannedCount = value;
                RaisePropertyChanged("TotalScannedCount");
            }
        }

        /// <summary>
        /// One row in the returned list. Location is filled only for traceable cartons given a
        /// return location, and stays null for non-traceable rows.
        /// </summary>
        public class ReturnedCarton
        {
            public string ProductCode { get; set; }
            public string ProductDesc { get; set; }
            public decimal ProductQty { get; set; }
            public decimal ProductWgt { get; set; }
            public string Serial { get; set; }
            public string Location { get; set; }
        }

        /// <summary>
        /// Newest entries come first because every row is inserted at index 0.
        /// </summary>
        private ObservableRangeCollection<ReturnedCarton> m_lstReturnList = new ObservableRangeCollection<ReturnedCarton>();
        public ObservableRangeCollection<ReturnedCarton> ReturnList
        {
            get
            {
                return m_lstReturnList;
            }
            set
            {
                m_lstReturnList = value;
                RaisePropertyChanged("ReturnList");
            }
        }

        public Command<string> SearchSerialCommand { get; }
        /// <summary>
        /// Manual serial path, where the entered text is treated as a transaction ID. For example,
        /// entering "12345" a second time is rejected by the duplicate check before any database
        /// call.
        /// </summary>
        private async void SearchSerial(string strText)
        {
            await ScreenLoading("Loading...");

            try
            {
                // Compares the entered text with the Serial strings already stored, which
                // ReviveCarton sets to the transaction ID's ToString().
                if (ReturnList.FirstOrDefault(r => r.Serial == strText) != null)
                {
                    throw new AlertException("Serial No (" + strText + ") has already been scanned!");
                }

                var lngTransactionID = Converters.ConvertToLong(strText);

                // A negative converted value is rejected as an invalid serial before the
                // connections are opened.
                if (lngTransactionID < 0)
                {
                    throw new AlertException("Serial No (" + strText + ") is invalid!");
                }

                // PCS holds transactions, pallets and sub-operations, while SMS holds order
                // details. Both connections are opened before any work and closed in the inner
                // finally.
                using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString),
                                     scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
                {
                    await scConnectionPCS.OpenAsync();
                    await scConnectionSMS.OpenAsync();

                    Transaction othTransaction = null;

                    try
                    {
                        othTransaction = DBSQLTransaction.GetTransactionBySerial(scConnectionPCS, lngTransactionID);
                        if (null == othTransaction)
                        {
                            throw new AlertException("Serial No (" + strText + ") was not found!");
                        }

                        // A negative order ID is normalized to 0, so ReviveCarton skips the
                        // order-note step and logs the return with order ID 0.
                        if (othTransaction.TransactionOrderID < 0)
                        {
                            othTransaction.TransactionOrderID = 0;
                        }

                        // The product is looked up from the transaction's product code. Assigning
                        // it also refreshes the on-screen code, description and weight flag.
                        SelectedProduct = App.Database.GetProduct(othTransaction.ProductCode, true);

                        if (SelectedProduct == null)
                        {
                            throw new AlertException("Product (" + othTransaction.ProductCode + ") was not found!");
                        }

                        // The quantity is fixed at 1 because each serial is a single carton.
                        ReviveCarton(scConnectionPCS, scConnectionSMS,
                                        SelectedProduct.ProductCode, SelectedProduct.ProductDescription, 1, othTransaction.TransactionPieces, othTransaction.TransactionNetWeight,
                                        othTransaction.TransactionID, othTransaction.TransactionNote, othTransaction.TransactionOrderID);
                    }
                    finally
                    {
                        scConnectionPCS.Close();
                        scConnectionSMS.Close();
                    }
                } //using
            }
            catch (Exception error)
            {
                // AlertExceptions thrown above, such as duplicates or serials not found, end up
                // here with the generic title, and the loading screen is cleared in finally.
                await ManageExceptions(error, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command SelectProductCommand { get; set; }
        /// <summary>
        /// Opens the product list. The chosen Product comes back through ReverseInit and is handled
        /// by ProcessProduct.
        /// </summary>
        private async void SelectProduct()
        {
            await CoreMethods.PushPageModel<ProductPageModel>(true);
        }

        /// <summary>
        /// Routes a scan. Barcodes that fail to parse are rejected. Traceable barcodes need a
        /// serial and go to ProcessCarton, and non-traceable ones open the popup.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            await ScreenLoading("Loading...");

            try
            {
                // Clearing Barcode does not blank ProductCode or the other display fields, since
                // the setter's overload ignores null.
                Barcode = null;

                var pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbologyName, true);

                if (pbeBarcode != null)
                {
                    Barcode = pbeBarcode;

                    if (Barcode.ProductTraceble == true)
                    {
                        if (Barcode.HasSerialNo == true)
                        {
                            await ProcessCarton(Barcode);
                        }
                        else
                        {
                            throw new AlertException("Barcode is invalid, requires serial no!");
                        }
                    }
                    else
                    {
                        // The popup reads ProductCode and WeightBased, which were just set by the
                        // Barcode setter above.
                        PopupNonTraceable();
                    }
                }
                else
                {
                    throw new AlertException("Barcode is invalid!");
                }
            }
            catch (Exception error)
            {
                await ManageExceptions(error, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Scanner counterpart of SearchSerial. It finds the transaction row from the barcode
        /// entity rather than from a numeric serial. Its exceptions propagate to the catch in
        /// ProcessBarcode.
        /// </summary>
        private async Task ProcessCarton(ProductBarcodeEntity pbeBarcode)
        {
            // The barcode's serial number is compared with the stored Serial strings, which hold
            // transaction IDs.
            if (ReturnList.FirstOrDefault(r => r.Serial == pbeBarcode.ProductSerialNo) != null)
            {
                throw new AlertException("Serial No (" + pbeBarcode.ProductSerialNo + ") has already been scanned!");
            }

            using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString),
                                    scConnectionSMS = new SqlConnection(MyDeclaration.SQLSMSConnectionString))
            {
                await scConnectionPCS.OpenAsync();
                await scConnectionSMS.OpenAsync();
                try
                {
                    var oRow = await DBSQLTransaction.FindTransactionReadAsync(scConnectionPCS, pbeBarcode);

                    if (oRow != null)
                    {
                        // Columns are read by name from the returned row and converted from their
                        // string form through Converters.
                        var strProductCode = oRow["fldProductCode"].ToString();
                        var strTransactionID = oRow["fldTransactionID"].ToString();
                        var strTransactionNote = oRow["fldTrasnactionNote"].ToString();

                        var lngTransactionID = Converters.ConvertToLong(strTransactionID);
                        // A scanned carton always counts as one unit.
                        var intProductQty = 1;
                        var intTransactionPieces = Converters.ConvertToInteger(oRow["fldTransactionPieces"].ToString());
                        var decTransactionNetWeight = Converters.ConvertToDecimal(oRow["fldTransactionNetWeight"].ToString());
                        var intTransactionOrderID = Converters.ConvertToInteger(oRow["fldTransactionOrderID"].ToString());

                        // Same normalization as the manual path: a negative order ID becomes 0, so
                        // no order note is touched.
                        if (intTransactionOrderID < 0)
                        {
                            intTransactionOrderID = 0;
                        }

                        SelectedProduct = App.Database.GetProduct(strProductCode, true);

                        if (SelectedProduct == null)
                        {
                            throw new AlertException("Product (" + strProductCode + ") was not found!");
                        }

                        ReviveCarton(scConnectionPCS, scConnectionSMS, 
                                        SelectedProduct.ProductCode, SelectedProduct.ProductDescription, intProductQty, 
                                        intTransactionPieces, decTransactionNetWeight, 
                                        lngTransactionID, strTransactionNote, intTransactionOrderID);

                        // Success feedback is given only once ReviveCarton has finished without
                        // throwing.
                        EmitSuccess();
                    }
                    else
                    {
                        throw new AlertException("Serial No (" + pbeBarcode.ProductSerialNo + ") not found!");
                    }
                }
                finally
                {
                    scConnectionPCS.Close();
                    scConnectionSMS.Close();
                }
            }

            return;
        }

        /// <summary>
        /// Uses only the PCS connection. The location check happens after the connection opens, and
        /// an exception thrown there propagates to ProcessNonTraceable.
        /// </summary>
        private async Task ProcessNonTraceableCarton(string strProductCode, string strProductDesc, int intQty, decimal decWgt, bool blnWeightBased)
        {
            using (SqlConnection scConnectionPCS = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnectionPCS.OpenAsync();

                if (NonTraceableLocation == null)
                {
                    throw new AlertException("Location has not been selected!");
                }

                ReviveNonTraceable(scConnectionPCS, strProductCode, strProductDesc, intQty, decWgt, blnWeightBased);

                EmitSuccess();

                scConnectionPCS.Close();
            }

            return;
        }

        /// <summary>
        /// Fixed sequence on the open connections: order note (SMS), sub-operation recall, pallet
        /// detach, return log, transaction revival, optional location update, then the list insert.
        /// The instruction text records which of the recall and detach steps took effect.
        /// </summary>
        private void ReviveCarton(SqlConnection scConnectionPCS, SqlConnection scConnectionSMS, 
                                      string strProductCode, string strProductDesc, int intQty, 
                                      int intPieces, decimal decWeight, 
                                      long lngTransactionID, string strTransactionNote, int intOrderID)
        {
            // Transaction ID
            var strTransactionID = lngTransactionID.ToString();

            var strInstructions = "";
            var lstInstructions = new List<string>();

            // Order Note

            if (intOrderID > 0)
            {
                // The order note is read only for a positive order ID. When non-blank, a "SERIAL
                // NO" entry carrying the transaction ID and "R" is placed in front of it and
                // written back.
                var strOrderNote = DBSQLSMSOrderDetail.GetNote(scConnectionSMS, intOrderID, strProductCode);
                if (!string.IsNullOrWhiteSpace(strOrderNote))
                {
                    // Insert String Infront
                    strOrderNote = Utility.InsertNoteInfront("SERIAL NO", strTransactionID, "R", strOrderNote);

                    DBSQLSMSOrderDetail.UpdateNote(scConnectionSMS, intOrderID, strProductCode, strOrderNote);
                }
            }

            // SubOp
            var lngSubOpID = DBSQLSubOperation.GetSubOpID(scConnectionPCS, strTransactionID);
            // A value of -1 or lower means no sub-operation was found. Otherwise the deleted
            // sub-operation is recalled and its ID is recorded.
            if (lngSubOpID > -1)
            {
                //Revive SubOp
                DBSQLSubOperationDeleted.RecallSubOp(scConnectionPCS, lngSubOpID);
                lstInstructions.Add(string.Format("Subop ID: ({0})", lngSubOpID));
            }

            // Detrans Pallet
            var lngPalletID = DBSQLPalletDetail.CheckPalletDetail(scConnectionPCS, lngTransactionID);
            // A value above -1 means the carton sits on a pallet. Its detail row is removed, the
            // pallet is updated and the pallet ID is recorded.
            if (lngPalletID > -1)
            {
                DBSQLPalletDetail.DeletePalletDetail(scConnectionPCS, lngPalletID, lngTransactionID);

                //Update Pallet table ( Break Pallet )
                DBSQLPallet.FullPalletUpdate(scConnectionPCS, lngPalletID);

                lstInstructions.Add(string.Format("Pallet ID: ({0})", lngPalletID));
            }

            // Instructions
            if (lstInstructions.Count > 0)
            {
                // For example, sub-op 77 and pallet 5 give "Subop ID: (77), Pallet ID: (5)". With
                // neither, the text stays empty.
                strInstructions = string.Join(", ", lstInstructions);
            }

            // Log Product Return
            DBSQLProductReturn.Insert(scConnectionPCS, intOrderID, strProductCode, lngTransactionID, strInstructions);

            // Revive Transaction
            DBSQLTransaction.ReviveTransaction(scConnectionPCS, lngTransactionID);

            // Serial holds the transaction ID's decimal string, which is what both duplicate
            // checks compare against.
            var oCarton = new ReturnedCarton()
            {
                ProductCode = strProductCode,
                ProductDesc = strProductDesc,
                ProductQty = intQty,
                ProductWgt = decWeight,
                Serial = strTransactionID,
            };

            // The location is written to the database and shown on the row only when the config
            // enables it and a location is selected.
            if (IsReturnLocation && SelectedPalletLocation != null)
            {
                DBSQLTransactionAdditional.UpdateLocation(scConnectionPCS, lngTransactionID, SelectedPalletLocation.PalletLocationID);

                oCarton.Location = SelectedPalletLocation.PalletLocationDescription;
            }

            // Add Scanned Item
            ReturnList.Insert(0, oCarton);

            TotalScannedCount = ReturnList.Count;
        }

        /// <summary>
        /// Handles a product picked from the list. Traceable products prompt for a serial and run
        /// SearchSerial without awaiting it. Non-traceable products open the quantity or weight
        /// popup.
        /// </summary>
        private async void ProcessProduct(Product pProduct)
        {
            SelectedProduct = pProduct;

            if (SelectedProduct.ProductTraceble == true)
            {
                string strSerial = await Input("Traceable Product (" + SelectedProduct.ProductCode + ")", "Please enter a serial number...", "Serial Number", null, "Ok", "Cancel", "");

                // An empty answer skips the lookup, so nothing is returned.
                if (!strSerial.IsEmpty())
                {
                    SearchSerial(strSerial);
                }
            }
            else
            {
                PopupNonTraceable();
            }
        }

        //POPUP
        public void PopupClose()
        {
            IsPopup = false;
        }

        /// <summary>
        /// Shows the non-traceable popup using the current ProductCode. The entry starts at "0" for
        /// weight-based products and "1" for quantity-based ones.
        /// </summary>
        public void PopupNonTraceable()
        {
            IsPopup = true;
            IsPopupNonTraceable = true;

            PopupTitle = "Non-Traceable Product (" + this.ProductCode + ")";

            if (WeightBased)
            {
                NonTraceableQtyWgt = "0";
            }
            else
            {
                NonTraceableQtyWgt = "1";
            }
        }

        public Command ProcessNonTraceableCommand { get; set; }
        /// <summary>
        /// Only the field matching WeightBased is parsed, and the other keeps its default. For
        /// example, a weight-based entry of "2.5" gives decWgt 2.5 while intQty stays 1.
        /// </summary>
        private async void ProcessNonTraceable()
        {
            int intQty = 1;
            decimal decWgt = 0.0M;

            try
            {
                if (WeightBased)
                {
                    decWgt = Converters.ConvertToDecimal(NonTraceableQtyWgt);
                }
                else
                {
                    intQty = Converters.ConvertToInteger(NonTraceableQtyWgt);
                }

                await ProcessNonTraceableCarton(ProductCode, ProductDescription, intQty, decWgt, WeightBased);
            }
            catch (Exception error)
            {
                // Parse or database errors are reported without the generic title. The popup is
                // closed in finally either way.
                await ManageExceptions(error);
            }
            finally
            {
                PopupClose();
            }
        }

        /// <summary>
        /// A null product is ignored, so existing details stay on screen.
        /// </summary>
        private async void SetProductDetails(Product pProduct)
        {
            try
            {
                if (pProduct != null)
                {
                    ProductCode = pProduct.ProductCode;
                    ProductDescription = pProduct.ProductDescription;

                    // WeightBased is reset first so the previous product's flag does not carry
                    // over when ProductWeightBase has no value.
                    WeightBased = false;
                    if (pProduct.ProductWeightBase.HasValue)
                    {
                        WeightBased = pProduct.ProductWeightBase.Value;
                    }

                    if (WeightBased)
                    {
                        NonTraceableLabel = "Stock Weight";
                    }
                    else
                    {
                        NonTraceableLabel = "Stock Qty";
                    }
                }
            }
            catch (Exception error)
            {
                await ManageExceptions(error);
            }
        }

        /// <summary>
        /// Same as the Product overload but fed from a parsed barcode. Null is ignored here too.
        /// </summary>
        private async void SetProductDetails(ProductBarcodeEntity pProduct)
        {
            try
            {
                if (pProduct != null)
                {
                    ProductCode = pProduct.ProductCode;
                    ProductDescription = pProduct.ProductDescription;

                    WeightBased = false;
                    if (pProduct.ProductWeightBase.HasValue)
                    {
                        WeightBased = pProduct.ProductWeightBase.Value;
                    }
                    if (WeightBased)
                    {
                        NonTraceableLabel = "Stock Weight";
                    }
                    else
                    {
                        NonTraceableLabel = "Stock Qty";
                    }
                }
            }
            catch (Exception error)
            {
                await ManageExceptions(error);
            }
        }

        /// <summary>
        /// Reads the return-location flag from the local database. When it is missing, a "FALSE"
        /// entry is inserted into SQL Server. If that insert reports fewer than one row, an alert
        /// is shown, but the default is still used.
        /// </summary>
        private async Task SetConfigsAsync()
        {
            using (var scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    var configProductReturnLocation = App.Database.GetConfig("PCSProductReturnLocation");
                    if (configProductReturnLocation == null)
                    {
                        configProductReturnLocation = new Config()
                        {
                            ConfigKey = "PCSProductReturnLocation",
                            ConfigValue = "FALSE",
                            ConfigDescription = "PCSProductReturnLocation - Return product location."
                        };

                        if (await DBSQLConfig.InsertConfigAsync(scConnection, configProductReturnLocation) < 1)
                        {
                            await Alert("Error", "Config table was not updated!", "OK");
                        }
                    }

                    // Convert.ToBoolean accepts "True" or "False" in any case and throws
                    // FormatException for other text. That exception is caught in Init.
                    IsReturnLocation = Convert.ToBoolean(configProductReturnLocation.ConfigValue);
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }


        /// <summary>
        /// Binds the three commands exposed to the view.
        /// </summary>
        public ProductReturnPageModel()
        {
            SearchSerialCommand = new Command<string>(SearchSerial);
            ProcessNonTraceableCommand = new Command(ProcessNonTraceable);
            SelectProductCommand = new Command(SelectProduct);
        }

        /// <summary>
        /// Loads the config and location lists under the loading screen. Errors are reported, and
        /// the screen is cleared in finally.
        /// </summary>
        public override async void Init(object initData)
        {
            await ScreenLoading("Loading...");

            base.Init(initData);

            try
            {
                // Configs
                await SetConfigsAsync();

                m_lstAbbreviatedTypes = await App.Database.GetxAbbreviatedTypes();

                PalletLocations = App.Database.GetPalletLocations();

                NonTraceableLocations = App.Database.GetPalletLocations();
                if (NonTraceableLocations.Count > 0)
                {
                    // Prefers the device's default location and falls back to the first entry. An
                    // empty list leaves the location null, which makes non-traceable returns fail
                    // with "Location has not been selected!".
                    NonTraceableLocation = NonTraceableLocations.FirstOrDefault(i => i.PalletLocationID == AppSettings.Instance.DefaultPalletLocationID);

                    if (NonTraceableLocation == null)
                    {
                        NonTraceableLocation = NonTraceableLocations[0];
                    }
                }
            }
            catch (Exception error)
            {
                await ManageExceptions(error, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }

            return;
        }

        /// <summary>
        /// Only a Product returned from the product page is handled. Any other returned data is
        /// ignored.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {
                if (returnedData is Product)
                {
                    var product = returnedData as Product;

                    ProcessProduct(product);
                }
            }
            catch (Exception error)
            {
                await ManageExceptions(error);
            }

            return;
        }

        /// <summary>
        /// Reopens scanning when the page becomes visible.
        /// </summary>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = false;
        }
        /// <summary>
        /// Blocks scanning while the page is hidden.
        /// </summary>
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnScannerBusy = true;
        }

        /// <summary>
        /// Increases stock at NonTraceableLocation by weight or by quantity through
        /// Helpers.NonTraceable, which returns the transactions it created. Each one is logged with
        /// the note and shown as its own row with quantity 1 and that transaction's weight.
        /// </summary>
        private void ReviveNonTraceable(SqlConnection scConnectionPCS, string strProductCode, string strProductDesc, int intQty, decimal decWeight, bool blnWeightBased)
        {
            List<Helpers.NonTraceable.Transaction> lstTransactions = new List<Helpers.NonTraceable.Transaction>();
            string strNote;
            if (blnWeightBased)
            {
                lstTransactions = Helpers.NonTraceable.IncreaseStockByWeight(scConnectionPCS, strProductCode, NonTraceableLocation.PalletLocationID, decWeight, AppSettings.Instance.Operator.OperatorCode, AppSettings.Instance.DeviceName,null);
                // The note records the product, the location and the amount returned. For example,
                // a weight of 2.5 gives "...with Weight (2.5)".
                strNote = string.Format("Returned Non-Traceable Product ({0}) in Location ({1}) with Weight ({2})", strProductCode, NonTraceableLocation.FullPalletDescription, decWeight);
            }
            else
            {
                lstTransactions = Helpers.NonTraceable.IncreaseStockByQty(scConnectionPCS, strProductCode, intQty, AppSettings.Instance.Operator.OperatorCode, NonTraceableLocation.PalletLocationID,AppSettings.Instance.DeviceName, null);
                strNote = string.Format("Returned Non-Traceable Product ({0}) in Location ({1}) with Qty ({2})", strProductCode, NonTraceableLocation.FullPalletDescription, intQty);
            }

            foreach (var tran in lstTransactions)
            {
                // Logged with order ID -1, whereas ReviveCarton passes zero or a positive order
                // ID.
                DBSQLProductReturn.Insert(scConnectionPCS, -1, strProductCode, tran.TransactionID, strNote);

                var oCarton = new ReturnedCarton()
                {
                    ProductCode = strProductCode,
                    ProductDesc = strProductDesc,
                    ProductQty = 1,
                    ProductWgt = tran.TransactionWeight,
                    Serial = tran.TransactionID.ToString()
                };

                // Add Scanned Item
                ReturnList.Insert(0, oCarton);

                // The count is refreshed after each row, so it matches ReturnList.Count when the
                // loop ends.
                TotalScannedCount = ReturnList.Count;
            }
        }
    }
}
