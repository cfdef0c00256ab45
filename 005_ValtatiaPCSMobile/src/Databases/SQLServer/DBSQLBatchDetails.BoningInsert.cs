using System;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The batch detail insert in the form the batch boning screen calls.
    /// </summary>
    partial class DBSQLBatchDetails
    {
        /// <summary>
        /// Insert with no price or fees, status "Processed" (as the other screens insert them),
        /// inside the caller's transaction. Returns the new ID.
        /// </summary>
        public static System.Threading.Tasks.Task<long> InsertAsync(SqlConnection scConnection, SqlTransaction stTransaction, DateTime dtfldBatchDetailsDate, long lngfldKillNumber, long lngfldSizeID, decimal decfldBatchDetailsWeight, long lngfldBatchID)
        {
            return InsertAsync(scConnection, stTransaction, dtfldBatchDetailsDate, lngfldKillNumber, lngfldSizeID, decfldBatchDetailsWeight, lngfldBatchID,
                0, 0, 0, 0, 0, "Processed", 0);
        }
    }
}
