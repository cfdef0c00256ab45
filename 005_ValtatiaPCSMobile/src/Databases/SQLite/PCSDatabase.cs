/*
 * Wraps one SQLiteAsyncConnection to a local database file, creates its schema, and keeps
 * in-memory copies of some tables with ILookup indexes built over them for keyed searches. The
 * constructor only opens the connection from a path, and InitAsync must then be awaited to create
 * every table. The tables are created concurrently, and each creation logs its own failure so one
 * bad table does not stop the rest. Each Refresh method reloads one table into its list field and
 * rebuilds that table's lookups, assigning new objects rather than editing old ones. Lookup fields
 * stay null until their refresh has run, and most string keys are upper-cased while barcode keys
 * are kept as read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;
using SQLite;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        /// <summary>
        /// Single connection shared by every method; readonly, so it is bound once in the
        /// constructor to the path given there.
        /// </summary>
        readonly SQLiteAsyncConnection m_dbSQLite;
        string m_strDatabaseFilePath;

        #region property
        public string DatabaseFilePath
        {
            get { return m_strDatabaseFilePath; }
            // Assigning here only changes the stored string; the connection created in the
            // constructor keeps using the path it was opened with.
            set { m_strDatabaseFilePath = value; }
        }
        #endregion property

        #region lookups

        /// <summary>
        /// ILookup groups every row sharing a key, so duplicate codes are kept rather than
        /// rejected, and indexing an absent key yields an empty sequence instead of throwing. These
        /// fields are null until the matching refresh assigns them.
        /// </summary>
        ILookup<string, Package> m_lPackageByCode;

        ILookup<string, Product> m_lProductByCode;
        ILookup<string, Product> m_lProductByEAN;
        ILookup<string, Product> m_lProductByDescription;
        ILookup<string, Product> m_lProductByCustCode;

        ILookup<string, ProductBarcode> m_lProductBarcodeByEAN;
        ILookup<string, ProductBarcode> m_lProductBarcodeByCode;
        /// <summary>
        /// Composite key of upper-cased product code and supplier; Tuple compares by value, so a
        /// lookup built with Tuple.Create on the same two strings finds the group.
        /// </summary>
        ILookup<Tuple<string, string>, ProductBarcode> m_lProductBarcodeByCodeSupplier;

        ILookup<string, SMSProduct> m_lSMSProductByCode;
        ILookup<string, SMSProduct> m_lSMSProductByDescription;
        ILookup<string, SMSProduct> m_lSMSProductByEAN;

        ILookup<long, PalletLocation> m_lPalletLocationByID;
        ILookup<string, PalletLocation> m_lPalletLocationByDesc;

        ILookup<long, StocktakeLocation> m_lStocktakeLocationByID;
        ILookup<string, StocktakeLocation> m_lStocktakeLocationByDesc;

        ILookup<int, Company> m_lCompanyByID;
        ILookup<string, Company> m_lCompanyByCode;

        ILookup<long, PCSLogType> m_lPCSLogTypeByID;
        ILookup<string, PCSLogType> m_lPCSLogTypeByDesc;

        ILookup<int, MobileLabelPrinter> m_lMobileLabelPrinterByID;
        ILookup<string, MobileLabelPrinter> m_lMobileLabelPrinterByName;

        ILookup<int, MobileLabelTypes> m_lMobileLabelTypesByID;
        ILookup<string, MobileLabelTypes> m_lMobileLabelTypesByName;

        ILookup<string, Supplier> m_lSupplierByCode;
        ILookup<string, Supplier> m_lSupplierByName;

        ILookup<string, xUnitMeasure> m_lXUnitMeasureByCode;

        ILookup<string, ProductSuppliers> m_lProductSupplierByCode;
        ILookup<Tuple<string, string>, ProductSuppliers> m_lProductSupplierByCodeSupplier;

        ILookup<string, Transaction> m_lTransactionByBarcode;
        /// <summary>
        /// Two-part key mixing a string and a long; both parts must match for a hit.
        /// </summary>
        ILookup<Tuple<string, long>, Transaction> m_lTransactionBySerialCode;
        ILookup<Tuple<string, string>, Transaction> m_lTransactionByExternalCode;

        ILookup<string, Config> m_lConfigByKey;
        ILookup<string, SMSConfig> m_lSMSConfigByKey;

        ILookup<int, Operator> m_lOperatorByCode;
        ILookup<string, Operator> m_lOperatorByName;

        /// <summary>
        /// Three-part key combining two strings and a bool.
        /// </summary>
        ILookup<Tuple<string, bool, string>, ProductExpiry> m_lProductExpiryByProduct;

        ILookup<string, TransactionState> m_lTransactionStateByDesc;

        ILookup<string, ProductType> m_lProductTypeByDesc;
        ILookup<int, ProductType> m_lProductTypeByID;

        ILookup<string, MobileMenuTab> m_lMobileMenuTabName;
        ILookup<string, MobileMenuItem> m_lMobileMenuItemName;
        ILookup<Guid, MobileMenuItem> m_lMobileMenuItemTabID;

        ILookup<string, ProductCategory> m_lProductCategoryByDesc;

        ILookup<string, xLocalConfig> m_lXLocalConfigByKey;

        ILookup<string, Specie> m_lSpecieByDesc;
        ILookup<int, Specie> m_lSpecieByID;

        ILookup<string, OrderTemplate> m_lOrderTemplateBySupplierCode;
        ILookup<string, UnitMeasure> m_lUnitMeasureByName;

        #endregion lookups

        #region lists

        /// <summary>
        /// Lists start empty, so reading one before its refresh gives no rows rather than null;
        /// each refresh replaces the instance, so a reference taken earlier keeps the old rows.
        /// </summary>
        List<Package> m_lstPackageList = new List<Package>();

        List<Product> m_lstProductList = new List<Product>();
        List<ProductBarcode> m_lstProductBarcodeList = new List<ProductBarcode>();
        List<SMSProduct> m_lstSMSProductList = new List<SMSProduct>();

        List<PalletLocation> m_lstPalletLocationsList = new List<PalletLocation>();
        List<StocktakeLocation> m_lstStocktakeLocationsList = new List<StocktakeLocation>();

        List<Company> m_lstCompanyList = new List<Company>();
        /// <summary>
        /// These two tables are cached as lists only; no lookup is built for them.
        /// </summary>
        List<ProductLocation> m_lstProductLocationList = new List<ProductLocation>();
        List<OrdersLocation> m_lstOrdersLocationList = new List<OrdersLocation>();

        List<PCSLogType> m_lstPCSLogTypeList = new List<PCSLogType>();

        List<MobileLabelPrinter> m_lstMobileLabelPrinterList = new List<MobileLabelPrinter>();
        List<MobileLabelTypes> m_lstMobileLabelTypesList = new List<MobileLabelTypes>();

        List<Supplier> m_lstSuppliersList = new List<Supplier>();

        List<xUnitMeasure> m_lstXUnitMeasureList = new List<xUnitMeasure>();

        List<ProductSuppliers> m_lstProductSuppliersList = new List<ProductSuppliers>();

        List<Transaction> m_lstTransactionList = new List<Transaction>();

        List<Config> m_lstConfigList = new List<Config>();
        List<SMSConfig> m_lstSMSConfigList = new List<SMSConfig>();

        List<Operator> m_lstOperatorList = new List<Operator>();

        List<ProductExpiry> m_lstProductExpiryList = new List<ProductExpiry>();

        List<TransactionState> m_lstTransactionStateList = new List<TransactionState>();

        List<ProductType> m_lstProductTypeList = new List<ProductType>();

        List<MobileMenuTab> m_lstMobileMenuTabList = new List<MobileMenuTab>();
        List<MobileMenuItem> m_lstMobileMenuItemList = new List<MobileMenuItem>();

        List<ProductCategory> m_lstProductCategoryList = new List<ProductCategory>();

        List<xLocalConfig> m_lstXLocalConfigList = new List<xLocalConfig>();

        List<Specie> m_lstSpecieList = new List<Specie>();

        List<OrderTemplate> m_lstOrderTemplateList = new List<OrderTemplate>();
        List<UnitMeasure> m_lstUnitMeasureList = new List<UnitMeasure>();

        #endregion lists

        /// <summary>
        /// Does not create any tables; callers await InitAsync before reading or writing.
        /// </summary>
        public PCSDatabase(string strDBPath)
        {
            m_strDatabaseFilePath = strDBPath;
            m_dbSQLite = new SQLiteAsyncConnection(strDBPath);
            
        }
        /// <summary>
        /// All CreateTableAsync calls are started before any is awaited, so they run together and
        /// Task.WhenAll finishes only when every one has completed.
        /// </summary>
        public async Task InitAsync()
        {
            try
            {
                // Create the tables if they don't exist
                await Task.WhenAll(new List<Task> {
                    DoTableCreateHandleErrorAsync<DBSettings>(),
                    DoTableCreateHandleErrorAsync<Config>(),
                    DoTableCreateHandleErrorAsync<SMSConfig>(),
                    DoTableCreateHandleErrorAsync<Operator>(),
                    DoTableCreateHandleErrorAsync<Product>(),
                    DoTableCreateHandleErrorAsync<SMSProduct>(),
                    DoTableCreateHandleErrorAsync<ProductBarcode>(),
                    DoTableCreateHandleErrorAsync<ProductType>(),
                    DoTableCreateHandleErrorAsync<ProductLevelCheck>(),
                    DoTableCreateHandleErrorAsync<StocktakeLocation>(),
                    DoTableCreateHandleErrorAsync<Stocktake>(),
                    DoTableCreateHandleErrorAsync<StocktakeDetail>(),
                    DoTableCreateHandleErrorAsync<PalletLocation>(),
                    DoTableCreateHandleErrorAsync<Pallet>(),
                    DoTableCreateHandleErrorAsync<PalletDetails>(),
                    DoTableCreateHandleErrorAsync<Batch>(),
                    DoTableCreateHandleErrorAsync<BatchRecord>(),
                    DoTableCreateHandleErrorAsync<Supplier>(),
                    DoTableCreateHandleErrorAsync<Vehicle>(),
                    DoTableCreateHandleErrorAsync<Bucket>(),
                    DoTableCreateHandleErrorAsync<SkipBin>(),
                    DoTableCreateHandleErrorAsync<PCSSize>(),
                    DoTableCreateHandleErrorAsync<Customer>(),
                    DoTableCreateHandleErrorAsync<xAbbreviatedType>(),
                    DoTableCreateHandleErrorAsync<xLocalConfig>(),
                    DoTableCreateHandleErrorAsync<ProductSubstitute>(),
                    DoTableCreateHandleErrorAsync<Logs>(),
                    DoTableCreateHandleErrorAsync<TransactionPC>(),
                    DoTableCreateHandleErrorAsync<ScanLogBarcode>(),
                    DoTableCreateHandleErrorAsync<CacheOrderDetail>(),
                    DoTableCreateHandleErrorAsync<CacheTransaction>(),
                    DoTableCreateHandleErrorAsync<CachePallet>(),
                    DoTableCreateHandleErrorAsync<ProductSerial>(),
                    DoTableCreateHandleErrorAsync<PCSLogType>(),
                    DoTableCreateHandleErrorAsync<PCSLog>(),
                    DoTableCreateHandleErrorAsync<SqlLog>(),
                    DoTableCreateHandleErrorAsync<Company>(),
                    DoTableCreateHandleErrorAsync<ProductLocation>(),
                    DoTableCreateHandleErrorAsync<OrdersLocation>(),
                    DoTableCreateHandleErrorAsync<MobileLabelPrinter>(),
                    DoTableCreateHandleErrorAsync<MobileLabelTypes>(),
                    DoTableCreateHandleErrorAsync<CacheID>(),
                    DoTableCreateHandleErrorAsync<xUnitMeasure>(),
                    DoTableCreateHandleErrorAsync<ProductSuppliers>(),
                    DoTableCreateHandleErrorAsync<Transaction>(),
                    DoTableCreateHandleErrorAsync<ProductExpiry>(),
                    DoTableCreateHandleErrorAsync<TransactionState>(),
                    DoTableCreateHandleErrorAsync<MobileMenuTab>(),
                    DoTableCreateHandleErrorAsync<MobileMenuItem>(),
                    DoTableCreateHandleErrorAsync<ProductCategory>(),
                    DoTableCreateHandleErrorAsync<Specie>(),
                    DoTableCreateHandleErrorAsync<Carton>(),
                    DoTableCreateHandleErrorAsync<OrderTemplate>(),
                    DoTableCreateHandleErrorAsync<SavedOrder>(),
                    DoTableCreateHandleErrorAsync<SavedOrderDetail>(),
                    DoTableCreateHandleErrorAsync<UnitMeasure>(),
                    DoTableCreateHandleErrorAsync<Package>()
                    }
                .ToArray());
            }
            catch (Exception ex)
            {
                // Each helper swallows its own failure, so this outer catch only receives errors
                // raised outside those helpers; it logs with the method name as context and does
                // not rethrow.
                AppSettings.Instance.LogSqliteError(ex, "PCSDatabase.InitAsync()");
            }

        }

        /// <summary>
        /// Wraps one table creation so a failure is logged under the model type's name and the
        /// returned task still completes, which keeps one failed table from faulting the
        /// Task.WhenAll in InitAsync. The new() constraint is needed to call the generic
        /// CreateTableAsync.
        /// </summary>
        async Task DoTableCreateHandleErrorAsync<T>() where T : new()
        {
            try
            {
                await m_dbSQLite.CreateTableAsync<T>();
            }
            catch (Exception ex)
            {
                AppSettings.Instance.LogSqliteError(ex, typeof(T).Name);
            }
        }
        /// <summary>
        /// Drops the table mapped from the given type and then recreates it empty, so every
        /// existing row in that table is lost. Unlike InitAsync there is no catch here, so any
        /// failure reaches the caller, and if creation fails after the drop the table is left
        /// missing.
        /// </summary>
        public async Task DropCreateTable(Type tType)
        {
            await m_dbSQLite.DropTableAsync(new TableMapping(tType));
            await m_dbSQLite.CreateTableAsync(tType);
        }

        #region single table refresh
        /// <summary>
        /// Loads every Package row, then indexes it by upper-cased code so a caller that
        /// upper-cases its input gets a case-insensitive match. If a code is null, ToUpper throws
        /// after the list has already been replaced, leaving the lookup from the previous run.
        /// </summary>
        async Task RefreshPackageLookups()
        {
            m_lstPackageList = await m_dbSQLite.Table<Package>().ToListAsync();
            // Example: codes "box1" and "BOX1" both land under key "BOX1" as one group of two.
            m_lPackageByCode = m_lstPackageList.ToLookup(p => p.fldPackageCode.ToUpper());
        }
        async Task RefreshProductLookups()
        {
            m_lstProductList = await m_dbSQLite.Table<Product>().ToListAsync();
            // All four product lookups index the same list, so they share the same Product
            // objects. Code, description and customer code are upper-cased; a null in any of them
            // throws and stops the remaining lookups from being rebuilt.
            m_lProductByCode = m_lstProductList.ToLookup(p => (p.ProductCode).ToUpper());
            // EAN keys are used exactly as stored, so a search must pass the barcode in the same
            // form, with no case folding.
            m_lProductByEAN = m_lstProductList.ToLookup(p => (p.ProductEANBarcode));
            m_lProductByDescription = m_lstProductList.ToLookup(p => (p.ProductDescription).ToUpper());
            m_lProductByCustCode = m_lstProductList.ToLookup(p => (p.ProductCustCode).ToUpper());
        }
        async Task RefreshProductBarcodeLookups()
        {
            m_lstProductBarcodeList = await m_dbSQLite.Table<ProductBarcode>().ToListAsync();
            // Alternate barcodes are keyed exactly as stored, matching how the product EAN lookup
            // is built.
            m_lProductBarcodeByEAN = m_lstProductBarcodeList.ToLookup(p => (p.ProductAltEANBarcode));
            m_lProductBarcodeByCode = m_lstProductBarcodeList.ToLookup(p => (p.ProductCode.ToUpper()));
            // Example: a row with code "ab12" and supplier "sup" is stored under ("AB12", "SUP");
            // a query built from "AB12" and "sup" would miss unless the caller upper-cases both
            // parts.
            m_lProductBarcodeByCodeSupplier = m_lstProductBarcodeList.ToLookup(p => Tuple.Create(p.ProductCode.ToUpper(), p.ProductAltSupplier.ToUpper()));
        }
        async Task RefreshSMSProductLookups()
        {
            m_lstSMSProductList = await m_dbSQLite.Table<SMSProduct>().ToListAsync();
            // The "by code" index for SMS products is keyed on the PLU code, upper-cased.
            m_lSMSProductByCode = m_lstSMSProductList.ToLookup(p => (p.ProductPLUCode.ToUpper()));
            m_lSMSProductByDescription = m_lstSMSProductList.ToLookup(p => (p.ProductDescription.ToUpper()));
            // EAN again kept as stored, with no case folding.
            m_lSMSProductByEAN = m_lstSMSProductList.ToLookup(p => (p.ProductEANBarcode));
        }
        async Task RefreshPalletLocationLookups()
        {
            m_lstPalletLocationsList = await m_dbSQLite.Table<PalletLocation>().ToListAsync();
            // Numeric IDs need no case folding; repeated IDs would form one group rather than
            // fail.
            m_lPalletLocationByID = m_lstPalletLocationsList.ToLookup(p => (p.PalletLocationID));
            // Descriptions are upper-cased, so lookups by description ignore case only if the
            // caller upper-cases its input.
            m_lPalletLocationByDesc = m_lstPalletLocationsList.ToLookup(p => (p.PalletLocationDescription.ToUpper()));
        }
        async Task RefreshStocktakeLocationLookups()
        {
            m_lstStocktakeLocationsList = await m_dbSQLite.Table<StocktakeLocation>().ToListAsync();
            // Same pattern as pallet locations: the ID is used raw and the description is
            // upper-cased.
            m_lStocktakeLocationByID = m_lstStocktakeLocationsList.ToLookup(p => (p.StockTakeLocationID));
            m_lStocktakeLocationByDesc = m_lstStocktakeLocationsList.ToLookup(p => (p.StockTakeLocationDescription.ToUpper()));
        }
        async Task RefreshCompanyLookups()
        {
            m_lstCompanyList = await m_dbSQLite.Table<Company>().ToListAsync();
            // Keyed by the integer CompanyID alongside the upper-cased company code below.
            m_lCompanyByID = m_lstCompanyList.ToLookup(p => (p.CompanyID));
            m_lCompanyByCode = m_lstCompanyList.ToLookup(p => (p.CompanyCode.ToUpper()));
        }
        /// <summary>
        /// Only reloads the list; no lookup depends on this table.
        /// </summary>
        async Task RefreshProductLocationLookups()
        {
            m_lstProductLocationList = await m_dbSQLite.Table<ProductLocation>().ToListAsync();
        }
        /// <summary>
        /// As with product locations, only the list is replaced.
        /// </summary>
        async Task RefreshOrdersLocationLookups()
        {
            m_lstOrdersLocationList = await m_dbSQLite.Table<OrdersLocation>().ToListAsync();
        }
        #endregion single table refresh
    }
}
