/*
 * Serves reference tables of the local SQLite store from in-memory lists and keyed lookups, and
 * also covers transaction logging, a cache from order Guid to pallet ID, and carton rows. The
 * getters for reference tables read only the in-memory lists and lookups, never the database. Each
 * insert or delete on those tables first writes through m_dbSQLite and then awaits the matching
 * Refresh...Lookups call, so later reads see the change. Log, cached-pallet and carton methods
 * work directly on the database and have no in-memory copy. When a lookup yields nothing, the
 * object getters return null and the ID, price and quantity getters return a fixed default.
 */
using SQLite;
using Valtatia.PCS.Mobile.Databases.Models;
using System.Collections.Generic;
using System;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;
using System.Linq;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        #region Log Methods

        /// <summary>
        /// Records one "Transaction Insert" log row describing oObject and the current operator. If
        /// no log type of that name is found, nothing is written.
        /// </summary>
        public async Task LogTransactionInsert(object oObject)
        {
            // The log type row supplies fldLogTypeID; a null here means the log type is not
            // configured, and the method then does nothing.
            PCSLogType pltLogType = GetLogType("Transaction Insert");

            if (pltLogType != null) {

                // InsertOrReplace lets a PCSLog whose key matches an existing row overwrite it
                // instead of failing. The timestamp is local device time.
                await m_dbSQLite.InsertOrReplaceAsync(new PCSLog {
                    fldLogDateTime = DateTime.Now,
                    fldLogDescription = $"TRANSACTION INSERT - {Utility.GetSummaryOfObject(oObject)} Created By : {AppSettings.Instance.Operator.OperatorName}",
                    fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
                    fldLogTypeID = pltLogType.fldLogTypeID
                });
            }
        }

        /// <summary>
        /// Mirrors LogTransactionInsert, but uses the "Transaction Update" log type and the
        /// "Updated By" wording.
        /// </summary>
        public async Task LogTransactionUpdate(object oObject)
        {
            PCSLogType pltLogType = GetLogType("Transaction Update");

            if (pltLogType != null)
            {

                await m_dbSQLite.InsertOrReplaceAsync(new PCSLog
                {
                    fldLogDateTime = DateTime.Now,
                    fldLogDescription = $"TRANSACTION UPDATE - {Utility.GetSummaryOfObject(oObject)} Updated By : {AppSettings.Instance.Operator.OperatorName}",
                    fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
                    fldLogTypeID = pltLogType.fldLogTypeID
                });
            }
        }

        /// <summary>
        /// Removes every PCSLog row in one SQL statement; there is no in-memory list of logs to
        /// refresh afterwards.
        /// </summary>
        public async Task DeleteAllPCSLogs() {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM PCSLog");
        }

        public async Task<List<SqlLog>> GetSqlLogs()
        {
            // Reads straight from the SqlLog table each call, so the result is always current and
            // never cached.
            return await m_dbSQLite.Table<SqlLog>().ToListAsync();
        }

        /// <summary>
        /// Returns the row count reported by sqlite-net for the insert-or-replace.
        /// </summary>
        public async Task<int> InsertSqlLogAsync(SqlLog slLog)
        {
            return await m_dbSQLite.InsertOrReplaceAsync(slLog);
        }

        /// <summary>
        /// Writes the same way as InsertSqlLogAsync, but the caller gets no task back, so it cannot
        /// await completion or observe an error.
        /// </summary>
        public async void InsertSqlLog(SqlLog slLog)
        {
            await m_dbSQLite.InsertOrReplaceAsync(slLog);
        }

        public async Task DeleteAllSqlLogs()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM SqlLog");
        }

        #endregion

        #region Company Methods

        /// <summary>
        /// Returns the cached list object itself, not a copy, so changes the caller makes to the
        /// list affect the cache.
        /// </summary>
        public List<Company> GetCompanies() {
            return m_lstCompanyList;
        }

        public Company GetCompany(int intID)
        {
            // FirstOrDefault picks the first company under that ID and yields null when the
            // lookup's entry is empty.
            return m_lCompanyByID[intID].FirstOrDefault();
        }

        public Company GetCompany(string strCode)
        {
            // The code is upper-cased before lookup, so "abc" and "ABC" find the same company. A
            // null code throws on ToUpper.
            return m_lCompanyByCode[strCode.ToUpper()].FirstOrDefault();
        }

        public async Task InsertCompany(Company cCompany)
        {
            // Inserting first and then refreshing keeps the cached list and lookups in step with
            // the table; skipping the refresh would leave the getters blind to the new row.
            await m_dbSQLite.InsertAsync(cCompany);
            await RefreshCompanyLookups();
        }

        public async Task InsertCompanies(List<Company> lstCompanies) {

            // The true argument asks sqlite-net to insert the whole batch inside one transaction.
            await m_dbSQLite.InsertAllAsync(lstCompanies, true);
            await RefreshCompanyLookups();
        }

        public async Task DeleteAllCompanies() {
            // The cache is rebuilt after the delete so the getters stop returning the removed
            // companies.
            await m_dbSQLite.ExecuteAsync($"DELETE FROM Company");
            await RefreshCompanyLookups();
        }

        #endregion

        #region ProductLocation Methods

        public List<ProductLocation> GetProductLocations()
        {
            return m_lstProductLocationList;
        }

        public async Task InsertProductLocation(ProductLocation plLocation)
        {
            // Same insert-then-refresh pattern as the company methods, applied to ProductLocation.
            await m_dbSQLite.InsertAsync(plLocation);
            await RefreshProductLocationLookups();
        }

        public async Task InsertProductLocations(List<ProductLocation> lstProductLocations)
        {
            // Batch insert in one transaction, then one refresh for the whole list instead of one
            // per row.
            await m_dbSQLite.InsertAllAsync(lstProductLocations, true);
            await RefreshProductLocationLookups();
        }

        public async Task DeleteAllProductLocations()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM ProductLocation");
            await RefreshProductLocationLookups();
        }

        #endregion

        #region OrdersLocation Methods

        public List<OrdersLocation> GetOrdersLocations()
        {
            return m_lstOrdersLocationList;
        }

        public async Task InsertOrdersLocation(OrdersLocation plLocation)
        {
            // Same insert-then-refresh pattern, applied to OrdersLocation.
            await m_dbSQLite.InsertAsync(plLocation);
            await RefreshOrdersLocationLookups();
        }

        public async Task InsertOrdersLocations(List<OrdersLocation> lstOrdersLocations)
        {
            await m_dbSQLite.InsertAllAsync(lstOrdersLocations, true);
            await RefreshOrdersLocationLookups();
        }

        public async Task DeleteAllOrdersLocations()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM OrdersLocation");
            await RefreshOrdersLocationLookups();
        }

        #endregion

        #region MobileLabelPrinter Methods

        public List<MobileLabelPrinter> GetMobileLabelPrinters()
        {
            return m_lstMobileLabelPrinterList;
        }

        public List<string> GetPrinterNames()
        {
            // Projects the cached printers to their Name values, keeping the cached order.
            return m_lstMobileLabelPrinterList.Select(p => p.Name).ToList();
        }

        public MobileLabelPrinter GetMobileLabelPrinter(int intID)
        {
            return m_lMobileLabelPrinterByID[intID].FirstOrDefault();
        }

        public MobileLabelPrinter GetMobileLabelPrinter(string strName)
        {
            // Names are upper-cased first, so the name lookup matches case-insensitively.
            return m_lMobileLabelPrinterByName[strName.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Returns -1 when no printer has that name, so callers can tell "not found" apart from a
        /// real ID.
        /// </summary>
        public int GetMobileLabelPrinterID(string strName)
        {
            int intMobileLabelPrinterID = -1;

            MobileLabelPrinter mlpPrinter = m_lMobileLabelPrinterByName[strName.ToUpper()].FirstOrDefault();
            if (mlpPrinter != null)
            {
                intMobileLabelPrinterID = mlpPrinter.MobileLabelPrinterID;
            }

            return intMobileLabelPrinterID;
        }

        public async Task InsertMobileLabelPrinter(MobileLabelPrinter mlpMobileLabelPrinter)
        {
            await m_dbSQLite.InsertAsync(mlpMobileLabelPrinter);
            await RefreshMobileLabelPrinterLookups();
        }

        /// <summary>
        /// Batch overload of InsertMobileLabelPrinter: one transaction for all rows, then one
        /// refresh of the printer cache.
        /// </summary>
        public async Task InsertMobileLabelPrinter(List<MobileLabelPrinter> lstMobileLabelPrinters)
        {
            await m_dbSQLite.InsertAllAsync(lstMobileLabelPrinters, true);
            await RefreshMobileLabelPrinterLookups();
        }

        public async Task DeleteAllMobileLabelPrinters()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM MobileLabelPrinter");
            await RefreshMobileLabelPrinterLookups();
        }

        #endregion

        #region MobileLabelTypes Methods

        public List<MobileLabelTypes> GetMobileLabelTypes()
        {
            return m_lstMobileLabelTypesList;
        }

        public List<string> GetMobileLabelNames()
        {
            // Projects the cached label types to their LabelName values.
            return m_lstMobileLabelTypesList.Select(p => p.LabelName).ToList();
        }

        public MobileLabelTypes GetMobileLabelType(int intID)
        {
            return m_lMobileLabelTypesByID[intID].FirstOrDefault();
        }

        public MobileLabelTypes GetMobileLabelType(string strName)
        {
            return m_lMobileLabelTypesByName[strName.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// True when the name lookup, after upper-casing, yields at least one label type.
        /// </summary>
        public bool MobileLabelTypeExists(string strName)
        {
            MobileLabelTypes mltMobileLabelType = m_lMobileLabelTypesByName[strName.ToUpper()].FirstOrDefault();
            return !(mltMobileLabelType == null);
        }

        public async Task InsertMobileLabelType(MobileLabelTypes mltMobileLabelType)
        {
            await m_dbSQLite.InsertAsync(mltMobileLabelType);
            await RefreshMobileLabelTypesLookups();
        }

        public async Task InsertMobileLabelTypes(List<MobileLabelTypes> lstMobileLabelTypes)
        {
            await m_dbSQLite.InsertAllAsync(lstMobileLabelTypes, true);
            await RefreshMobileLabelTypesLookups();
        }

        public async Task DeleteAllMobileLabelTypes()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM MobileLabelTypes");
            await RefreshMobileLabelTypesLookups();
        }

        #endregion

        #region Cached Pallet ID Methods

        public async Task<Pallet> GetCachedPallet(Guid gOrderID) {

            // FindAsync returns the first CacheID row whose GuidID equals the order ID, or null
            // when there is none.
            CacheID ciCache = await m_dbSQLite.FindAsync<CacheID>(c => c.GuidID == gOrderID);

            if (ciCache == null) {
                return null;
            } else {
                // The cached row holds only the pallet's long ID; the pallet itself is loaded
                // through GetPallet.
                return await GetPallet(ciCache.LongID);
            }
        }

        /// <summary>
        /// Stores the pallet ID against the order. InsertOrReplace lets a row with a matching key
        /// be overwritten instead of causing an insert error.
        /// </summary>
        public async Task CachePalletID(long lngPalletID, Guid gOrderID)
        {
            await m_dbSQLite.InsertOrReplaceAsync(new CacheID {
                LongID = lngPalletID,
                GuidID = gOrderID
            });
        }

        /// <summary>
        /// Deletes the cache row only if both the order ID and the pallet ID match. It returns the
        /// number of rows sqlite-net reports deleted, or 0 when no row matches.
        /// </summary>
        public async Task<int> DeleteCachedPalletID(long lngPalletID, Guid gOrderID) {

            CacheID ciCache = await m_dbSQLite.FindAsync<CacheID>(c => c.GuidID == gOrderID && c.LongID == lngPalletID);

            if (ciCache != null) {
                return await m_dbSQLite.DeleteAsync(ciCache);
            }
            return 0;
        }

        #endregion

        #region xUnitMeasure Methods

        public List<xUnitMeasure> GetXUnitMeasures() {
            return m_lstXUnitMeasureList;
        }

        public xUnitMeasure GetXUnitMeasure(string strCode)
        {
            // Unit codes are upper-cased before lookup.
            return m_lXUnitMeasureByCode[strCode.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Returns the UnitMeasureQty for the unit code, or 0 when the code is unknown. For
        /// example, a unit whose quantity is 12 returns 12.
        /// </summary>
        public decimal GetEstUnit(string strCode)
        {
            decimal decEstUnit = 0;

            xUnitMeasure mltXUnitMeasure = m_lXUnitMeasureByCode[strCode.ToUpper()].FirstOrDefault();
            if (mltXUnitMeasure != null)
            {
                decEstUnit = mltXUnitMeasure.UnitMeasureQty;
            }

            return decEstUnit;
        }

        public async Task InsertXUnitMeasure(xUnitMeasure xumUnitMeasure)
        {
            await m_dbSQLite.InsertAsync(xumUnitMeasure);
            await RefreshXUnitMeasureLookups();
        }

        public async Task InsertXUnitMeasures(List<xUnitMeasure> lstUnitMeasures)
        {
            await m_dbSQLite.InsertAllAsync(lstUnitMeasures, true);
            await RefreshXUnitMeasureLookups();
        }

        public async Task DeleteAllXUnitMeasures()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM xUnitMeasure");
            await RefreshXUnitMeasureLookups();
        }

        #endregion

        #region ProductSuppliers Methods

        public List<ProductSuppliers> GetProductSuppliers()
        {
            return m_lstProductSuppliersList;
        }

        public ProductSuppliers GetProductSupplier(string strCode)
        {
            // The code is passed to the lookup as given, without upper-casing.
            return m_lProductSupplierByCode[strCode].FirstOrDefault();
        }

        /// <summary>
        /// Finds the price in two stages. Supplier rows are tried first, keyed by (product code,
        /// supplier code) and then (product code, supplier name). If that gives no positive price,
        /// barcode rows are tried with the same two keys. Example: the supplier row has price 0 and
        /// the barcode row has 2.50, so 2.50 is returned. If neither stage finds a row, the result
        /// is 0.
        /// </summary>
        public decimal GetSupplierPrice(string strCode, string strSupplierName, string strSupplierCode)
        {
            decimal decSupplierPrice = 0;

            ProductSuppliers psSupplier = m_lProductSupplierByCodeSupplier[new Tuple<string, string>(strCode.ToUpper(), strSupplierCode.ToUpper())].FirstOrDefault();
            // The supplier name is tried as the second half of the key only when the supplier code
            // found no row.
            if (psSupplier == null) {
                psSupplier = m_lProductSupplierByCodeSupplier[new Tuple<string, string>(strCode.ToUpper(), strSupplierName.ToUpper())].FirstOrDefault();
            }

            if (psSupplier != null)
            {
                decSupplierPrice = psSupplier.fldProductSupplierPrice;
            }

            // A price of 0 or below counts as missing. This covers both "no supplier row" and "row
            // with no usable price".
            if (decSupplierPrice <= 0) {

                ProductBarcode pbBarcode = m_lProductBarcodeByCodeSupplier[new Tuple<string, string>(strCode.ToUpper(), strSupplierCode.ToUpper())].FirstOrDefault();
                if (pbBarcode == null) {
                    pbBarcode = m_lProductBarcodeByCodeSupplier[new Tuple<string, string>(strCode.ToUpper(), strSupplierName.ToUpper())].FirstOrDefault();
                }

                if (pbBarcode != null)
                {
                    decSupplierPrice = pbBarcode.fldProductSupplierPrice;
                }
            }

            return decSupplierPrice;
        }

        /// <summary>
        /// Returns an empty string rather than null when no supplier row exists for the product
        /// code.
        /// </summary>
        public string GetProductSupplierCode(string strCode)
        {
            ProductSuppliers psSupplier = m_lProductSupplierByCode[strCode].FirstOrDefault();
            if (psSupplier != null)
            {
                return psSupplier.SupplierCode;
            }
            return "";
        }

        public async Task InsertProductSupplier(ProductSuppliers psSupplier)
        {
            await m_dbSQLite.InsertAsync(psSupplier);
            await RefreshProductSuppliersLookups();
        }

        public async Task InsertProductSuppliers(List<ProductSuppliers> lstProductSuppliers)
        {
            await m_dbSQLite.InsertAllAsync(lstProductSuppliers, true);
            await RefreshProductSuppliersLookups();
        }

        public async Task DeleteAllProductSuppliers()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM ProductSuppliers");
            await RefreshProductSuppliersLookups();
        }

        #endregion

        #region TransactionState Methods

        public TransactionState GetTransactionState(string strTransactionStateDesc)
        {
            return m_lTransactionStateByDesc[strTransactionStateDesc.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Returns 0 when no transaction state has that description, after upper-casing.
        /// </summary>
        public long GetTransactionStateID(string strTransactionStateDesc)
        {
            long lngTransactionStateID = 0;

            TransactionState tsTransactionState = m_lTransactionStateByDesc[strTransactionStateDesc.ToUpper()].FirstOrDefault();
            if (tsTransactionState != null)
            {
                lngTransactionStateID = tsTransactionState.fldTransactionStateID;
            }

            return lngTransactionStateID;
        }

        /// <summary>
        /// Batch insert in one transaction, then one refresh of the transaction state cache.
        /// </summary>
        public async Task InsertTransactionStates(List<TransactionState> lstTransactionStates)
        {
            await m_dbSQLite.InsertAllAsync(lstTransactionStates, true);
            await RefreshTransactionStateLookups();
        }

        public async Task DeleteAllTransactionStates()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM TransactionState");
            await RefreshTransactionStateLookups();
        }

        #endregion


        #region Tabs and Menu Methods

        /// <summary>
        /// Reads the config value named "PCSMobileMenuTab" plus strTab. For example, tab "1" reads
        /// "PCSMobileMenuTab1". A value of "A,B" gives ["A","B"].
        /// </summary>
        public List<string> GetMenuItems(string strTab)
        {
            List<string> lstMenuItems = new List<string>();

            string strMenuConfig = GetConfigValue($"PCSMobileMenuTab{strTab}", "");
            if (!string.IsNullOrWhiteSpace(strMenuConfig)) {
                // Items are split on commas with no trimming, so "A, B" yields " B" and ",,"
                // yields empty entries. A blank or whitespace-only value gives an empty list.
                lstMenuItems = strMenuConfig.Split(new char[] { ',' }).ToList();
            }

            return lstMenuItems;
        }

        /// <summary>
        /// Returns only visible tabs and fills each tab's Items with its visible menu items.
        /// </summary>
        public List<MobileMenuTab> GetMobileMenuTabs() {

            List<MobileMenuTab> lstMobileMenuTabs = m_lstMobileMenuTabList.Where(t => t.MobileMenuTabVisible == true).ToList();
            foreach (MobileMenuTab mttTab in lstMobileMenuTabs) {
                // The filtered list holds the same tab objects as the cache, so this assignment
                // also replaces Items on the cached tabs each time the method runs.
                mttTab.Items = GetMobileMenuItems(mttTab.MobileMenuTabID);
            }

            return lstMobileMenuTabs;
        }

        public async Task InsertMobileMenuTab(List<MobileMenuTab> lstMobileMenuTabs)
        {
            await m_dbSQLite.InsertAllAsync(lstMobileMenuTabs, true);
            await RefreshMobileMenuTabLookups();
        }

        public async Task DeleteAllMobileMenuTabs()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM MobileMenuTab");
            await RefreshMobileMenuTabLookups();
        }

        public List<MobileMenuItem> GetMobileMenuItems(Guid gTabID) {
            // Takes the items cached under the tab ID and keeps only those marked visible.
            return m_lMobileMenuItemTabID[gTabID].Where(t => t.MobileMenuItemVisible == true).ToList();
        }

        public async Task InsertMobileMenuItem(List<MobileMenuItem> lstMobileMenuItems)
        {
            await m_dbSQLite.InsertAllAsync(lstMobileMenuItems, true);
            await RefreshMobileMenuItemLookups();
        }

        public async Task DeleteAllMobileMenuItems()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM MobileMenuItem");
            await RefreshMobileMenuItemLookups();
        }


        #endregion


        #region ProductCategory Methods

        public List<ProductCategory> GetProductCategories()
        {
            return m_lstProductCategoryList;
        }

        public ProductCategory GetProductCategory(string strProductCategoryDesc)
        {
            // Descriptions are upper-cased before lookup, so the match is case-insensitive.
            return m_lProductCategoryByDesc[strProductCategoryDesc.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Returns 0 when no category has that description.
        /// </summary>
        public long GetProductCategoryID(string strProductCategoryDesc)
        {
            long lngProductCategoryID = 0;

            ProductCategory pcProductCategory = m_lProductCategoryByDesc[strProductCategoryDesc.ToUpper()].FirstOrDefault();
            if (pcProductCategory != null)
            {
                lngProductCategoryID = pcProductCategory.fldProductCategoryID;
            }

            return lngProductCategoryID;
        }

        public async Task InsertProductCategories(List<ProductCategory> lstProductCategories)
        {
            await m_dbSQLite.InsertAllAsync(lstProductCategories, true);
            await RefreshProductCategoryLookups();
        }

        public async Task DeleteAllProductCategories()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM ProductCategory");
            await RefreshProductCategoryLookups();
        }

        #endregion

        #region Specie Methods

        public List<Specie> GetSpecies()
        {
            return m_lstSpecieList;
        }

        public Specie GetSpecie(int intID)
        {
            return m_lSpecieByID[intID].FirstOrDefault();
        }

        public Specie GetSpecie(string strSpecieDesc)
        {
            return m_lSpecieByDesc[strSpecieDesc.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Returns the matching specie's fldSpecieCode, or 0 when the description is unknown.
        /// </summary>
        public int GetSpecieID(string strSpecieDesc)
        {
            int intSpecieID = 0;

            Specie spcSpecieItem = m_lSpecieByDesc[strSpecieDesc.ToUpper()].FirstOrDefault();
            if (spcSpecieItem != null)
            {
                intSpecieID = spcSpecieItem.fldSpecieCode;
            }

            return intSpecieID;
        }

        public async Task InsertSpecies(List<Specie> lstSpecies)
        {
            await m_dbSQLite.InsertAllAsync(lstSpecies, true);
            await RefreshSpecieLookups();
        }

        public async Task DeleteAllSpecies()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM Specie");
            await RefreshSpecieLookups();
        }

        #endregion

        #region OrderTemplate Methods

        public List<OrderTemplate> GetOrderTemplates()
        {
            return m_lstOrderTemplateList;
        }

        /// <summary>
        /// Builds the distinct template names for one supplier. Templates are sorted by display
        /// order, and a name is added only the first time it appears. Example: templates (X,1),
        /// (Y,2), (X,3) give [X, Y].
        /// </summary>
        public List<OrderTemplateName> GetOrderTemplateNames(string strSupplierCode) {
            List<OrderTemplate> lstTemplates = m_lOrderTemplateBySupplierCode[strSupplierCode].ToList();
            List<OrderTemplateName> lstTemplateNames = new List<OrderTemplateName>();
            foreach (OrderTemplate otTemplate in lstTemplates.OrderBy(i => i.OrderTemplateDisplayOrder)) {
                // The duplicate check compares names exactly, so names that differ only in case
                // are both kept.
                if (lstTemplateNames.FirstOrDefault(i => i.TemplateName == otTemplate.OrderTemplateName) == null) {
                    lstTemplateNames.Add(new OrderTemplateName { TemplateName = otTemplate.OrderTemplateName, SupplierCode = strSupplierCode });
                }
            }

            return lstTemplateNames;
        }

        public List<OrderTemplate> GetOrderTemplates(string strSupplierCode, string strName)
        {
            // Sorts by display order first, then keeps the templates whose name equals strName
            // ignoring case, so the result stays in display order.
            return m_lOrderTemplateBySupplierCode[strSupplierCode].OrderBy(i => i.OrderTemplateDisplayOrder).ToList().Where(i => i.OrderTemplateName.ToUpper() == strName.ToUpper()).ToList();
        }

        public OrderTemplate GetOrderTemplate(string strCode)
        {
            // Despite the parameter name, this reads the supplier-code lookup with an upper-cased
            // key and returns its first template, or null.
            return m_lOrderTemplateBySupplierCode[strCode.ToUpper()].FirstOrDefault();
        }

        public async Task InsertOrderTemplates(List<OrderTemplate> lstOrderTemplates)
        {
            await m_dbSQLite.InsertAllAsync(lstOrderTemplates, true);
            await RefreshOrderTemplateLookups();
        }

        public async Task DeleteAllOrderTemplates()
        {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM OrderTemplate");
            await RefreshOrderTemplateLookups();
        }

        #endregion

        #region Carton Methods

        /// <summary>
        /// Queries the Carton table directly for rows that match both the product code and the
        /// location ID; cartons have no in-memory cache.
        /// </summary>
        public async Task<List<Carton>> GetCartons(string strProductCode, long lngLocationID)
        {
            return await m_dbSQLite.Table<Carton>().Where(c => c.ProductCode == strProductCode && c.LocationID == lngLocationID).ToListAsync();
        }

        public async Task InsertCarton(Carton cCarton)
        {
            // InsertOrReplace makes this method serve as both add and update for a carton.
            await m_dbSQLite.InsertOrReplaceAsync(cCarton);
        }

        public async Task DeleteCarton(Carton cCarton)
        {
            // sqlite-net deletes the row that matches the carton's primary key.
            await m_dbSQLite.DeleteAsync(cCarton);
        }

        public async Task DeleteAllCartons() {
            await m_dbSQLite.ExecuteAsync($"DELETE FROM Carton");
        }

        #endregion


    }
}
