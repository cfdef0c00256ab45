/*
 * Wraps the async SQLite connection m_dbSQLite with per-table reads, inserts and deletes for
 * reference data, local settings, error logs, audit logs, scan history and order, pallet and
 * transaction caches. Settings and log types are read from in-memory fields rather than the table,
 * and every method here that writes those two tables calls a refresh afterwards so the fields
 * match the table. Error logs and scanned barcodes are pruned by age before each insert, so these
 * tables keep only recent rows. Audit entries are written only when their log type is found in the
 * in-memory log-type lookup.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Collections.Generic;

using SQLite;
using System.Threading.Tasks;
using System.Linq;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.Models;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        #region Size
        public async Task InsertSize(PCSSize objSize)
        {
            await this.m_dbSQLite.InsertAsync(objSize);
        }

        public async Task InsertSizes(List<PCSSize> lstSizes)
        {
            // The true argument runs the whole batch in one transaction, so if one row fails none
            // of the list is kept.
            await this.m_dbSQLite.InsertAllAsync(lstSizes, true);
        }

        public async Task DeleteAllSize()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM PCSSize");
        }
        #endregion

        #region Customer
        public async Task<List<Customer>> GetCustomers()
        {
            return await this.m_dbSQLite.Table<Customer>()
                                        .ToListAsync();
        }

        public async Task<List<Customer>> GetCustomers(string strCustomerName)
        {
            // The filter runs as SQL and upper-cases both sides, so matching ignores case: "ann"
            // matches "JOANNE". An empty search string matches every customer.
            return await this.m_dbSQLite.Table<Customer>()
                                        .Where(i => i.CustomerName.ToUpper().Contains(strCustomerName.ToUpper()))
                                        .ToListAsync();
        }

        public async Task InsertCustomer(Customer objCustomer)
        {
            await this.m_dbSQLite.InsertAsync(objCustomer);
        }

        public async Task InsertCustomers(List<Customer> lstCustomers)
        {
            await this.m_dbSQLite.InsertAllAsync(lstCustomers, true);
        }

        public async Task DeleteAllCustomer()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM Customer");
        }
        #endregion

        #region xAbbreviatedType
        public async Task<bool> xAbbreviatedTypeTableHasValues()
        {
            // Counts rows in the database rather than loading them, so callers can check for data
            // cheaply before a sync.
            return await m_dbSQLite.Table<xAbbreviatedType>().CountAsync() > 0;
        }

        public async Task<List<xAbbreviatedType>> GetxAbbreviatedTypes()
        {
            return await this.m_dbSQLite.Table<xAbbreviatedType>()
                                        .ToListAsync();
        }

        public async Task<string> GetxAbbreviatedType(string key)
        {
            // A match on either the full form or the abbreviated form counts, with case ignored on
            // both. FindAsync gives the first matching row or null.
            xAbbreviatedType abbreviatedType = await m_dbSQLite.FindAsync<xAbbreviatedType>(c => c.FullString.ToUpper() == key.ToUpper() || c.AbbreviatedString.ToUpper() == key.ToUpper());
            // When nothing matches, the key is returned as given. So callers always get a usable
            // string: an unknown "Carton" comes back as "Carton".
            return abbreviatedType != null ? abbreviatedType.AbbreviatedType : key;
        }

        public async Task InsertxAbbreviatedType(xAbbreviatedType objxAbbreviatedType)
        {
            await m_dbSQLite.InsertAsync(objxAbbreviatedType);
        }

        public async Task InsertxAbbreviatedTypes(List<xAbbreviatedType> lstxAbbreviatedTypes)
        {
            await m_dbSQLite.InsertAllAsync(lstxAbbreviatedTypes, true);
        }

        public async Task DeleteAllxAbbreviatedTypes()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM xAbbreviatedType");
        }
        #endregion

        #region xLocalConfig
        public bool xLocalConfigTableHasValues()
        {
            // Reads the cached list, not the table, so this reflects the table only as of the last
            // lookup refresh.
            return this.m_lstXLocalConfigList.Count > 0;
        }

        public List<xLocalConfig> GetxLocalConfigs()
        {
            return this.m_lstXLocalConfigList;
        }

        public xLocalConfig GetxLocalConfig(string key)
        {
            // The key is upper-cased before indexing, so the lookup must be keyed on upper-case
            // values for any key to match. FirstOrDefault gives null when the indexer yields an
            // empty sequence.
            return this.m_lXLocalConfigByKey[key.ToUpper()].FirstOrDefault();
        }
        
        public int GetxLocalConfigInteger(string key)
        {
            // -1 is the result whenever no setting row exists for the key.
            int intResult = -1;

            xLocalConfig localConfig = this.m_lXLocalConfigByKey[key.ToUpper()].FirstOrDefault();
            if (localConfig != null)
                intResult = localConfig.LocalConfigValue.ConvertToInteger();

            return intResult;
        }

        public long GetxLocalConfigLong(string key)
        {
            long lngResult = -1;

            xLocalConfig localConfig = this.m_lXLocalConfigByKey[key.ToUpper()].FirstOrDefault();
            if (localConfig != null)
                lngResult = localConfig.LocalConfigValue.ConvertToLong();

            return lngResult;
        }

        public bool GetxLocalConfigBoolean(string key, bool blnDefault = false)
        {
            // The default is used only when no row exists; a row that is present always overrides
            // it with its converted value.
            bool blnResult = blnDefault;

            xLocalConfig localConfig = this.m_lXLocalConfigByKey[key.ToUpper()].FirstOrDefault();
            if (localConfig != null)
                blnResult = localConfig.LocalConfigValue.ConvertToBoolean();
            
            return blnResult;
        }

        public async Task InsertxLocalConfigs(List<xLocalConfig> lstxLocalConfigs)
        {
            // Inserted in one transaction, then the in-memory list and key lookup are rebuilt so
            // the getters above see the new rows.
            await m_dbSQLite.InsertAllAsync(lstxLocalConfigs, true);

            // Without this refresh, GetxLocalConfig and its typed variants would keep returning
            // the values from before the insert.
            await this.RefreshXLocalConfigLookups();
        }
        
        public async Task DeleteAllxLocalConfig()
        {
            // The refresh that follows clears the in-memory copies too, so getters fall back to
            // their defaults (-1 or blnDefault) after this.
            await m_dbSQLite.ExecuteAsync("DELETE FROM xLocalConfig");

            await this.RefreshXLocalConfigLookups();
        }

        public async Task DropCreatexLocalConfig()
        {
            // Dropping and recreating rebuilds the table from the current xLocalConfig model. No
            // refresh follows here, so the cached list still holds the rows from before the drop
            // until a later refresh.
            await this.m_dbSQLite.DropTableAsync<xLocalConfig>();
            await this.m_dbSQLite.CreateTableAsync<xLocalConfig>();
        }
        #endregion

        #region ProductSubstitute
        public async Task<List<ProductSubstitute>> GetProductSubstitutes()
        {
            return await m_dbSQLite.Table<ProductSubstitute>().ToListAsync();
        }

        public async Task<ProductSubstitute> GetProductSubstitute(int intID)
        {
            // Looks up by ProductID; gives the first match or null.
            return await m_dbSQLite.FindAsync<ProductSubstitute>(c => c.ProductID == intID);
        }

        public async Task<List<ProductSubstitute>> GetProductSubstitutes(string strCode)
        {
            // Exact code match with case ignored, returning every substitute row for that product
            // code.
            return await m_dbSQLite.Table<ProductSubstitute>().Where(c => c.ProductCode.ToUpper() == strCode.ToUpper()).ToListAsync();
        }

        public async Task InsertProductSubstitute(ProductSubstitute psProductSubstitute)
        {
            await m_dbSQLite.InsertAsync(psProductSubstitute);
        }

        public async Task InsertProductSubstitutes(List<ProductSubstitute> lstProductSubstitutes)
        {
            await m_dbSQLite.InsertAllAsync(lstProductSubstitutes, true);
        }

        public async Task DeleteAllProductSubstitute()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductSubstitute");
        }
        #endregion

        #region Logs
        public async Task<List<Logs>> GetLogs()
        {
            // Newest entries come first.
            return await m_dbSQLite.Table<Logs>().OrderByDescending(l => l.Timestamp).ToListAsync();
        }

        public async Task AddLog(Exception exException)
        {
            // Entries 30 days old or older are removed before each new one is added, so the table
            // holds about a month of errors.
            await DeletePastLogs();

            // Passing true asks for file and line data. Frame 0 is the frame nearest the throw
            // point. The exception must have been thrown, because an exception that was never
            // thrown has no frames and GetFrame(0) then gives null.
            var st = new StackTrace(exException, true);

            // The file name can be null and the line and column 0 when no debug symbols are
            // present, giving "Line: 0".
            string strPage = st.GetFrame(0).GetFileName();
            string strFunction = st.GetFrame(0).GetMethod().Name;
            string strLine = "Line: " + st.GetFrame(0).GetFileLineNumber().ToString();
            string strColumn = "Column: " + st.GetFrame(0).GetFileColumnNumber().ToString();

            await m_dbSQLite.InsertAsync(new Logs()
            {
                Page = strPage,
                Function = strFunction,
                Description = exException.Message,
                StackTrace = exException.StackTrace,
                LineNumber = strLine,
                ColumnNumber = strColumn
            });
        }

        /// <summary>
        /// Same record as AddLog(Exception), but declared async void. Callers cannot await it, so
        /// the insert may still be running when they continue, and an exception inside it does not
        /// reach the caller.
        /// </summary>
        public async void AddLogs(Exception exException)
        {
            await DeletePastLogs();

            var st = new StackTrace(exException, true);

            string strPage = st.GetFrame(0).GetFileName();
            string strFunction = st.GetFrame(0).GetMethod().Name;
            string strLine = "Line: " + st.GetFrame(0).GetFileLineNumber().ToString();
            string strColumn = "Column: " + st.GetFrame(0).GetFileColumnNumber().ToString();

            await m_dbSQLite.InsertAsync(new Logs()
            {
                Page = strPage,
                Function = strFunction,
                Description = exException.Message,
                StackTrace = exException.StackTrace,
                LineNumber = strLine,
                ColumnNumber = strColumn
            });
        }

        public async Task AddLog(string strClassName, string strFunctionName, string strDescription)
        {
            await DeletePastLogs();

            // Used for messages that are not exceptions; the trace, line and column fields are
            // stored as empty strings.
            await m_dbSQLite.InsertAsync(new Logs()
            {
                Page = strClassName,
                Function = strFunctionName,
                Description = strDescription,
                StackTrace = "",
                LineNumber = "",
                ColumnNumber = ""
            });
        }

        public async Task LogStackTrace(string strStackTrace)
        {
            await DeletePastLogs();

            // Stores only the trace text. All other text fields are empty so the row still fits
            // the Logs layout.
            await m_dbSQLite.InsertAsync(new Logs()
            {
                Page = "",
                Function = "",
                Description = "",
                StackTrace = strStackTrace,
                LineNumber = "",
                ColumnNumber = ""
            });
        }

        public async Task DeleteAllLogs()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Logs");
        }

        public async Task DeletePastLogs()
        {
            // The cutoff is computed at call time: a call at noon deletes every row stamped at or
            // before noon thirty days earlier.
            await m_dbSQLite.ExecuteAsync("DELETE FROM Logs WHERE Timestamp <= ?", DateTime.Now.AddDays(-30));
        }
        #endregion

        #region TransactionPC
        public async Task<TransactionPC> GetTransactionPC(string strMachineName)
        {
            // Exact, case-sensitive match on the PC name column.
            return await m_dbSQLite.FindAsync<TransactionPC>(t => t.fldTransactionPCName.Equals(strMachineName));
        }

        public async Task<List<TransactionPC>> GetTransactionPCs()
        {
            return await m_dbSQLite.Table<TransactionPC>().ToListAsync();
        }

        public async Task<List<TransactionPC>> GetTransactionPCs(string strName)
        {
            // Searches the fldTransactionPC column, not the name column used above, with case
            // ignored on both sides.
            return await m_dbSQLite.Table<TransactionPC>().Where(t => t.fldTransactionPC.ToUpper().Contains(strName.ToUpper())).ToListAsync();
        }

        public async Task<List<string>> GetSites()
        {
            // Loads every PC row and reduces the list in memory.
            var lTransactionPC = await m_dbSQLite.Table<TransactionPC>().ToListAsync();

            var lstDefaultSite = new List<string>();

            // Blank or whitespace sites are skipped and repeats dropped, keeping first-seen order.
            // List.Contains is case-sensitive, so "North" and "NORTH" would both be kept.
            foreach (var objTransactionPC in lTransactionPC)
                if (!string.IsNullOrWhiteSpace(objTransactionPC.fldTransactionPCDefaultSite) && !lstDefaultSite.Contains(objTransactionPC.fldTransactionPCDefaultSite))
                    lstDefaultSite.Add(objTransactionPC.fldTransactionPCDefaultSite);

            return lstDefaultSite;
        }

        public async Task InsertTransactionPCs(List<TransactionPC> lstTransactionPCs)
        {
            await m_dbSQLite.InsertAllAsync(lstTransactionPCs, true);
        }

        public async Task AddTransactionPC(TransactionPC tpTransactionPC)
        {
            await m_dbSQLite.InsertAsync(tpTransactionPC);
        }

        public async Task DeleteAllTransactionPCs()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM TransactionPC");
        }
        #endregion

        #region CacheOrderDetail
        public async Task CacheOrderDetail(CacheOrderDetail codOrderDetail)
        {
            // Upsert: a row with the same primary key is replaced, so caching the same detail
            // twice keeps one row.
            await this.m_dbSQLite.InsertOrReplaceAsync(codOrderDetail);
        }
        public async Task<CacheOrderDetail> GetCacheOrderDetail(Guid gOrderID, Guid gOrderDetailID)
        {
            // Both IDs must match; gives null when the detail is not cached.
            return await this.m_dbSQLite.FindAsync<CacheOrderDetail>(o => o.OrderID == gOrderID && o.OrderDetailID == gOrderDetailID);
        }
        public async Task<List<CacheOrderDetail>> GetCacheOrderDetails(Guid gOrderID)
        {
            return await this.m_dbSQLite.Table<CacheOrderDetail>().Where(o => o.OrderID == gOrderID).ToListAsync();
        }
        public async Task DeleteCacheOrderDetails(Guid gOrderID)
        {
            // Removes every cached detail of one order, while the overload below removes one
            // detail by its own ID and the parameterless one clears the table.
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheOrderDetail WHERE OrderID = ?", gOrderID);
        }

        public async Task DeleteCacheOrderDetail(Guid gOrderDetailID)
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheOrderDetail WHERE OrderDetailID = ?", gOrderDetailID);
        }

        public async Task DeleteCacheOrderDetails()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheOrderDetail");
        }
        #endregion

        #region CacheWip
        public async Task CacheTransaction(CacheTransaction ctTransaction)
        {
            // Upsert by primary key, so re-caching an edited transaction overwrites the earlier
            // copy.
            await this.m_dbSQLite.InsertOrReplaceAsync(ctTransaction);
        }

        public async Task RemoveCacheTransaction(CacheTransaction ctTransaction)
        {
            // DeleteAsync removes by the object's primary key, so the passed instance needs its
            // key set.
            await this.m_dbSQLite.DeleteAsync(ctTransaction);
        }

        public async Task<bool> CacheTransactionExist(string strSerial)
        {
            // True when any cached transaction carries this external serial, whatever order it
            // belongs to.
            return await this.m_dbSQLite.FindAsync<CacheTransaction>(o => o.fldExternalSerial == strSerial) != null;
        }

        public async Task<List<CacheTransaction>> GetCacheTransactionsByOrder(Guid gOrderID)
        {
            return await this.m_dbSQLite.Table<CacheTransaction>().Where(o => o.OrderID == gOrderID).ToListAsync();
        }

        public async Task<List<CacheTransaction>> GetCacheTransactionsByOrderDetail(Guid gCacheOrderDetailID)
        {
            // Filters on CacheOrderDetailID, the cache detail's key.
            return await this.m_dbSQLite.Table<CacheTransaction>().Where(o => o.CacheOrderDetailID == gCacheOrderDetailID).ToListAsync();
        }

        public async Task<List<CacheTransaction>> GetCacheTransactionsByPallet(long lngPalletID)
        {
            return await this.m_dbSQLite.Table<CacheTransaction>().Where(o => o.PalletID == lngPalletID).ToListAsync();
        }

        public async Task DeleteCacheTransactionsByOrderDetail(Guid gOrderDetailID)
        {
            // Raw SQL with a bound parameter; the Guid is passed as a parameter rather than
            // spliced into the text.
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheTransaction WHERE OrderDetailID = ?", gOrderDetailID);
        }

        public async Task DeleteCacheTransactionsByOrder(Guid gOrderID)
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheTransaction WHERE OrderID = ?", gOrderID);
        }

        public async Task DeleteCacheTransactions()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CacheTransaction");
        }
        #endregion

        #region CachePallet
        public async Task CachePallet(CachePallet cpPallet)
        {
            // Upsert by primary key, as for the other cache tables.
            await this.m_dbSQLite.InsertOrReplaceAsync(cpPallet);
        }
        public async Task<List<CachePallet>> GetCachePallets(Guid gOrderID)
        {
            return await this.m_dbSQLite.Table<CachePallet>().Where(o => o.OrderID == gOrderID).ToListAsync();
        }
        public async Task DeleteCachePallets(long lngPalletID)
        {
            // Deletes by pallet ID across all orders, while DeleteCachePalletsByOrder below
            // deletes by order.
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CachePallet WHERE PalletID = ?", lngPalletID);
        }
        public async Task DeleteCachePallets()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CachePallet");
        }
        public async Task DeleteCachePalletsByOrder(Guid gOrderID)
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM CachePallet WHERE OrderID = ?", gOrderID);
        }
        #endregion

        #region CachePalletDetail
        /// <summary>
        /// Pallet details are stored as ProductSerial rows; this upserts one by primary key.
        /// </summary>
        public async Task CachePalletDetails(ProductSerial psProduct)
        {
            await this.m_dbSQLite.InsertOrReplaceAsync(psProduct);
        }
        public async Task RemoveCachePalletDetails(ProductSerial psProduct)
        {
            // Deletes by ProductSerialGuid through SQL, so only that field of the passed object is
            // used.
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM ProductSerial WHERE ProductSerialGuid = ?", psProduct.ProductSerialGuid);
        }
        public async Task<ProductSerial> GetCachePalletDetail(string strBarcode)
        {
            // Exact barcode match; gives the first match or null.
            return await this.m_dbSQLite.FindAsync<ProductSerial>(o => o.FullBarcode == strBarcode);
        }
        public async Task<ProductSerial> GetCachePalletDetail(string strProductCode, DateTime dtDate, long lngSerialNo)
        {
            // All three values must match exactly, including the time part of the date, so a date
            // stored with a time will not match a midnight value.
            return await this.m_dbSQLite.FindAsync<ProductSerial>(o => o.ProductCode == strProductCode && o.TransactionDate == dtDate && o.ProductSerialNo == lngSerialNo);
        }
        public async Task<bool> CachePalletDetailsExist(string strBarcode, long lngPalletID)
        {
            // Checks the barcode only on the given pallet; the same barcode on another pallet
            // gives false.
            return await this.m_dbSQLite.FindAsync<ProductSerial>(o => o.FullBarcode == strBarcode && o.PalletID == lngPalletID) != null;
        }
        public async Task<List<ProductSerial>> GetCachePalletDetailsByPalletID(long lngPalletID)
        {
            return await this.m_dbSQLite.Table<ProductSerial>().Where(o => o.PalletID == lngPalletID).ToListAsync();
        }
        public async Task DeleteCachePalletDetailsByPalletID(long lngPalletID)
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM ProductSerial WHERE PalletID = ?", lngPalletID);
        }
        public async Task DeleteCachePalletDetails()
        {
            await this.m_dbSQLite.ExecuteAsync("DELETE FROM ProductSerial");
        }
        #endregion

        #region PCSLogType
        public List<PCSLogType> GetLogTypes()
        {
            // Returns the cached list, not a fresh read from the table.
            return m_lstPCSLogTypeList;
        }
        public PCSLogType GetLogType(string strDesc)
        {
            // The description is upper-cased before indexing, so the lookup must be keyed on
            // upper-case descriptions; null when nothing matches.
            return this.m_lPCSLogTypeByDesc[strDesc.ToUpper()].FirstOrDefault();
        }
        public long GetLogTypeID(string strDesc)
        {
            // -1 means no log type with this description is cached.
            long lngResult = -1;

            PCSLogType objLogType = this.m_lPCSLogTypeByDesc[strDesc.ToUpper()].FirstOrDefault();
            if (objLogType != null)
                lngResult = objLogType.fldLogTypeID;

            return lngResult;
        }
        public async Task InsertLogTypes(List<PCSLogType> lstLogTypes)
        {
            // One transaction for the batch, then the cached list and description lookup are
            // rebuilt so GetLogType sees the new types.
            await m_dbSQLite.InsertAllAsync(lstLogTypes, true);

            await RefreshPCSLogTypeLookups();
        }
        public async Task InsertLogType(PCSLogType pltLogType)
        {
            // Upsert by primary key, then the same refresh, so a changed description is picked up
            // at once.
            await m_dbSQLite.InsertOrReplaceAsync(pltLogType);

            await RefreshPCSLogTypeLookups();
        }
        public async Task DeleteAllLogTypes()
        {
            // The refresh after the delete empties the cache, so every audit-log method below
            // stops writing until types are inserted again.
            await m_dbSQLite.ExecuteAsync("DELETE FROM PCSLogType");

            await RefreshPCSLogTypeLookups();
        }
        #endregion

        #region PCSLog
        public async Task<List<PCSLog>> GetPCSLogs()
        {
            return await m_dbSQLite.Table<PCSLog>().ToListAsync();
        }

        public async Task LogSQLCommand(string strType, SqlCommand scCommand)
        {
            // The type is resolved by description with case ignored; when none is cached, nothing
            // is logged and no error is raised.
            var objLogType = GetLogType(strType);

            if (objLogType != null)
            {
                // The description is built as the upper-cased type, the command summary and the
                // operator name: "Order Update" gives "ORDER UPDATE - <summary> By : <name>".
                // AppSettings.Instance.Operator must be set.
                await m_dbSQLite.InsertOrReplaceAsync(new PCSLog
                {
                    fldLogDateTime = DateTime.Now,
                    fldLogDescription = strType.ToUpper() + " - " + scCommand.GetSummaryOfObject() + " By : " + AppSettings.Instance.Operator.OperatorName,
                    fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
                    fldLogTypeID = objLogType.fldLogTypeID
                });
            }
        }

        public async Task LogTransactionInserts(DataTable dtTable)
        {
            // Uses the fixed description "Transaction Insert"; with no such type cached, the whole
            // table goes unlogged.
            var objLogType = GetLogType("Transaction Insert");
            if (objLogType != null)
            {
                var transactionInserts = new List<PCSLog>();
                // One log entry per data row, each stamped with its own DateTime.Now; an empty
                // table gives an empty batch and no rows.
                foreach (DataRow row in dtTable.Rows)
                {
                    transactionInserts.Add(new PCSLog
                    {
                        fldLogDateTime = DateTime.Now,
                        fldLogDescription = "TRANSACTION INSERT - " + row.GetSummaryOfObject() + " Created By : " + AppSettings.Instance.Operator.OperatorName,
                        fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
                        fldLogTypeID = objLogType.fldLogTypeID
                    });
                }

                // Inserted together in one transaction, so a failure keeps none of the batch.
                await m_dbSQLite.InsertAllAsync(transactionInserts, true);
            }
        }

        public async Task LogTransactionUpdates(DataTable dtTable)
        {
            // Same pattern as LogTransactionInserts, keyed on "Transaction Update" and worded with
            // "Updated By".
            var objLogType = GetLogType("Transaction Update");
            if (objLogType != null)
            {
                var transactionUpdates = new List<PCSLog>();
                foreach (DataRow row in dtTable.Rows)
                {
                    transactionUpdates.Add(new PCSLog
                    {
                        fldLogDateTime = DateTime.Now,
                        fldLogDescription = "TRANSACTION UPDATE - " + row.GetSummaryOfObject() + " Updated By : " + AppSettings.Instance.Operator.OperatorName,
                        fldOperatorCode = AppSettings.Instance.Operator.OperatorCode,
                        fldLogTypeID = objLogType.fldLogTypeID
                    });
                }

                await m_dbSQLite.InsertAllAsync(transactionUpdates, true);
            }
        }

        public async Task<bool> IsScanLogScanned(string strBarcode)
        {
            // Scans 7 days old or older are pruned first, so a barcode scanned earlier than that
            // counts as not scanned.
            await DeletePastScanLogBarcodes();
            // Checks across all scan logs, not just one ScanLogID, so a barcode scanned under any
            // log within the window is reported as scanned.
            return await this.m_dbSQLite.FindAsync<ScanLogBarcode>(s => s.Barcode == strBarcode) != null;
        }

        public async Task AddScanLogBarcode(Guid gScanLogID, string strBarcode)
        {
            // Pruning runs on each add as well, keeping the table within the 7-day window.
            await DeletePastScanLogBarcodes();
            await this.m_dbSQLite.InsertAsync(new ScanLogBarcode { Barcode = strBarcode, ScanLogID = gScanLogID });
        }

        public async Task DeleteRecentScanLogBarcodes(Guid gScanLogID)
        {
            // Sorted newest first so that index 0 is the latest scan of this log.
            var lstScanLogBarcode = await this.m_dbSQLite.Table<ScanLogBarcode>().Where(s => s.ScanLogID == gScanLogID).OrderByDescending(o => o.Timestamp).ToListAsync();
            // Only that one newest row is removed, which undoes the last scan; an unknown or empty
            // log leaves the table unchanged.
            if (lstScanLogBarcode.Count > 0)
                await m_dbSQLite.DeleteAsync(lstScanLogBarcode[0]);
        }

        public async Task DeletePastScanLogBarcodes()
        {
            // Cutoff is now minus 7 days; rows stamped at or before it are deleted.
            await m_dbSQLite.ExecuteAsync("DELETE FROM ScanLogBarcode WHERE Timestamp <= ?", DateTime.Now.AddDays(-7));
        }
        #endregion
    }
}
