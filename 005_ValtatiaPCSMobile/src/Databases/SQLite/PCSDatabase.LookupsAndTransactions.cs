/*
 * Loads each cached table from the SQLite connection into an in-memory list and builds ILookup
 * indexes over it, most keyed by upper-cased text, so other code can find rows without querying
 * the database. RefreshLookups starts every per-table refresh at once and logs a failure instead
 * of rethrowing it. The transaction indexes feed GetTransactionID and GetTransaction. These try
 * stricter keys first and looser ones after, and when several rows remain they use serial and date
 * checks to pick one. InsertTransactions and DeleteAllTransactions write to the table and then
 * rebuild the transaction indexes, which keeps the cache matching the table. Settings helpers read
 * and upsert DBSettings rows, and the backup and table-inspection helpers go straight to the
 * connection.
 */
using System;
using System.Threading.Tasks;
using System.IO;
using System.Linq;
using System.Collections.Generic;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

using SQLite;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    /// <summary>
    /// The database instance containing all connected sqlite operations
    /// </summary>

    public partial class PCSDatabase
    {
        /// <summary>
        /// Refresh the PCS Log Type table
        /// </summary>
        private async Task RefreshPCSLogTypeLookups()
        {
            // Reads the whole table, then assigns new list and lookup objects instead of changing
            // the old ones, so anything holding a previous lookup still sees the old snapshot. If
            // ToListAsync throws, none of the three fields change.
            m_lstPCSLogTypeList = await m_dbSQLite.Table<PCSLogType>().ToListAsync();
            // Looking up a key that is missing from an ILookup returns an empty sequence, not an
            // exception. Rows that share a key are grouped together, not rejected.
            m_lPCSLogTypeByID = m_lstPCSLogTypeList.ToLookup(p => p.fldLogTypeID);
            // Descriptions are upper-cased, so callers must upper-case the text they search for. A
            // row with a null description makes ToUpper throw after the list is already assigned,
            // which leaves the list newer than the lookups.
            m_lPCSLogTypeByDesc = m_lstPCSLogTypeList.ToLookup(p => p.fldLogTypeDescription.ToUpper());
        }

        /// <summary>
        /// Refresh the Mobile Label Printer table
        /// </summary>
        private async Task RefreshMobileLabelPrinterLookups()
        {
            m_lstMobileLabelPrinterList = await m_dbSQLite.Table<MobileLabelPrinter>().ToListAsync();
            // IDs are used as keys unchanged, while names are folded to upper case on the next
            // line.
            m_lMobileLabelPrinterByID = m_lstMobileLabelPrinterList.ToLookup(p => p.MobileLabelPrinterID);
            m_lMobileLabelPrinterByName = m_lstMobileLabelPrinterList.ToLookup(p => p.Name.ToUpper());
        }

        /// <summary>
        /// Refresh the Mobile Label Types table
        /// </summary>
        private async Task RefreshMobileLabelTypesLookups()
        {
            m_lstMobileLabelTypesList = await m_dbSQLite.Table<MobileLabelTypes>().ToListAsync();
            m_lMobileLabelTypesByID = m_lstMobileLabelTypesList.ToLookup(p => p.MobileLabelTypeID);
            // Label names that differ only in letter case end up in the same group under one
            // upper-cased key.
            m_lMobileLabelTypesByName = m_lstMobileLabelTypesList.ToLookup(p => p.LabelName.ToUpper());
        }

        /// <summary>
        /// Refresh the Supplier table
        /// </summary>
        private async Task RefreshSupplierLookups()
        {
            m_lstSuppliersList = await m_dbSQLite.Table<Supplier>().ToListAsync();
            // Codes and names are both upper-cased, so "ab1" and "AB1" fall in one group and a
            // code lookup can return more than one supplier.
            m_lSupplierByCode = m_lstSuppliersList.ToLookup(s => s.SupplierCode.ToUpper());
            m_lSupplierByName = m_lstSuppliersList.ToLookup(s => s.SupplierName.ToUpper());
        }

        /// <summary>
        /// Refresh the XUnitMeasure table
        /// </summary>
        private async Task RefreshXUnitMeasureLookups()
        {
            m_lstXUnitMeasureList = await m_dbSQLite.Table<xUnitMeasure>().ToListAsync();
            // Grouped by product code alone, so all unit-of-measure rows for one product come back
            // together.
            m_lXUnitMeasureByCode = m_lstXUnitMeasureList.ToLookup(s => s.ProductCode.ToUpper());
        }

        /// <summary>
        /// Refresh the Product Suppliers table
        /// </summary>
        private async Task RefreshProductSuppliersLookups()
        {
            m_lstProductSuppliersList = await m_dbSQLite.Table<ProductSuppliers>().ToListAsync();
            // The first index returns every supplier row for a product, and the second narrows the
            // result to one product and supplier pair.
            m_lProductSupplierByCode = m_lstProductSuppliersList.ToLookup(s => s.ProductCode.ToUpper());
            // Tuple.Create gives structural equality, so a new tuple built with the same
            // upper-cased code and supplier values finds this group. Both parts must be
            // upper-cased by the caller.
            m_lProductSupplierByCodeSupplier = m_lstProductSuppliersList.ToLookup(s => Tuple.Create(s.ProductCode.ToUpper(), s.SupplierCode.ToUpper()));
        }

        /// <summary>
        /// Refresh the Transactions table
        /// </summary>
        private async Task RefreshTransactionLookups()
        {
            // These three indexes are the keyed stages of GetTransactionID and GetTransaction.
            // Neither method does any case folding, so matches are exact-case.
            m_lstTransactionList = await m_dbSQLite.Table<Transaction>().ToListAsync();
            // Keyed by ExternalSerial as stored, so a scanned barcode only matches when it equals
            // the whole external serial.
            m_lTransactionByBarcode = m_lstTransactionList.ToLookup(s => s.ExternalSerial);
            // Pairs the product code with TransactionID, so the serial number a caller passes is
            // compared against the transaction's ID.
            m_lTransactionBySerialCode = m_lstTransactionList.ToLookup(s => Tuple.Create(s.ProductCode, s.TransactionID));
            // Exact pair of product code and external serial. The partial-serial match is done
            // later by a linear scan, not through this index.
            m_lTransactionByExternalCode = m_lstTransactionList.ToLookup(s => Tuple.Create(s.ProductCode, s.ExternalSerial));
        }

        /// <summary>
        /// Refresh the Config table
        /// </summary>
        private async Task RefreshConfigLookups()
        {
            m_lstConfigList = await m_dbSQLite.Table<Config>().ToListAsync();
            // Config keys are upper-cased, so a key differing only in case from another collapses
            // into the same group.
            m_lConfigByKey = m_lstConfigList.ToLookup(s => s.ConfigKey.ToUpper());
        }

        /// <summary>
        /// Refresh the SMS Config table
        /// </summary>
        private async Task RefreshSMSConfigLookups()
        {
            m_lstSMSConfigList = await m_dbSQLite.Table<SMSConfig>().ToListAsync();
            m_lSMSConfigByKey = m_lstSMSConfigList.ToLookup(s => s.ConfigKey.ToUpper());
        }

        /// <summary>
        /// Refresh the Operator table
        /// </summary>
        private async Task RefreshOperatorLookups()
        {
            m_lstOperatorList = await m_dbSQLite.Table<Operator>().ToListAsync();
            // Operator codes are used as keys without case folding, while names are upper-cased.
            m_lOperatorByCode = m_lstOperatorList.ToLookup(s => s.OperatorCode);
            m_lOperatorByName = m_lstOperatorList.ToLookup(s => s.OperatorName.ToUpper());
        }

        /// <summary>
        /// Refresh the Product Expiry table
        /// </summary>
        private async Task RefreshProductExpiryLookups()
        {
            m_lstProductExpiryList = await m_dbSQLite.Table<ProductExpiry>().ToListAsync();
            // Three-part key made of the upper-cased product code, the fresh flag unchanged and
            // the upper-cased package code. All three must match for a hit.
            m_lProductExpiryByProduct = m_lstProductExpiryList.ToLookup(s => Tuple.Create(s.fldProductCode.ToUpper(), s.fldProductFresh, s.fldPackageCode.ToUpper()));
        }

        /// <summary>
        /// Refresh the Transaction Status table
        /// </summary>
        private async Task RefreshTransactionStateLookups()
        {
            m_lstTransactionStateList = await m_dbSQLite.Table<TransactionState>().ToListAsync();
            // Only a description index is built, so transaction states can be found by text but
            // not by ID here.
            m_lTransactionStateByDesc = m_lstTransactionStateList.ToLookup(s => s.fldTransactionStateDescription.ToUpper());
        }

        /// <summary>
        /// Refresh the Product Type table
        /// </summary>
        private async Task RefreshProductTypeLookups()
        {
            m_lstProductTypeList = await m_dbSQLite.Table<ProductType>().ToListAsync();
            m_lProductTypeByDesc = m_lstProductTypeList.ToLookup(s => s.ProductTypeDescription.ToUpper());
            // Builds both directions, so a product type can be found by description or by ID from
            // the same snapshot.
            m_lProductTypeByID = m_lstProductTypeList.ToLookup(s => s.ProductTypeID);
        }

        /// <summary>
        /// Refresh the Mobile Menu Tab table
        /// </summary>
        private async Task RefreshMobileMenuTabLookups()
        {
            m_lstMobileMenuTabList = await m_dbSQLite.Table<MobileMenuTab>().ToListAsync();
            // Tabs are indexed by upper-cased header text only.
            m_lMobileMenuTabName = m_lstMobileMenuTabList.ToLookup(s => s.MobileMenuTabHeader.ToUpper());
        }

        /// <summary>
        /// Refresh the Mobile Menu Item table
        /// </summary>
        private async Task RefreshMobileMenuItemLookups()
        {
            m_lstMobileMenuItemList = await m_dbSQLite.Table<MobileMenuItem>().ToListAsync();
            m_lMobileMenuItemName = m_lstMobileMenuItemList.ToLookup(s => s.MobileMenuItemText.ToUpper());
            // Grouping menu items by their tab ID lets the items of one tab be fetched together,
            // alongside the text index above.
            m_lMobileMenuItemTabID = m_lstMobileMenuItemList.ToLookup(s => s.MobileMenuItemTabID);
        }

        /// <summary>
        /// Refresh the Product Category table
        /// </summary>
        private async Task RefreshProductCategoryLookups()
        {
            m_lstProductCategoryList = await m_dbSQLite.Table<ProductCategory>().ToListAsync();
            m_lProductCategoryByDesc = m_lstProductCategoryList.ToLookup(s => s.fldProductCategoryDescription.ToUpper());
        }

        /// <summary>
        /// Refresh the xLocalConfig table
        /// </summary>
        private async Task RefreshXLocalConfigLookups()
        {
            m_lstXLocalConfigList = await m_dbSQLite.Table<xLocalConfig>().ToListAsync();
            m_lXLocalConfigByKey = m_lstXLocalConfigList.ToLookup(s => s.LocalConfigKey.ToUpper());
        }

        /// <summary>
        /// Refresh the Specie table
        /// </summary>
        private async Task RefreshSpecieLookups()
        {
            m_lstSpecieList = await m_dbSQLite.Table<Specie>().ToListAsync();
            m_lSpecieByDesc = m_lstSpecieList.ToLookup(s => s.fldSpecieDescription.ToUpper());
            // The ID index uses fldSpecieCode unchanged, while descriptions are upper-cased.
            m_lSpecieByID = m_lstSpecieList.ToLookup(s => s.fldSpecieCode);
        }

        /// <summary>
        /// Refresh the Order Template table
        /// </summary>
        private async Task RefreshOrderTemplateLookups()
        {
            m_lstOrderTemplateList = await m_dbSQLite.Table<OrderTemplate>().ToListAsync();
            // Several templates can share a supplier, and each lookup returns all of them.
            m_lOrderTemplateBySupplierCode = m_lstOrderTemplateList.ToLookup(s => s.OrderTemplateSupplierCode.ToUpper());
        }

        /// <summary>
        /// Refresh the Unit of Measure table
        /// </summary>
        private async Task RefreshUnitMeasureLookups()
        {
            m_lstUnitMeasureList = await m_dbSQLite.Table<UnitMeasure>().ToListAsync();
            // Indexed by the upper-cased measure text.
            m_lUnitMeasureByName = m_lstUnitMeasureList.ToLookup(s => s.fldUnitMeasure.ToUpper());
        }



        /// <summary>
        /// Refresh all lookups
        /// </summary>
        public async Task RefreshLookups()
        {
            // Every refresh is started before any is awaited, and all of them share the one async
            // connection. Each refresh assigns its own fields, so concurrent refreshes never
            // overwrite each other's results. Awaiting WhenAll rethrows only the first failure,
            // and the catch logs it and returns normally. Callers cannot tell that a refresh
            // failed, and a failed table keeps whatever it held before.
            try
            {
                // Refresh Lookups
                await Task.WhenAll(
                    RefreshPackageLookups(),
                    RefreshProductLookups(),
                    RefreshProductBarcodeLookups(),
                    RefreshSMSProductLookups(),
                    RefreshPalletLocationLookups(),
                    RefreshStocktakeLocationLookups(),
                    RefreshCompanyLookups(),
                    RefreshProductLocationLookups(),
                    RefreshPCSLogTypeLookups(),
                    RefreshMobileLabelPrinterLookups(),
                    RefreshMobileLabelTypesLookups(),
                    RefreshSupplierLookups(),
                    RefreshXUnitMeasureLookups(),
                    RefreshProductSuppliersLookups(),
                    RefreshTransactionLookups(),
                    RefreshConfigLookups(),
                    RefreshSMSConfigLookups(),
                    RefreshXLocalConfigLookups(),
                    RefreshOperatorLookups(),
                    RefreshProductExpiryLookups(),
                    RefreshTransactionStateLookups(),
                    RefreshProductTypeLookups(),
                    RefreshMobileMenuTabLookups(),
                    RefreshMobileMenuItemLookups(),
                    RefreshProductCategoryLookups(),
                    RefreshSpecieLookups(),
                    RefreshOrderTemplateLookups(),
                    RefreshUnitMeasureLookups(),
                    RefreshOrdersLocationLookups()
                );
            }
            catch (System.Exception ex)
            {
                // The exception is logged and swallowed, so startup or sync code calling this
                // carries on with the cached data it already had.
                AppSettings.Instance.LogSqliteError(ex, "RefreshLookups");
            }
        }




        /// <summary>
        /// Get the tables used by the database
        /// </summary>
        /// <returns>The tables as a list</returns>
        public List<TableMapping> GetTables()
        {
            // Copies the connection's current table mappings into a new list, which callers can
            // change without touching the connection's own collection.
            return m_dbSQLite.TableMappings.ToList();
        }

        /// <summary>
        /// Get all the data from a table
        /// </summary>
        public async Task<List<object>> GetAllData(TableMapping tmTable, string strColumns)
        {
            // Column list and table name are placed directly into the SQL text, so strColumns must
            // be valid SQL such as "*" or "ColA, ColB". The rows come back as objects of the
            // mapping's mapped type.
            return await m_dbSQLite.QueryAsync(tmTable, "SELECT " + strColumns + " FROM " + tmTable.TableName + ";");
        }



        /// <summary>
        /// Backup the database
        /// </summary>
        public async Task Backup(string strPath)
        {
            // The file name carries local time formatted as year, month, day, then hour, minute,
            // second. Two backups into the same folder within one second get the same name.
            await m_dbSQLite.BackupAsync(Path.Combine(strPath, string.Format("PCSMobileDB_Backup_{0:yyyyMMdd_HHmmss}.db3", DateTime.Now)));
        }



        /// <summary>
        /// Get all transactions from the database
        /// </summary>
        public List<Transaction> GetTransactions()
        {
            // Returns the cached list itself, not a copy, as of the last transaction refresh. A
            // refresh replaces the list, so a reference kept from before it stops reflecting the
            // table.
            return m_lstTransactionList;
        }
        /// <summary>
        /// Get a transaction ID from attributes
        /// </summary>
        public long GetTransactionID(string strBarcode, string strCode, string strExternal, long lngSerialNo, DateTime? dtProductionDate = null, DateTime? dtUseByDate = null)
        {
            // Searching only happens when both strExternal and strCode are non-blank. Otherwise
            // the method returns -1 straight away, even if the barcode or serial would match.
            List<Transaction> lstTransactions = new List<Transaction>();
            if (!string.IsNullOrWhiteSpace(strExternal) && !string.IsNullOrWhiteSpace(strCode))
            {
                // Stage one is an exact match of the barcode against ExternalSerial.
                lstTransactions = m_lTransactionByBarcode[strBarcode].ToList();

                // A single hit ends the search. Several hits skip every later keyed stage, because
                // those stages only run when the list is empty, and go straight to the loop below.
                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0].TransactionID;
                }

                if (lstTransactions.Count < 1)
                {
                    // Stage two runs only if stage one found nothing, and it matches product code
                    // plus lngSerialNo taken as a TransactionID.
                    lstTransactions = m_lTransactionBySerialCode[Tuple.Create(strCode, lngSerialNo)].ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0].TransactionID;
                }

                if (lstTransactions.Count < 1)
                {
                    // Stage three is the exact pair of product code and external serial.
                    lstTransactions = m_lTransactionByExternalCode[Tuple.Create(strCode, strExternal)].ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0].TransactionID;
                }

                if (lstTransactions.Count < 1)
                {
                    // Stage four scans the full list for the product code with an external serial
                    // containing strExternal. This is a case-sensitive substring test, so "4567"
                    // matches "ABC4567XYZ".
                    lstTransactions = m_lstTransactionList.Where(s => s.ProductCode == strCode && s.ExternalSerial.Contains(strExternal)).ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0].TransactionID;
                }

                // The loop picks the first transaction, in list order, that passes its checks. For
                // example, if two rows both contain "4567" and only the second has an expiry date
                // equal to dtUseByDate, the second row's ID is returned. If no row passes, the
                // method returns -1.
                if (lstTransactions.Count > 1)
                {
                    foreach (Transaction objTransaction in lstTransactions)
                    {
                        string strExternalSerial = objTransaction.ExternalSerial;
                        long lngInternalSerial = objTransaction.TransactionID;
                        DateTime dtExpiryDate = objTransaction.TransactionExpiryDate;
                        DateTime dtProduceDate = objTransaction.TransactionDateTime;

                        // Serials longer than 13 characters are checked against the barcode and
                        // external text first, with the internal serial as the fallback. Shorter
                        // serials get those checks the other way round (see the else branch).
                        if (strExternalSerial.Length > 13)
                        {
                            // Check for barcode match
                            if (strExternalSerial == strBarcode)
                            {
                                // A full barcode match wins before any date check.
                                return objTransaction.TransactionID;
                            }

                            // Transaction has an external serial, so check is based on this
                            else if (strExternalSerial.Contains(strExternal))
                            {
                                // Check expiry date
                                if (dtUseByDate != null)
                                {
                                    // Only calendar dates are compared, so the time of day is
                                    // ignored. The use-by date is checked before the production
                                    // date, and either one matching is enough.
                                    if (dtExpiryDate.Date == dtUseByDate.Value.Date)
                                    {
                                        return objTransaction.TransactionID;
                                    }
                                }
                                // Check prod date
                                if (dtProductionDate != null)
                                {
                                    if (dtProduceDate.Date == dtProductionDate.Value.Date)
                                    {
                                        return objTransaction.TransactionID;
                                    }
                                }
                            }
                            else if (lngInternalSerial == lngSerialNo)
                            {
                                return objTransaction.TransactionID;
                            }
                        }
                        else
                        {
                            // Transaction has no external serial, so compare as an internal serial
                            if (lngInternalSerial == lngSerialNo)
                            {
                                return objTransaction.TransactionID;
                            }
                            else if (strExternalSerial.Contains(strExternal))
                            {
                                // Check expiry date
                                if (dtUseByDate != null)
                                {
                                    // Same date-only comparison as in the long-serial branch, with
                                    // the use-by date checked before the production date.
                                    if (dtExpiryDate.Date == dtUseByDate.Value.Date)
                                    {
                                        return objTransaction.TransactionID;
                                    }
                                }
                                // Check prod date
                                if (dtProductionDate != null)
                                {
                                    if (dtProduceDate.Date == dtProductionDate.Value.Date)
                                    {
                                        return objTransaction.TransactionID;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Nothing found so return -1
            return -1;
        }
        /// <summary>
        /// Get a transaction from attributes
        /// </summary>
        public Transaction GetTransaction(string strBarcode, string strCode, string strExternal, long lngSerialNo, DateTime? dtProductionDate = null, DateTime? dtUseByDate = null)
        {
            // Follows the same stages and checks as GetTransactionID but returns the matched row,
            // or null where that method returns -1. A change to the matching rules in one method
            // needs the same change in the other, or the two will disagree.
            List<Transaction> lstTransactions = new List<Transaction>();
            if (!string.IsNullOrWhiteSpace(strExternal) && !string.IsNullOrWhiteSpace(strCode))
            {
                // Stage one, an exact barcode match on ExternalSerial. Several hits skip the
                // remaining keyed stages and go straight to the disambiguation loop.
                lstTransactions = m_lTransactionByBarcode[strBarcode].ToList();

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0];
                }

                if (lstTransactions.Count < 1)
                {
                    lstTransactions = m_lTransactionBySerialCode[Tuple.Create(strCode, lngSerialNo)].ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0];
                }

                if (lstTransactions.Count < 1)
                {
                    lstTransactions = m_lTransactionByExternalCode[Tuple.Create(strCode, strExternal)].ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0];
                }

                if (lstTransactions.Count < 1)
                {
                    // Case-sensitive substring scan over the whole cached list, used only after
                    // the three keyed lookups have all come back empty.
                    lstTransactions = m_lstTransactionList.Where(s => s.ProductCode == strCode && s.ExternalSerial.Contains(strExternal)).ToList();
                }

                if (lstTransactions.Count == 1)
                {
                    return lstTransactions[0];
                }

                if (lstTransactions.Count > 1)
                {
                    foreach (Transaction objTransaction in lstTransactions)
                    {
                        string strExternalSerial = objTransaction.ExternalSerial;
                        long lngInternalSerial = objTransaction.TransactionID;
                        DateTime dtExpiryDate = objTransaction.TransactionExpiryDate;
                        DateTime dtProduceDate = objTransaction.TransactionDateTime;

                        // Same 13-character split as GetTransactionID. Longer serials check the
                        // barcode and external text before the internal serial.
                        if (strExternalSerial.Length > 13)
                        {
                            // Check for barcode match
                            if (strExternalSerial == strBarcode)
                            {
                                return objTransaction;
                            }

                            // Transaction has an external serial, so check is based on this
                            else if (strExternalSerial.Contains(strExternal))
                            {
                                // Check expiry date
                                if (dtUseByDate != null)
                                {
                                    if (dtExpiryDate.Date == dtUseByDate.Value.Date)
                                    {
                                        return objTransaction;
                                    }
                                }
                                // Check prod date
                                if (dtProductionDate != null)
                                {
                                    if (dtProduceDate.Date == dtProductionDate.Value.Date)
                                    {
                                        return objTransaction;
                                    }
                                }
                            }
                            else if (lngInternalSerial == lngSerialNo)
                            {
                                return objTransaction;
                            }
                        }
                        else
                        {
                            // Transaction has no external serial, so compare as an internal serial
                            if (lngInternalSerial == lngSerialNo)
                            {
                                return objTransaction;
                            }
                            else if (strExternalSerial.Contains(strExternal))
                            {
                                // Check expiry date
                                if (dtUseByDate != null)
                                {
                                    if (dtExpiryDate.Date == dtUseByDate.Value.Date)
                                    {
                                        return objTransaction;
                                    }
                                }
                                // Check prod date
                                if (dtProductionDate != null)
                                {
                                    if (dtProduceDate.Date == dtProductionDate.Value.Date)
                                    {
                                        return objTransaction;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Nothing found so return as null
            return null;
        }

        /// <summary>
        /// Insert transactions into the database
        /// </summary>
        public async Task InsertTransactions(List<Transaction> lstTransactions)
        {
            // The true argument makes SQLite-net insert every row inside one transaction, so a
            // failure inserts none of them. The refresh afterwards rebuilds the cache from the
            // table. If the insert throws, the refresh is skipped and the cache stays unchanged.
            await m_dbSQLite.InsertAllAsync(lstTransactions, true);
            await RefreshTransactionLookups();
        }

        /// <summary>
        /// Delete all transactions from the database
        /// </summary>
        public async Task DeleteAllTransactions()
        {
            // The table name is quoted because TRANSACTION is an SQL keyword. Every row is
            // removed, and the refresh then leaves the cached list and indexes empty.
            await m_dbSQLite.ExecuteAsync("DELETE FROM \"Transaction\"");
            await RefreshTransactionLookups();
        }



        /// <summary>
        /// Get settings from the database
        /// </summary>
        public async Task<DBSettings> GetSettings(string strCode)
        {
            // Returns the first row whose SettingsCode equals strCode, or null when there is none.
            // The comparison runs in SQL, not against any cache.
            return await m_dbSQLite.FindAsync<DBSettings>(c => c.SettingsCode == strCode);
        }

        /// <summary>
        /// Saves or updates settings
        /// </summary>
        public async Task InsertSettings(DBSettings objSettings)
        {
            // Inserts the row, or replaces an existing row that has the same primary key.
            await m_dbSQLite.InsertOrReplaceAsync(objSettings);
        }

        /// <summary>
        /// Inserts downloaded data date time settings
        /// </summary>
        public async Task InsertSettings(string strCode, DateTime dtDate)
        {
            // Only the code and date are set, so every other DBSettings property keeps its default
            // value and replaces whatever an existing row held for it.
            await InsertSettings(new DBSettings { SettingsCode = strCode, DownloadedDataDateTime = dtDate });
        }
    }
}
