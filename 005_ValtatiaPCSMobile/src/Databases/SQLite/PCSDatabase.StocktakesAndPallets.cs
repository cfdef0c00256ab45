/*
 * Reads and writes the app's local SQLite tables: stocktakes and their detail lines, pallets,
 * pallet details, pallet locations, config, SMS config, batches, batch records, suppliers,
 * vehicles, buckets, skip bins and sizes. Most reads query the database through m_dbSQLite on each
 * call. Pallet locations, config, SMS config and suppliers are instead read from in-memory lists
 * and keyed lookups, and each write to those four tables here is followed by its Refresh...Lookups
 * call so the cached copies match the tables. Stocktake reads depend on
 * AppSettings.Instance.ShowFullStocktakeList, and child rows of stocktakes and pallets are deleted
 * explicitly alongside their parent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        /// <summary>
        /// Returns non-deleted stocktakes, newest DateEntered first. When ShowFullStocktakeList is
        /// on, blnIsUploaded is ignored and both uploaded and pending stocktakes are returned;
        /// otherwise only those whose IsUploaded equals blnIsUploaded are returned, so the default
        /// call lists pending ones.
        /// </summary>
        public async Task<List<Stocktake>> GetStocktakes(bool blnIsUploaded = false)
        {
            if (AppSettings.Instance.ShowFullStocktakeList)
            {
                return await m_dbSQLite.Table<Stocktake>().Where(c => c.IsDeleted != true).OrderByDescending(c => c.DateEntered).ToListAsync();
            }
            else
            {
                return await m_dbSQLite.Table<Stocktake>().Where(c => c.IsDeleted != true && c.IsUploaded == blnIsUploaded).OrderByDescending(c => c.DateEntered).ToListAsync();
            }
        }

        /// <summary>
        /// FindAsync returns the first row matching the predicate, or null when no stocktake has
        /// this ID.
        /// </summary>
        public async Task<Stocktake> GetStocktake(Guid guidID)
        {
            return await m_dbSQLite.FindAsync<Stocktake>(c => c.ID == guidID);
        }

        /// <summary>
        /// Counts stocktakes that are neither uploaded nor deleted, whatever ShowFullStocktakeList
        /// is set to.
        /// </summary>
        public async Task<int> GetTotalStocktakes()
        {
            return await m_dbSQLite.Table<Stocktake>().Where(c => c.IsUploaded == false && c.IsDeleted == false).CountAsync();
        }

        /// <summary>
        /// Finds the open stocktake for a location: not uploaded and not deleted. Returns null if
        /// none exists; if several match, FindAsync returns just one of them.
        /// </summary>
        public async Task<Stocktake> GetStocktakeByLocationID(long lngID)
        {
            return await m_dbSQLite.FindAsync<Stocktake>(c => c.StocktakeLocationID == lngID && c.IsUploaded != true && c.IsDeleted != true);
        }

        /// <summary>
        /// Both date bounds are inclusive and, unlike the single-argument overload, uploaded
        /// stocktakes can match here. For example, a start of 00:00 and an end of 23:59:59 on the
        /// same day find a stocktake entered at any time that day.
        /// </summary>
        public async Task<Stocktake> GetStocktakeByLocationID(long lngID, DateTime dteStartDate, DateTime dteEndDate)
        {
            return await m_dbSQLite.FindAsync<Stocktake>(c => c.StocktakeLocationID == lngID
                                                              && (c.DateEntered >= dteStartDate && c.DateEntered <= dteEndDate)
                                                              && c.IsDeleted != true);
        }

        public async Task InsertStocktake(Stocktake objStocktake)
        {
            await m_dbSQLite.InsertAsync(objStocktake);
        }

        public async Task UpdateStocktake(Stocktake objStocktake)
        {
            await m_dbSQLite.UpdateAsync(objStocktake);
        }

        /// <summary>
        /// Purges stocktakes entered 90 or more days ago, whether uploaded, pending or
        /// soft-deleted, along with their detail lines.
        /// </summary>
        public async Task DeleteOldStocktakes()
        {
            // The cutoff is taken from the current local time. Run at 12:00, a stocktake entered
            // exactly 90 days earlier at 11:00 is purged, but one entered at 13:00 that day is
            // kept.
            DateTime dte90DaysAgo = DateTime.Now.AddDays(-90);

            List<Stocktake> lstOldStocktakes = await m_dbSQLite.Table<Stocktake>().Where(c => c.DateEntered <= dte90DaysAgo).ToListAsync();
            // Each stocktake and its details are deleted in separate awaited statements with no
            // transaction, so a failure partway leaves earlier stocktakes already removed.
            foreach (Stocktake objStocktake in lstOldStocktakes)
            {
                //Stocktake
                await m_dbSQLite.DeleteAsync(objStocktake);

                //Stocktake Details
                await m_dbSQLite.QueryAsync<StocktakeDetail>("DELETE FROM StocktakeDetail WHERE StocktakeID =?", objStocktake.ID);
            }
        }

        /// <summary>
        /// Only the Stocktake table is cleared here; StocktakeDetail rows are left in place.
        /// </summary>
        public async Task DeleteAllStocktakes()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Stocktake");
        }

        public async Task<List<StocktakeDetail>> GetStocktakeDetails()
        {
            return await m_dbSQLite.Table<StocktakeDetail>().ToListAsync();
        }

        /// <summary>
        /// Detail lines are joined to their parent stocktake so that lines of a soft-deleted
        /// stocktake are excluded, and also lines of an uploaded stocktake unless
        /// ShowFullStocktakeList is on. If the parent row is missing, the inner join returns an
        /// empty list.
        /// </summary>
        public async Task<List<StocktakeDetail>> GetStocktakeDetails(Guid guidStocktakeID)
        {
            List<StocktakeDetail> lstStocktakeDetails = new List<StocktakeDetail>();

            if (AppSettings.Instance.ShowFullStocktakeList)
            {
                // Only the listed columns are selected, so any other StocktakeDetail property
                // keeps its default value in the returned objects. Lines come back newest first.
                lstStocktakeDetails = await m_dbSQLite.QueryAsync<StocktakeDetail>(@"Select std.ID, std.StocktakeID, std.BarcodeScanned, std.ProductCode, std.ProductBarcode, std.ProductDescription, std.Qty, std.Weight, std.SerialNo, std.DateEntered, std.OriginalBarcode, std.AllowEdit  
                                                             FROM  Stocktake st 
                                                             INNER JOIN StocktakeDetail std ON st.ID=std.StocktakeID
                                                             WHERE (st.IsDeleted!=1) AND std.StocktakeID =?
                                                             ORDER BY std.DateEntered DESC
                                                          ", guidStocktakeID);
            }
            else
            {
                lstStocktakeDetails = await m_dbSQLite.QueryAsync<StocktakeDetail>(@"Select std.ID, std.StocktakeID, std.BarcodeScanned, std.ProductCode, std.ProductBarcode, std.ProductDescription, std.Qty, std.Weight, std.SerialNo, std.DateEntered, std.OriginalBarcode, std.AllowEdit 
                                                             FROM  Stocktake st 
                                                             INNER JOIN StocktakeDetail std ON st.ID=std.StocktakeID
                                                             WHERE (st.IsDeleted!=1) AND (st.IsUploaded !=1) AND std.StocktakeID =?
                                                             ORDER BY std.DateEntered DESC
                                                          ", guidStocktakeID);
            }

            return lstStocktakeDetails;
        }

        public async Task<StocktakeDetail> GetStocktakeDetail(Guid guidID)
        {
            return await m_dbSQLite.FindAsync<StocktakeDetail>(c => c.ID == guidID);
        }

        public async Task InsertStocktakeDetail(StocktakeDetail objStocktakeDetail)
        {
            await m_dbSQLite.InsertAsync(objStocktakeDetail);
        }

        public async Task UpdateStocktakeDetail(StocktakeDetail objStocktakeDetail)
        {
            await m_dbSQLite.UpdateAsync(objStocktakeDetail);
        }

        public async Task DeleteStocktakeDetail(StocktakeDetail objStocktakeDetail)
        {
            await m_dbSQLite.DeleteAsync(objStocktakeDetail);
        }

        /// <summary>
        /// Served from the cached list rather than the table, and sorted by description into a new
        /// list so the cache order is not changed.
        /// </summary>
        public List<PalletLocation> GetPalletLocations()
        {
            return m_lstPalletLocationsList.OrderBy(p => p.PalletLocationDescription).ToList();
        }

        public List<PalletLocation> GetPalletLocations(string strExclude)
        {
            // The comparison upper-cases both sides, so excluding "stock" also drops a location
            // described as "Stock". A null strExclude, or a location with a null description,
            // throws.
            return m_lstPalletLocationsList.Where(p => p.PalletLocationDescription.ToUpper() != strExclude.ToUpper()).OrderBy(p => p.PalletLocationDescription).ToList();
        }

        public PalletLocation GetPalletLocation(long lngID)
        {
            // Reads the ID-keyed cache built by RefreshPalletLocationLookups; FirstOrDefault gives
            // null when the key holds no entry.
            return m_lPalletLocationByID[lngID].FirstOrDefault();
        }

        public PalletLocation GetPalletLocation(string strDescription)
        {
            // The description is upper-cased before the lookup, so it only finds entries stored
            // under upper-case keys.
            return m_lPalletLocationByDesc[strDescription.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Resolves the configured default location name to its PalletLocationID. It returns 0 when
        /// the name matches no cached location.
        /// </summary>
        public long GetDefaultPalletLocationID()
        {
            long lngLocationID = 0;

            // "Stock" is used when no DefaultTransactionLocation config row exists. With no config
            // row and a location described "Stock", the name becomes "STOCK" and the lookup
            // returns that location's ID.
            string strDefaultLocation = "Stock";
            Config objSetting = GetConfig("DefaultTransactionLocation");
            if (objSetting != null)
            {
                strDefaultLocation = objSetting.ConfigValue;
            }

            //Now we match up the PalletlocationID
            var objLocation = GetPalletLocation(strDefaultLocation.ToUpper());
            if (objLocation != null)
            {
                lngLocationID = objLocation.PalletLocationID;
            }

            return lngLocationID;
        }

        public async Task InsertPalletLocation(PalletLocation objPalletLocation)
        {
            await m_dbSQLite.InsertAsync(objPalletLocation);
            // The cached lists are rebuilt after every insert so the synchronous getters above see
            // the new row.
            await RefreshPalletLocationLookups();
        }

        /// <summary>
        /// All rows go in through a single InsertAllAsync call, followed by one cache refresh for
        /// the whole batch.
        /// </summary>
        public async Task InsertPalletLocations(List<PalletLocation> lstPalletLocations)
        {
            await m_dbSQLite.InsertAllAsync(lstPalletLocations);
            await RefreshPalletLocationLookups();
        }

        public async Task DeleteAllPalletLocations()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM PalletLocation");
            // The refresh runs after the delete so the caches empty too. Without it, lookups would
            // keep returning deleted locations.
            await RefreshPalletLocationLookups();
        }

        #region Pallet
        public async Task<List<Pallet>> GetPallets()
        {
            return await m_dbSQLite.Table<Pallet>().ToListAsync();
        }

        /// <summary>
        /// Newest PalletDateTime first.
        /// </summary>
        public async Task<List<Pallet>> GetPalletsOrderByDescending()
        {
            return await m_dbSQLite.Table<Pallet>().OrderByDescending(o => o.PalletDateTime).ToListAsync();
        }

        /// <summary>
        /// Returns null when no pallet has this PalletID.
        /// </summary>
        public async Task<Pallet> GetPallet(long lngID)
        {
            return await m_dbSQLite.FindAsync<Pallet>(c => c.PalletID == lngID);
        }

        public async Task InsertPallet(Pallet objPallet)
        {
            await m_dbSQLite.InsertAsync(objPallet);
        }

        public async Task InsertPallets(List<Pallet> lstPallets)
        {
            await m_dbSQLite.InsertAllAsync(lstPallets);
        }

        public async Task DeleteAllPallets()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Pallet");
        }

        /// <summary>
        /// Works as an upsert: UpdateAsync matches on the primary key and returns the number of
        /// rows changed. A return of 0 means no row with that key exists yet, so the pallet is
        /// inserted instead.
        /// </summary>
        public async Task SavePallet(Pallet objPallet)
        {
            // Update
            if ((await m_dbSQLite.UpdateAsync(objPallet)) == 0)
            {
                // Insert
                await m_dbSQLite.InsertAsync(objPallet);
            }
        }

        /// <summary>
        /// The returned count covers only the Pallet row, not the detail rows removed afterwards by
        /// DeleteCachePalletDetailsByPalletID.
        /// </summary>
        public async Task<int> DeletePallet(Pallet objPallet)
        {
            //Main Pallet
            var intRowsAffected = await m_dbSQLite.DeleteAsync(objPallet);

            //Pallet Details
            await DeleteCachePalletDetailsByPalletID(objPallet.PalletID);

            return intRowsAffected;
        }

        /// <summary>
        /// When no pallet has this ID, nothing is deleted, the detail cleanup is not called and 0
        /// is returned.
        /// </summary>
        public async Task<int> DeletePallet(long lngID)
        {
            var intRowsAffected = 0;

            var objPallet = await m_dbSQLite.FindAsync<Pallet>(c => c.PalletID == lngID);
            if (objPallet != null)
            {
                //Main Pallet
                intRowsAffected = await m_dbSQLite.DeleteAsync(objPallet);

                //Pallet Details
                await DeleteCachePalletDetailsByPalletID(objPallet.PalletID);
            }

            return intRowsAffected;
        }
        #endregion

        #region Pallet Details
        public async Task<List<PalletDetails>> GetPalletDetails()
        {
            return await m_dbSQLite.Table<PalletDetails>().ToListAsync();
        }

        public async Task<PalletDetails> GetPalletDetail(long lngID)
        {
            // The match is on PalletID, not on the detail row's own key, so this returns one
            // detail row belonging to the given pallet, or null if it has none.
            return await m_dbSQLite.FindAsync<PalletDetails>(c => c.PalletID == lngID);
        }

        public async Task InsertPalletDetails(PalletDetails objPalletDetail)
        {
            await m_dbSQLite.InsertAsync(objPalletDetail);
        }

        public async Task DeleteAllPalletDetails()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM PalletDetails");
        }
        #endregion

        #region Config   
        /// <summary>
        /// This checks the cached list, not the table, so it reflects the table only as of the last
        /// RefreshConfigLookups.
        /// </summary>
        public bool ConfigTableHasValues()
        {
            return m_lstConfigList.Count > 0;
        }

        public List<Config> GetConfigs()
        {
            // Returns the cached list instance itself. Changes a caller makes to this list alter
            // the cache until the next refresh.
            return m_lstConfigList;
        }

        public Config GetConfig(string key)
        {
            // The key is upper-cased before lookup, and null is returned for a key that is not
            // present.
            return m_lConfigByKey[key.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// The default is used only when the key is absent. A row that exists with an empty value
        /// returns that empty value.
        /// </summary>
        public string GetConfigValue(string strKey, string strDefaultValue)
        {
            var objConfig = m_lConfigByKey[strKey.ToUpper()].FirstOrDefault();
            if (objConfig != null)
            {
                return objConfig.ConfigValue;
            }

            return strDefaultValue;
        }

        /// <summary>
        /// When the key exists, its stored text is converted with Converters.ConvertToBoolean, even
        /// if the text is unrecognised; blnDefaultValue applies only when no row has this key.
        /// </summary>
        public bool GetConfigBoolean(string strKey, bool blnDefaultValue)
        {
            bool blnReturnValue = false;

            var objConfig = m_lConfigByKey[strKey.ToUpper()].FirstOrDefault();
            if (objConfig != null)
            {
                blnReturnValue = Converters.ConvertToBoolean(objConfig.ConfigValue);
            }
            else
            {
                blnReturnValue = blnDefaultValue;
            }

            return blnReturnValue;
        }

        public async Task InsertConfig(Config objConfig)
        {
            await m_dbSQLite.InsertAsync(objConfig);
            await RefreshConfigLookups();
        }

        /// <summary>
        /// UpdateAsync matches on the primary key. The cache is refreshed afterwards so GetConfig
        /// returns the new value.
        /// </summary>
        public async Task UpdateConfig(Config objConfig)
        {
            await m_dbSQLite.UpdateAsync(objConfig);
            await RefreshConfigLookups();
        }

        public async Task InsertConfigs(List<Config> lstConfigs)
        {
            await m_dbSQLite.InsertAllAsync(lstConfigs);
            await RefreshConfigLookups();
        }

        public async Task DeleteAllConfig()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Config");
            await RefreshConfigLookups();
        }

        /// <summary>
        /// Drops and recreates the table from the current Config mapping, which removes every row
        /// and applies any schema change. The refresh then leaves the config caches empty.
        /// </summary>
        public async Task DropCreateConfigs()
        {
            await m_dbSQLite.DropTableAsync<Config>();
            await m_dbSQLite.CreateTableAsync<Config>();
            await RefreshConfigLookups();
        }
        #endregion

        #region SMSConfig    
        public List<SMSConfig> GetSMSConfigs()
        {
            return m_lstSMSConfigList;
        }

        public SMSConfig GetSMSConfig(string key)
        {
            // Same keying as GetConfig: the key is upper-cased first and null is returned when it
            // is not present.
            return m_lSMSConfigByKey[key.ToUpper()].FirstOrDefault();
        }

        /// <summary>
        /// Falls back to strDefaultValue only when no SMS config row has this key.
        /// </summary>
        public string GetSMSConfigValue(string strKey, string strDefaultValue)
        {
            var objConfig = m_lSMSConfigByKey[strKey.ToUpper()].FirstOrDefault();
            if (objConfig != null)
            {
                return objConfig.ConfigValue;
            }

            return strDefaultValue;
        }

        public async Task InsertSMSConfig(SMSConfig objConfig)
        {
            await m_dbSQLite.InsertAsync(objConfig);
            await RefreshSMSConfigLookups();
        }

        public async Task InsertSMSConfigs(List<SMSConfig> lstConfigs)
        {
            await m_dbSQLite.InsertAllAsync(lstConfigs);
            await RefreshSMSConfigLookups();
        }

        public async Task DeleteAllSMSConfig()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SMSConfig");
            await RefreshSMSConfigLookups();
        }

        /// <summary>
        /// Recreates the SMSConfig table empty from its current mapping, then refreshes the SMS
        /// config caches to match.
        /// </summary>
        public async Task DropCreateSMSConfig()
        {
            await m_dbSQLite.DropTableAsync<SMSConfig>();
            await m_dbSQLite.CreateTableAsync<SMSConfig>();
            await RefreshSMSConfigLookups();
        }
        #endregion

        #region Batch
        public async Task<List<Batch>> GetBatch()
        {
            return await m_dbSQLite.Table<Batch>().ToListAsync();
        }

        /// <summary>
        /// Looks up by BatchID; use GetBatchByNo to match on BatchNo instead. Both return null when
        /// nothing matches.
        /// </summary>
        public async Task<Batch> GetBatch(long lngID)
        {
            return await m_dbSQLite.FindAsync<Batch>(c => c.BatchID == lngID);
        }

        public async Task<Batch> GetBatchByNo(long lngNo)
        {
            return await m_dbSQLite.FindAsync<Batch>(c => c.BatchNo == lngNo);
        }

        public async Task InsertBatch(Batch objBatch)
        {
            await m_dbSQLite.InsertAsync(objBatch);
        }

        public async Task InsertBatchs(List<Batch> lstBatchs)
        {
            await m_dbSQLite.InsertAllAsync(lstBatchs);
        }

        public async Task DeleteAllBatch()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Batch");
        }

        /// <summary>
        /// Batch has no in-memory cache, so unlike config no refresh follows the recreate.
        /// </summary>
        public async Task DropCreateBatch()
        {
            await m_dbSQLite.DropTableAsync<Batch>();
            await m_dbSQLite.CreateTableAsync<Batch>();
        }
        #endregion

        #region BatchRecord
        public async Task<List<BatchRecord>> GetBatchRecords()
        {
            return await m_dbSQLite.Table<BatchRecord>().ToListAsync();
        }

        /// <summary>
        /// Returns true when at least one batch record holds exactly this kill number.
        /// </summary>
        public async Task<bool> CheckCarcassBatchScanned(string strKillNumber)
        {
            return await m_dbSQLite.FindAsync<BatchRecord>(c => c.KillNumber.Equals(strKillNumber)) != null;
        }

        public async Task InsertBatchRecord(BatchRecord objBatchRecord)
        {
            await m_dbSQLite.InsertAsync(objBatchRecord);
        }

        public async Task InsertBatchRecords(List<BatchRecord> lstBatchRecords)
        {
            await m_dbSQLite.InsertAllAsync(lstBatchRecords);
        }

        public async Task DeleteBatchRecord(BatchRecord objBatchRecord)
        {
            await m_dbSQLite.DeleteAsync(objBatchRecord);
        }

        public async Task DeleteAllBatchRecord()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM BatchRecord");
        }
        #endregion

        #region Supplier
        public List<Supplier> GetSuppliers()
        {
            // Returns the cached supplier list instance, not a copy and not a fresh query.
            return m_lstSuppliersList;
        }

        public List<Supplier> GetSuppliers(string strText)
        {
            // Case-insensitive substring match on code or name, so "smi" finds both code "SMI01"
            // and a name containing "Smith". An empty strText matches every supplier, and a null
            // strText throws.
            return m_lstSuppliersList.Where(s => s.SupplierCode.ToUpper().Contains(strText.ToUpper()) ||
                                                 s.SupplierName.ToUpper().Contains(strText.ToUpper()))
                                                .ToList();
        }

        public Supplier GetSupplier(string strCode)
        {
            // Unlike the config and pallet-location lookups, the code is used as given without
            // upper-casing, so it must match the stored key exactly.
            return m_lSupplierByCode[strCode].FirstOrDefault();
        }

        public async Task InsertSupplier(Supplier objSupplier)
        {
            await m_dbSQLite.InsertAsync(objSupplier);
            await RefreshSupplierLookups();
        }

        public async Task InsertSuppliers(List<Supplier> lstSuppliers)
        {
            await m_dbSQLite.InsertAllAsync(lstSuppliers);
            await RefreshSupplierLookups();
        }

        public async Task DeleteAllSupplier()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Supplier");
            // Refreshing after the delete empties the supplier caches so GetSuppliers stops
            // returning the removed rows.
            await RefreshSupplierLookups();
        }
        #endregion

        #region Vehicle
        public async Task<List<Vehicle>> GetVehicles()
        {
            return await m_dbSQLite.Table<Vehicle>().ToListAsync();
        }

        /// <summary>
        /// Vehicles, buckets, skip bins and sizes are not cached; each call queries the table
        /// directly. Returns null when no vehicle has this ID.
        /// </summary>
        public async Task<Vehicle> GetVehicle(int intID)
        {
            return await m_dbSQLite.FindAsync<Vehicle>(c => c.VehicleID == intID);
        }

        public async Task InsertVehicle(Vehicle objVehicle)
        {
            await m_dbSQLite.InsertAsync(objVehicle);
        }

        public async Task InsertVehicles(List<Vehicle> lstVehicles)
        {
            await m_dbSQLite.InsertAllAsync(lstVehicles);
        }

        public async Task DeleteAllVehicle()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Vehicle");
        }
        #endregion

        #region Bucket
        public async Task<List<Bucket>> GetBuckets()
        {
            return await m_dbSQLite.Table<Bucket>().ToListAsync();
        }

        public async Task InsertBucket(Bucket objBucket)
        {
            await m_dbSQLite.InsertAsync(objBucket);
        }

        public async Task InsertBuckets(List<Bucket> lstBuckets)
        {
            await m_dbSQLite.InsertAllAsync(lstBuckets);
        }

        public async Task DeleteAllBucket()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Bucket");
        }
        #endregion

        #region Skip Bin
        public async Task<List<SkipBin>> GetSkipBins()
        {
            return await m_dbSQLite.Table<SkipBin>().ToListAsync();
        }

        public async Task InsertSkipBin(SkipBin objSkipBin)
        {
            await m_dbSQLite.InsertAsync(objSkipBin);
        }

        public async Task InsertSkipBins(List<SkipBin> lstSkipBins)
        {
            await m_dbSQLite.InsertAllAsync(lstSkipBins);
        }

        public async Task DeleteAllSkipBin()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SkipBin");
        }
        #endregion

        #region Sizes
        public async Task<List<PCSSize>> GetSizes()
        {
            return await m_dbSQLite.Table<PCSSize>().ToListAsync();
        }

        /// <summary>
        /// Exact match that ignores case: "large" finds a size described "LARGE". Returns null when
        /// none matches.
        /// </summary>
        public async Task<PCSSize> GetSize(string strDesc)
        {
            return await m_dbSQLite.FindAsync<PCSSize>(c => c.SizeDescription.ToUpper().Equals(strDesc.ToUpper()));
        }

        public async Task<PCSSize> FindSize(string strDesc)
        {
            // Substring match that ignores case, so "arg" also finds "LARGE". When several sizes
            // match, FindAsync returns only one of them.
            return await m_dbSQLite.FindAsync<PCSSize>(c => c.SizeDescription.ToUpper().Contains(strDesc.ToUpper()));
        }
        #endregion
    }
}
