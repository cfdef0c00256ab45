/*
 * Reads the bucket list and links pallets to buckets through the BucketPallet table. The bucket
 * list can be loaded three ways: through a fresh connection built from a connection string,
 * through an already open connection, or asynchronously through SqlDataTableReader; all three run
 * the same SELECT. InsertBucket records a link between a bucket and a pallet under a new GUID, and
 * GetPallet and GetPallets read pallets back by joining PALLET to those links on the link's
 * calendar date. The overloads that take a string open and close their own connection, while the
 * ones that take a connection leave it as they found it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Class that controls the structure of the Bucket table
    /// </summary>
    public class DBSQLBucket
    {
        /// <summary>
        /// Retrieves a Bucket table
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        public static DataTable GetBucketTable(string strConnection)
        {
            // The table is named BUCKET and starts empty; the adapter fills it with the two
            // selected columns.
            var Table = new DataTable("BUCKET");
            string strSelect = @"SELECT [BucketNo], [BucketDescription] " +
                               "FROM [Bucket]";

            try
            {
                // The connection exists only for this call. The using block disposes of it even if
                // Fill throws, and the explicit Close below runs only on success.
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (var cmd = new WebService.SqlCommand(strSelect, cnn))
                    using (var da = new WebService.SqlDataAdapter(cmd))
                    {
                        da.Fill(Table);
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return Table;
        }

        /// <summary>
        /// This overload uses a connection the caller already holds. It neither opens nor closes
        /// that connection, so the caller keeps control of its state and can run other queries on
        /// it afterwards.
        /// </summary>
        public static DataTable GetBucketTable(WebService.SqlConnection cnn)
        {
            var Table = new DataTable("BUCKET");
            string strSelect = @"SELECT [BucketNo], [BucketDescription] " +
                               "FROM [Bucket]";

            try
            {
                using (var cmd = new WebService.SqlCommand(strSelect, cnn))
                using (var da = new WebService.SqlDataAdapter(cmd))
                {
                    da.Fill(Table);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return Table;
        }

        /// <summary>
        /// This is the async form of the open-connection overload. It has no try/catch, so any
        /// exception surfaces through the returned task.
        /// </summary>
        public static async Task<DataTable> GetBucketTableAsync(WebService.SqlConnection cnn)
        {
            var Table = new DataTable("BUCKET");
            string strSelect = @"SELECT [BucketNo], [BucketDescription] " +
                               "FROM [Bucket]";

            using (var cmd = new WebService.SqlCommand(strSelect, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd))
            {
                // The empty BUCKET table created above is replaced by the table that
                // GetDataTableAsync returns, so the caller receives that object, with whatever
                // name it carries.
                Table = await daAdapter.GetDataTableAsync();
            }
            
            return Table;
        }
        /// <summary>
        /// Saves a bucket pallet record
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        /// <param name="strBucketNo">The bucket number</param>
        /// <param name="lngPalletID">The pallet identifier</param>
        /// <param name="dteBucketDate">The date of the save</param>
        public static Guid InsertBucket(string strConnection, string strBucketNo, long lngPalletID, DateTime dteBucketDate)
        {
            // This is only a starting value. A successful execute overwrites it, and a failure
            // throws instead of returning it.
            Guid gdID = Guid.Empty;
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    // The batch inserts the link and then selects the @BucketPalletID parameter
                    // back. The scalar read below is therefore the GUID generated in this method,
                    // echoed by the server, rather than a key created by the database.
                    string strInsert = "INSERT INTO [BucketPallet] ([BucketPalletID],[BucketNo],[PalletID],[BucketPalletDate]) VALUES (@BucketPalletID,@BucketNo,@PalletID,@BucketPalletDate); SELECT @BucketPalletID;";

                    using (var cmd = new WebService.SqlCommand(strInsert, cnn))
                    {
                        // A fresh GUID is made on every call, so nothing in this method stops a
                        // second row for the same bucket, pallet and date.
                        cmd.Parameters.Add("@BucketPalletID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                        cmd.Parameters.Add("@BucketNo", SqlDbType.NVarChar).Value = strBucketNo;
                        cmd.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        // The parameter is typed as Date, so the value is sent as a calendar date
                        // and any time of day in dteBucketDate plays no part in the match made by
                        // GetPallet and GetPallets.
                        cmd.Parameters.Add("@BucketPalletDate", SqlDbType.Date).Value = dteBucketDate;

                        // The echoed GUID comes back as a scalar, is turned into text and is
                        // parsed into a Guid. A value that is not a GUID makes Guid.Parse throw.
                        gdID = Guid.Parse(cmd.ExecuteScalar().ToString());
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return gdID;
        }
        /// <summary>
        /// Retrieves the pallet according to the bucket no and date
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        /// <param name="strBucketNo">The bucket no</param>
        /// <param name="dtDate">The date of the search</param>
        public static Models.Pallet GetPallet(string strConnection, string strBucketNo, DateTime dtDate)
        {
            // When no link matches, the caller gets this freshly constructed Pallet rather than
            // null. Callers must therefore inspect its fields to tell "not found" from a real
            // pallet.
            Models.Pallet objPallet = new Models.Pallet();
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();
                    // The inner join keeps only pallets that have a BucketPallet link for this
                    // bucket. CONVERT(Date, ...) compares whole days, and the DESC order puts the
                    // newest pallet by fldPalletDateTime first.
                    string strSQL = @"SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], " +
                                     "p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], " +
                                     "p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted] " +
                                     "FROM [PALLET] AS p " +
                                     "INNER JOIN BucketPallet bp ON bp.PalletID = p.[fldPalletID] " +
                                     "WHERE bp.BucketNo = @BucketNo AND CONVERT(Date, bp.BucketPalletDate) = @Date " +
                                     "ORDER BY p.[fldPalletDateTime] DESC";

                    using (var cmd = new WebService.SqlCommand(strSQL, cnn))
                    {
                        cmd.Parameters.Add("@BucketNo", SqlDbType.NVarChar).Value = strBucketNo;
                        // dtDate.Date strips the time, so any time on the requested day matches a
                        // link stored for that day.
                        cmd.Parameters.Add("@Date", SqlDbType.Date).Value = dtDate.Date;

                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                // Read is called once, so if a bucket has several pallets on that
                                // day, only the newest one from the ORDER BY is mapped and the
                                // rest are ignored.
                                if (dr.HasRows)
                                {
                                    if (dr.Read())
                                    {
                                        // Every column is read as text first. Quantity and date go
                                        // through Convert directly, so text that does not parse
                                        // makes the whole call throw.
                                        objPallet = new Models.Pallet
                                        {
                                            PalletID = Converters.ConvertToInteger(dr["fldPalletID"].ToString()),
                                            PalletQuantity = Convert.ToDouble(dr["fldPalletQuantity"].ToString()),
                                            PalletWeight = Converters.ConvertToDecimal(dr["fldPalletWeight"].ToString()),
                                            PalletState = Converters.ConvertToBoolean(dr["fldPalletState"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(dr["fldPalletDateTime"].ToString()),
                                            OperatorCode = Converters.ConvertToLong(dr["fldOperatorCode"].ToString()),
                                            PalletNote = dr["fldPalletNote"].ToString(),
                                            PalletProductCode = dr["fldPalletProductCode"].ToString(),
                                            PalletProductDescription = dr["fldPalletProductDescription"].ToString(),
                                            PalletCompleted = Converters.ConvertToBoolean(dr["fldPalletCompleted"].ToString())
                                        };
                                    }
                                }
                            }
                            finally
                            {
                                // The reader is closed in a finally, so it is released before the
                                // connection's Close even when mapping a row throws.
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objPallet;
        }
        /// <summary>
        /// Retrieves all the pallets linked to a bucket on the given date
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        /// <param name="dtDate">The date of the search</param>
        public static List<Models.Pallet> GetPallets(string strConnection, DateTime dtDate)
        {
            // Unlike GetPallet, this method applies no bucket filter and returns every linked
            // pallet for the day, newest first. The list is empty when there are none.
            var lstPallet = new List<Models.Pallet>();
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();
                    // The join yields one row per BucketPallet row. A pallet linked to two buckets
                    // on the same day therefore appears twice in the list.
                    string strSQL = @"SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], " +
                                     "p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], " +
                                     "p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted] " +
                                     "FROM [PALLET] AS p " +
                                     "INNER JOIN BucketPallet bp ON bp.PalletID = p.[fldPalletID] " +
                                     "WHERE CONVERT(Date, bp.BucketPalletDate) = @Date " +
                                     "ORDER BY p.[fldPalletDateTime] DESC";

                    using (var cmd = new WebService.SqlCommand(strSQL, cnn))
                    {
                        cmd.Parameters.Add("@Date", SqlDbType.Date).Value = dtDate.Date;

                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        var objPallet = new Models.Pallet
                                        {
                                            PalletID = Converters.ConvertToInteger(dr["fldPalletID"].ToString()),
                                            PalletQuantity = Convert.ToDouble(dr["fldPalletQuantity"].ToString()),
                                            PalletWeight = Converters.ConvertToDecimal(dr["fldPalletWeight"].ToString()),
                                            PalletState = Converters.ConvertToBoolean(dr["fldPalletState"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(dr["fldPalletDateTime"].ToString()),
                                            OperatorCode = Converters.ConvertToLong(dr["fldOperatorCode"].ToString()),
                                            PalletNote = dr["fldPalletNote"].ToString(),
                                            PalletProductCode = dr["fldPalletProductCode"].ToString(),
                                            PalletProductDescription = dr["fldPalletProductDescription"].ToString(),
                                            PalletCompleted = Converters.ConvertToBoolean(dr["fldPalletCompleted"].ToString())
                                        };

                                        // Each row becomes its own Pallet object, with the same
                                        // column mapping as GetPallet.
                                        lstPallet.Add(objPallet);
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstPallet;
        }
    }
}
