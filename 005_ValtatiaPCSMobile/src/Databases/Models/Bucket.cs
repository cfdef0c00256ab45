/*
 * Reads every bucket number and description from the server's Bucket table into a DataTable
 * through the web-service SQL wrapper, and turns each row into a Bucket. Ordinals finds the column
 * positions once per filled table, so the row constructor can read each field by index. Build the
 * table first, then one Ordinals from it, then one Bucket per row.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using System;
using System.Data;
using System.Threading.Tasks;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Bucket : DBSQLGeneral
    {
        public Bucket() { }

        /// <summary>
        /// Reads fields by the indexes in oOrds, so the Ordinals must come from the same table this
        /// row belongs to.
        /// </summary>
        public Bucket(DataRow drRow, Ordinals oOrds)
        {
            BucketNo = GetString(drRow, oOrds.BucketNo);
            BucketDescription = GetString(drRow, oOrds.BucketDescription);
        }

        public string BucketNo { get; set; }
        public string BucketDescription { get; set; }
        /// <summary>
        /// Neither the query nor the row constructor fills PalletID, so it stays 0 until a caller
        /// sets it.
        /// </summary>
        public long PalletID { get; set; }

        public static async Task<DataTable> GetBucketTableAsync(WebService.SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("BUCKET");

            // There is no WHERE clause, so every bucket is loaded, and only the two columns that
            // Ordinals looks up by name are selected.
            string sSQL = $"SELECT [BucketNo], [BucketDescription] FROM [Bucket]";

            using (WebService.SqlCommand cmd = new WebService.SqlCommand(sSQL, cnn, null))
            {
                using (WebService.SqlDataAdapter daAdapter = new WebService.SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }

        public class Ordinals
        {
            public readonly int BucketNo;
            public readonly int BucketDescription;

            /// <summary>
            /// Looks up the column names selected in GetBucketTableAsync, so renaming a column
            /// there means changing it here too.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                BucketNo = GetOrdinal(dtTable, "BucketNo");
                BucketDescription = GetOrdinal(dtTable, "BucketDescription");
            }
        }
    }
}
