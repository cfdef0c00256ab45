/*
 * Extends PCSDatabase with local SQLite operations run through m_dbSQLite. It upserts, lists and
 * deletes saved orders and their detail lines, which are linked by SavedOrderID, and it clears
 * cartons by product and location. Unit measures and packages are served from in-memory lists, and
 * every method shown that writes those tables reloads the lists afterwards so reads match the
 * table. DeleteSavedOrders(Guid) deletes only from SavedOrder, and its detail rows are removed by
 * DeleteSavedOrderDetails.
 */
using System;
using System.Collections.Generic;
using SQLite;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        #region [Local Database Entities]

        /// <summary>
        /// Each new instance gets a fresh Guid key. The other IDs start at -1, an empty string or
        /// Guid.Empty.
        /// </summary>
        public class CacheID
        {
            [PrimaryKey]
            public Guid CacheGuid { get; set; } = Guid.NewGuid();

            public string StringID { get; set; } = string.Empty;
            public long LongID { get; set; } = -1;
            public int IntID { get; set; } = -1;
            public Guid GuidID { get; set; } = Guid.Empty;
        }
        #endregion

        #region [Database Utilities]  
        public async Task DeleteAllCartons(string strProductCode, long lngLocationID)
        {
            // The two placeholders are bound in order, so only cartons matching both the product
            // and the location are deleted.
            await m_dbSQLite.ExecuteAsync("DELETE FROM Carton WHERE ProductCode = ? AND LocationID = ?", strProductCode, lngLocationID);
        }

        #endregion

        #region [Saved Orders]

        public async Task SavedOrder(SavedOrder soOrder)
        {
            // Upserts by primary key, so saving an order whose key already exists overwrites the
            // stored row.
            await m_dbSQLite.InsertOrReplaceAsync(soOrder);
        }

        public async Task<List<SavedOrder>> GetSavedOrders(bool blnShowAll = false)
        {
            // Returns every SavedOrder row.
            return await m_dbSQLite.Table<SavedOrder>().ToListAsync();
        }

        public async Task DeleteSavedOrders(Guid gOrderID)
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SavedOrder WHERE SavedOrderID = ?", gOrderID);
        }

        public async Task DeleteSavedOrders()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SavedOrder");
        }

        #endregion

        #region [Order Details]

        public async Task SaveOrderDetail(SavedOrderDetail sodOrderDetail)
        {
            await m_dbSQLite.InsertOrReplaceAsync(sodOrderDetail);
        }

        /// <summary>
        /// Each detail is saved by its own call, not in one transaction, so a failure partway
        /// leaves the earlier details stored.
        /// </summary>
        public async Task SaveOrderDetails(List<SavedOrderDetail> lstOrderDetails)
        {
            foreach (SavedOrderDetail sodOrderDetail in lstOrderDetails)
            {
                await SaveOrderDetail(sodOrderDetail);
            }
        }

        public async Task<List<SavedOrderDetail>> GetSavedOrderDetails(Guid gOrderID)
        {
            return await m_dbSQLite.Table<SavedOrderDetail>().Where(o => o.SavedOrderID == gOrderID).ToListAsync();
        }

        public async Task DeleteSavedOrderDetails(Guid gOrderID)
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SavedOrderDetail WHERE SavedOrderID = ?", gOrderID);
        }

        public async Task DeleteSavedOrderDetail(SavedOrderDetail sodOrderDetail)
        {
            await m_dbSQLite.DeleteAsync(sodOrderDetail);
        }

        public async Task DeleteSavedOrderDetails()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SavedOrderDetail");
        }

        #endregion

        #region [Unit Measures]

        public List<UnitMeasure> GetUnitMeasures()
        {
            // Returns the cached list itself, not a copy, so changes a caller makes to it change
            // the cache.
            return m_lstUnitMeasureList;
        }

        public List<string> GetUnitMeasureNames()
        {
            return m_lstUnitMeasureList.Select<UnitMeasure, string>(i => i.fldUnitMeasure).ToList();
        }

        public UnitMeasure GetUnitMeasure(string strName)
        {
            // The name is upper-cased before the lookup, and FirstOrDefault takes the first entry
            // under that key. A null name throws on ToUpper.
            return m_lUnitMeasureByName[strName.ToUpper()].FirstOrDefault();
        }

        public async Task InsertUnitMeasure(UnitMeasure umUnitMeasure)
        {
            await m_dbSQLite.InsertAsync(umUnitMeasure);
            // Reloads the cached lists so the getters see the new row.
            await RefreshUnitMeasureLookups();
        }

        public async Task InsertUnitMeasures(List<UnitMeasure> lstUnitMeasures)
        {
            // The second argument runs the whole insert in one transaction, so either all rows are
            // added or none are.
            await m_dbSQLite.InsertAllAsync(lstUnitMeasures, true);
            await RefreshUnitMeasureLookups();
        }


        public async Task DeleteAllUnitMeasures()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM UnitMeasure");
            await RefreshUnitMeasureLookups();

        }

        #endregion

        #region [Packages]

        /// <summary>
        /// Return complete list of all packages
        /// </summary>
        public List<Package> GetPackages()
        {
            // Returns the cached list itself, not a copy.
            return m_lstPackageList;
        }

        public List<string> GetPackageCodes()
        {
            return m_lstPackageList.Select<Package, string>(i => i.fldPackageCode).ToList();
        }

        public async Task InsertPackages(List<Package> lstPackages)
        {
            // All packages are added in one transaction, then the cached lists are reloaded.
            await m_dbSQLite.InsertAllAsync(lstPackages, true);
            await RefreshPackageLookups();
        }

        #endregion
    }

}
