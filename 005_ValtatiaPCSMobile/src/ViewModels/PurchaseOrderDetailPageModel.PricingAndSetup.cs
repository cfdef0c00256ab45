/*
 * Turns scanned barcodes into product lookup codes, prepares an order's SQL Server data, and works
 * out the price, best-before offset, package and fresh flag for order lines. The setup methods
 * take an open SqlConnection and store their results in fields shared with the rest of the class,
 * such as the m_dt schema tables, IsTransactionAdditional and the site-transfer flags. The pallet
 * methods keep the current pallet in the local App.Database, keyed by the selected order, so a
 * pallet can be restored later. GetOffset fills a line's CurrentProductExpiry when it is missing,
 * so calling it first lets GetPackage and GetFresh use that selection.
 */
using Acr.UserDialogs;
using Valtatia.Barcoding.Parsing;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        #region Methods
        /// <summary>
        /// Manages de-embedding and product lookup of an ean128 line item.
        /// </summary>
        /// <param name="strFullBarcode"></param>
        /// <param name="strSymbolName"></param>
        /// <returns></returns>
        public string ReturnBarcode(string strFullBarcode, string strSymbolName)
        {
            string strGenericBarcode = "";
            // Only the trimmed length picks the branch: 14 or fewer characters (for example a
            // 13-digit code) take the EAN13 path, and anything longer is parsed as EAN128. The
            // untrimmed string is what gets passed on to either parser.
            if (strFullBarcode.Trim().Length <= 14)
            {
                //This is an EAN13
                EAN13Parser ean13 = new EAN13Parser(strFullBarcode, MyDeclaration.PriceEmbeddedBarcodeFormat, strSymbolName);
                string strProductCode = ean13.ProductCode;
                // A ConvertToLong result of -1 is treated as an invalid product code and raises an
                // AlertException rather than returning an empty code.
                if (strProductCode.ConvertToLong() != -1)
                {
                    //valid ean13
                    strGenericBarcode = strProductCode;
                }
                else
                {
                    //invalid ean13
                    throw new AlertException("Invalid Barcode, EAN13 Barcode is invalid!");
                }
            }
            else
            {
                //This is an EAN128
                EAN128 ean128 = BarcodeHelper.GetEAN128(strFullBarcode);
                // A null value becomes "", so a barcode that has a GTIN but no value returns an
                // empty string.
                string strBarcode = ean128.ValueBarcodeWOCheckDigit ?? "";
                // If a GTIN is present, the value without its check digit is returned. Otherwise
                // the whole scanned string is returned unchanged for the lookup.
                if (ean128.HasGTIN)
                {
                    strGenericBarcode = strBarcode;
                }
                else
                {
                    strGenericBarcode = strFullBarcode;
                }
            }
            return strGenericBarcode;
        }
        /// <summary>
        /// Checks existence of line items in the current Purchase Order.
        /// </summary>
        public async void CheckNoPoItems()
        {
            // The method is async void, so callers cannot await it or catch its errors; every
            // exception is handled here through ManageExceptions.
            try
            {
                // No Po and no item
                if (SelectedPurchaseOrder != null)
                    if (SelectedPurchaseOrder.IsNoPO && OrderDetailList.Count < 1)
                    {
                        if (await YesNoMessage("No Line Items", "Purchase Order (" + SelectedPurchaseOrder.OrderNumber + ")" + " has no line items. Do you wish to remove the order?", "Yes", "No"))
                        {
                            // Deletes through the configured connection string. The view model's
                            // selected order and lists are not cleared here.
                            await DBSQLOrder.Delete(AppSettings.Instance.SQLConnectionString, SelectedPurchaseOrder.OrderID);
                        }

                    }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }

        }
        /// <summary>
        /// Cached PalletID for Wondering.
        /// </summary>
        /// <returns></returns>
        private async Task SavePalletID()
        {
            // Does nothing unless the SavePalletID setting is on and an order is selected.
            if (AppSettings.Instance.SavePalletID && SelectedPurchaseOrder != null)
            {
                await App.Database.CachePalletID(PalletNo, SelectedPurchaseOrder.OrderID);
            }
        }
        /// <summary>
        /// Retrieves Cached PalletID for Wondering.
        /// </summary>
        /// <returns></returns>
        private async Task GetPalletID()
        {
            if (AppSettings.Instance.SavePalletID && SelectedPurchaseOrder != null)
            {
                // A cached pallet restores the pallet state shown on screen. For example, PalletNo
                // "P12" sets the button text to "(P12)\nComplete" and marks the pallet as created.
                Pallet pallet = await App.Database.GetCachedPallet(SelectedPurchaseOrder.OrderID);
                if (pallet != null)
                {
                    CurrentPallet = pallet;
                    PalletNo = CurrentPallet.PalletID;
                    CreatePallet = string.Format("({0})\nComplete", PalletNo);
                    PalletCreated = true;
                }
            }
        }
        /// <summary>
        /// Deletes the CachedPalletID.
        /// </summary>
        private async Task UnSavePalletID()
        {
            if (AppSettings.Instance.SavePalletID && SelectedPurchaseOrder != null)
            {
                // The delete is keyed on the current PalletNo and order ID, so PalletNo must still
                // hold the cached value when this runs.
                await App.Database.DeleteCachedPalletID(PalletNo, SelectedPurchaseOrder.OrderID);
            }
        }
        /// <summary>
        /// Manages the DataTable Schema.
        /// </summary>
        /// <param name="scConnection"></param>
        private void LoadTableSchema(SqlConnection scConnection)
        {
            // Caches the table schemas in fields that the rest of the class uses when it builds
            // rows for these tables.
            m_dtTransactions = DBSQLGeneral.GetTableSchema(scConnection, "TRANSACTION");
            m_dtXStock = DBSQLGeneral.GetTableSchema(scConnection, "xStock");
            m_dtReceiveOrder = DBSQLGeneral.GetTableSchema(scConnection, "ReceiveOrder");

            // MobileLabelPrintJobs is optional. When the table is missing, m_dtMobilePrinting
            // keeps whatever value it already had.
            if (DBSQLGeneral.TableExists(scConnection, "MobileLabelPrintJobs")) m_dtMobilePrinting = DBSQLGeneral.GetTableSchema(scConnection, "MobileLabelPrintJobs");

            m_dtPalletDetails = DBSQLGeneral.GetTableSchema(scConnection, "PalletDetails");
            m_dtBatchDetails = DBSQLGeneral.GetTableSchema(scConnection, "BatchDetails");
            m_dtKills = DBSQLGeneral.GetTableSchema(scConnection, "KILL");
        }
        /// <summary>
        /// Manages the Changes to SQL DataTables
        /// </summary>
        /// <param name="scConnection"></param>
        /// <returns></returns>
        private async Task UpdateColumnTables(SqlConnection scConnection)
        {
            // Each column is checked before it is added, so running this again on a database that
            // is already up to date changes nothing.
            if (!DBSQLGeneral.CheckColumnExists(scConnection, "OrderDetail", "SaleOrderID"))
            {
                DBSQLGeneral.AddColumn(scConnection, "OrderDetail", "SaleOrderID", "bigint", "NULL");
            }

            // The flag is recorded for the rest of the class, and the TransactionAdditional
            // columns are touched only when that table exists.
            IsTransactionAdditional = DBSQLGeneral.TableExists(scConnection, "TransactionAdditional");
            if (IsTransactionAdditional)
            {
                if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "fldPreviousLocationID"))
                {
                    DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "fldPreviousLocationID", "numeric(18, 0)", "null");
                }
                if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "fldOperatorCode"))
                {
                    DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "fldOperatorCode", "int", "null");
                }
                if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalGroup"))
                {
                    DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalGroup", "uniqueidentifier", "null");
                }
                if (!DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", "TransactionAdditionalStatus"))
                {
                    DBSQLGeneral.AddColumn(scConnection, "TransactionAdditional", "TransactionAdditionalStatus", "nvarchar(50)", "null");
                }
                // The schema is read after the columns are added, so the cached table includes
                // them.
                m_dtTransactionAdditional = DBSQLGeneral.GetTableSchema(scConnection, "TransactionAdditional");

            }
            // The PalletRemote columns are checked and added with the async helpers, and only when
            // that table exists.
            if (await DBSQLGeneral.TableExistsAsync(scConnection, "PalletRemote"))
            {
                if (!await DBSQLGeneral.CheckColumnExistsAsync(scConnection, "PalletRemote", "PalletRemoteSupplierCode"))
                {
                    await DBSQLGeneral.AddColumnAsync(scConnection, "PalletRemote", "PalletRemoteSupplierCode ", "VARCHAR(200)", "NULL");
                }
                if (!await DBSQLGeneral.CheckColumnExistsAsync(scConnection, "PalletRemote", "PalletRemoteExternalSerial"))
                {
                    await DBSQLGeneral.AddColumnAsync(scConnection, "PalletRemote", "PalletRemoteExternalSerial", "VARCHAR(250)", "NULL");
                }
            }
        }
        /// <summary>
        /// ## Customer Implemntation ##
        /// Manages unique customer settings.
        /// </summary>
        /// <param name="scConnection"></param>
        private void CustomerConfig(SqlConnection scConnection)
        {

            // For CyreBex, the order's own location is used when its name contains "PROJECT" in
            // any letter case, matched exactly against the location description. Otherwise the
            // device's MyLocationID is used. FirstOrDefault leaves SelectedPalletLocation null
            // when nothing matches.
            if (IsCyreBex)
            {
                string strLocation = DBSQLOrder.GetOrderLocation(scConnection, SelectedPurchaseOrder.OrderID);
                if (strLocation.ToUpper().Contains("PROJECT"))
                {
                    SelectedPalletLocation = PalletLocationList.Where((x) => { return x.PalletLocationDescription == strLocation; }).FirstOrDefault();
                }
                else
                {
                    SelectedPalletLocation = PalletLocationList.Where((x) => { return x.PalletLocationID == AppSettings.Instance.MyLocationID; }).FirstOrDefault();
                }
            }
            else
            {
                // Matches the default location by description, ignoring letter case through
                // ToUpper on both sides.
                SelectedPalletLocation = PalletLocationList.Where((x) => { return x.PalletLocationDescription.ToUpper().Equals(m_strDefaultLocation.ToUpper()); }).FirstOrDefault();
                if (IsPromptLocation)
                {
                    // The location prompt is shown only for non-CyreBex setups, after the default
                    // has been chosen, so the default is the preselected value.
                    PopupShow(5);
                }
            }
        }
        /// <summary>
        /// Checks if currecnt supplier is a mobile server set with DB.
        /// </summary>
        /// <param name="scConnection"></param>
        private void CheckSiteTransfer(SqlConnection scConnection)
        {
            if (AppSettings.Instance.SiteTransferEnabled)
            {
                // Starting as remote means that a database without the DBSynchIsRemote column is
                // treated as not single-database.
                bool blnIsRemote = true; //stops erros when column misisng
                string strRemoteSite = DBSQLXDBSynch.RemoteSite(scConnection);
                if (DBSQLGeneral.CheckColumnExists(scConnection, "xDBSynch", "DBSynchIsRemote"))
                {
                    blnIsRemote = DBSQLXDBSynch.IsRemote(scConnection);
                }
                if (string.IsNullOrWhiteSpace(strRemoteSite))
                {
                    m_blnSiteTransfer = false;
                }
                else
                {
                    // Site transfer applies when the remote site name equals the supplier name
                    // ignoring case, for example "North" and "NORTH".
                    m_blnSiteTransfer = strRemoteSite.ToUpper() == SelectedPurchaseOrder.SupplierName.ToUpper();
                }
                // The single-database flag is simply the inverse of the remote flag.
                m_blnSiteTransferSingleDatabase = !blnIsRemote;
            }
            else
            {
                // With site transfer turned off, both flags are cleared so that no value from an
                // earlier order carries over.
                m_blnSiteTransfer = false;
                m_blnSiteTransferSingleDatabase = false;
            }
        }
        /// <summary>
        /// Retrieves the current price from ProductCard or Barcode.
        /// </summary>
        /// <param name="strProduct"></param>
        /// <param name="pbeBarcode"></param>
        /// <returns></returns>
        public decimal GetPrice(string strProduct, ProductBarcodeEntity pbeBarcode = null)
        {
            // The price comes from the first source with a value above zero: the order line's unit
            // price, then the barcode price (only when a barcode is passed), then the product
            // cost. For example, a line at 0 and a barcode at 4.50 gives 4.50.
            OrderDetail odPrice = null;
            Databases.Models.Product products = null;

            decimal price = 0;

            products = App.Database.GetProduct(strProduct, true);
            // Takes the first order line whose product code matches, ignoring case.
            odPrice = OrderDetailList.Where(i => i.ProductCode.Equals(strProduct, StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
            if (odPrice != null)
            {
                price = odPrice.OrderDetailUnitPrice;
            }
            // A zero or negative line price counts as unset and moves on to the fallbacks.
            if (price <= 0)
            {
                if (pbeBarcode != null)
                {
                    if (pbeBarcode.BarcodePrice.HasValue) price = pbeBarcode.BarcodePrice.Value;
                    if (price <= 0)
                    {
                        if (products.ProductCost.HasValue) price = products.ProductCost.Value;
                    }
                }
                else
                {
                    if (products.ProductCost != null)
                    {
                        price = products.ProductCost.Value;
                    }
                }
            }
            // Returns 0 when none of the sources gives a positive value.
            return price;
        }
        /// <summary>
        /// Refactored GetOffset with purchase order offset settings.
        /// </summary>
        /// <param name="odDetail"></param>
        /// <param name="blnFrozon"></param>
        /// <param name="scConnection"></param>
        /// <param name="stTransaction"></param>
        /// <returns></returns>
        public async Task<int> GetOffset(OrderDetail odDetail, bool blnFrozon = false, SqlConnection scConnection = null, SqlTransaction stTransaction = null)
        {
            int intOffSet = 0;
            // With prompting on, the line's cached expiry choice comes first; SelectProductExpiry
            // is awaited only when none is cached yet. If there is still no choice, the database
            // offset is used.
            if (AppSettings.Instance.PurchaseOrderPromptPackageOffset)
            {
                if (odDetail.CurrentProductExpiry == null) odDetail.CurrentProductExpiry = await SelectProductExpiry(odDetail.ProductCode);
                if (odDetail.CurrentProductExpiry != null)
                {
                    intOffSet = odDetail.CurrentProductExpiry.fldProductBestBeforeOffset;
                }
                else
                {
                    intOffSet = DBSQLProductExpiry.GetOffset(odDetail.ProductCode, blnFrozon, scConnection, stTransaction);
                }
            }
            else
            {
                // With prompting off, the offset always comes from the database, passing the
                // frozen flag and the optional connection and transaction.
                intOffSet = DBSQLProductExpiry.GetOffset(odDetail.ProductCode, blnFrozon, scConnection, stTransaction);
            }
            return intOffSet;
        }
        /// <summary>
        /// Refactored GetPackage with purchase order package settings.
        /// </summary>
        /// <param name="odOrderDetail"></param>
        /// <param name="strDefaultPackage"></param>
        /// <returns></returns>
        public string GetPackage(OrderDetail odOrderDetail, string strDefaultPackage)
        {
            // The package from the expiry choice is used only when prompting is on and the line
            // has a cached choice; otherwise the default passed in is returned.
            if (AppSettings.Instance.PurchaseOrderPromptPackageOffset)
            {
                if (odOrderDetail.CurrentProductExpiry != null)
                {
                    return odOrderDetail.CurrentProductExpiry.fldPackageCode;
                }
                else
                {
                    return strDefaultPackage;
                }
            }
            else
            {
                return strDefaultPackage;
            }
        }
        /// <summary>
        /// Refactored GetFresh with purchase order Fresh setting.
        /// </summary>
        /// <param name="odOrderDetail"></param>
        /// <param name="blnDefaultFresh"></param>
        /// <returns></returns>
        public bool GetFresh(OrderDetail odOrderDetail, bool blnDefaultFresh)
        {
            // Follows the same rule as GetPackage: the expiry's fresh flag applies only when
            // prompting is on and a choice is cached.
            if (AppSettings.Instance.PurchaseOrderPromptPackageOffset)
            {
                if (odOrderDetail.CurrentProductExpiry != null)
                {
                    return odOrderDetail.CurrentProductExpiry.fldProductFresh;
                }
                else
                {
                    return blnDefaultFresh;
                }
            }
            else
            {
                return blnDefaultFresh;
            }
        }
        #endregion

        #region Commands
        /// <summary>
        /// Whether this command can run follows m_blnBlankRecievalCommandCanExecute, which
        /// BlankRecieval toggles.
        /// </summary>
        public Command BlankRecievalCommand { get; }
        public async void BlankRecieval()
        {
            // The command is disabled before any await so that repeated taps cannot start a second
            // run. The finally block turns it back on, even when the user answers No, because that
            // return is inside the try.
            m_blnBlankRecievalCommandCanExecute = false;
            BlankRecievalCommand.ChangeCanExecute();
            try
            {
                // The loading screen opens before the confirmation prompt, and ScreenFinished in
                // the finally block always closes it.
                await ScreenLoading("Loading...");
                if (!await YesNoMessage("Blank Recieval", "Are you sure you wish to recieve all line items?"))
                {
                    return;
                }
                // Lines are received one at a time in index order, and each RecieveBlank finishes
                // before the next starts. Count is read again on every pass.
                for (int intIndex = 0; intIndex < OrderDetailList.Count; intIndex++)
                {
                    await RecieveBlank(intIndex);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                m_blnBlankRecievalCommandCanExecute = true;
                BlankRecievalCommand.ChangeCanExecute();
                ScreenFinished();
            }
        }
        #endregion
    }
}
