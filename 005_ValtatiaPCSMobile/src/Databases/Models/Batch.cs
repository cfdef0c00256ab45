/*
 * Reads rows of the SQL Server Batch table, joined to SPECIE for the species description, into
 * Batch objects, and inserts and updates those rows. Every select builds its objects through the
 * SqlDataReader constructor, which must see the column names used in the queries. The synchronous
 * methods open and close their own connection from a connection string, while the async ones run
 * on an open connection the caller owns. CreateProductBatch chains them: it inserts a row with
 * placeholder batch number -98, then sets fldBatchNo to the new identity and stores the product
 * code, then reads the row back by ID.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// GetLong, GetDateTime, GetString and GetInt, used by the reader constructor, come from
    /// DBSQLGeneral. The SQLite PrimaryKey attribute on BatchID lets the same type also serve as a
    /// local table.
    /// </summary>
    public class Batch : DBSQLGeneral
    {
        /// <summary>
        /// sqlite-net builds rows through a parameterless constructor, so this one is needed even
        /// though it is empty.
        /// </summary>
        public Batch()
        { }

        public Batch(long lngBatchID, long lngBatchNo, DateTime dteBatchDate, string strBatchDesc, string strBatchSpecie, string strBatchComment, int intBatchCount, string strProductCode)
        {
            BatchID = lngBatchID;
            BatchNo = lngBatchNo;
            BatchDate = dteBatchDate;
            BatchDescription = strBatchDesc;
            BatchSpecie = strBatchSpecie;
            BatchComment = strBatchComment;
            BatchCount = intBatchCount;
            ProductCode = strProductCode;
        }
        /// <summary>
        /// Reads the row the reader is currently on, so Read or ReadAsync must already have
        /// returned true. BatchSpecie is filled from the joined species description alias, not from
        /// a species code.
        /// </summary>
        public Batch(SqlDataReader sdReader)
        {
            BatchID = GetLong(sdReader, "fldBatchID");
            BatchNo = GetLong(sdReader, "fldBatchNo");
            BatchDate = GetDateTime(sdReader, "fldBatchDate");
            BatchDescription = GetString(sdReader, "fldBatchDescription");
            BatchSpecie = GetString(sdReader, "fldSpecieDescription");
            BatchComment = GetString(sdReader, "fldBatchComment");
            BatchCount = GetInt(sdReader, "fldBatchCount");
            ProductCode = GetString(sdReader, "BatchProductCode");
        }

        [PrimaryKey]
        public Int64 BatchID { get; set; }
        public Int64 BatchNo { get; set; }
        public DateTime BatchDate { get; set; }
        public string BatchDescription { get; set; }
        public string BatchSpecie { get; set; }
        public string BatchComment { get; set; }
        public int BatchCount { get; set; }
        public string ProductCode { get; set; }

        /// <summary>
        /// Built from BatchComment, not from ProductCode. It splits on commas without trimming, so
        /// "A, B" gives "A" and " B". A null or blank comment gives an empty list, and each get
        /// returns a new list, so changing it does not change the batch.
        /// </summary>
        public List<string> ProductCodes
        {
            get
            {
                if (string.IsNullOrWhiteSpace(BatchComment))
                {
                    return new List<string>();
                }
                else
                {
                    return new List<string>(BatchComment.Split(','));
                }
            }
        }

        #region [SQLServer Methods]
        #region [Select Methods]

        /// <summary>
        /// Returns every batch whose date falls on the calendar day of batchDate, whatever its
        /// time, or an empty list when none match. For example, a batchDate of 14:30 is cut to
        /// midnight, and a row stamped 09:00 that day still matches because the column is also
        /// converted to date.
        /// </summary>
        public static List<Batch> GetBatchByDate(string strConnection, DateTime batchDate)
        {
            List<Batch> lstBatch = new List<Batch>();
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                string strQuery = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], "
                    + "[SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount], [BatchProductCode] "
                    + "FROM [Batch] "
                    + "LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode "
                    + "WHERE CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@BatchDate", SqlDbType.Date).Value = batchDate.Date;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows)
                            {
                                while (drReader.Read())
                                {
                                    lstBatch.Add(new Batch(drReader));
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }
            return lstBatch;
        }

        /// <summary>
        /// Uses the caller's open connection and leaves it open. Only the first row is read, and
        /// null is returned when no batch has that ID.
        /// </summary>
        public static async Task<Batch> GetBatchByIDAsync(SqlConnection scConnection, Int64 lngBatchID)
        {
            Batch objBatch = null;
            string strQuery = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], "
                + "[SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount], [BatchProductCode] "
                + "FROM [Batch] "
                + "LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode "
                + "WHERE [fldBatchID] = @BatchID";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drReader.HasRows)
                        {
                            if (await drReader.ReadAsync())
                            {
                                objBatch = new Batch(drReader);
                            }
                        }
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return objBatch;
        }

        /// <summary>
        /// The description match ignores case because both sides go through UPPER, and the date
        /// match uses only the calendar day. With no ORDER BY, several matches give whichever row
        /// comes first, and no match gives null.
        /// </summary>
        public static Batch GetBatchByDesc(string strConnection, DateTime dtDate, string strDesc)
        {
            Batch objBatch = null;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                string strQuery = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], "
                    + "[SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] "
                    + "FROM [Batch] "
                    + "LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode "
                    + "WHERE UPPER([fldBatchDescription]) = UPPER(@Desc) AND CONVERT(date, [fldBatchDate]) = @BatchDate;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@BatchDate", SqlDbType.Date).Value = dtDate.Date;
                    scCommand.Parameters.Add("@Desc", SqlDbType.VarChar).Value = strDesc;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows)
                            {
                                if (drReader.Read())
                                {
                                    objBatch = new Batch(drReader);
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }
            return objBatch;
        }

        #endregion

        #region [Insert Methods]

        /// <summary>
        /// Writes only the number, date, description and comment from objBatch. Every other column
        /// gets a fixed literal, including species 0 and active 1. The new identity is returned and
        /// is not copied into objBatch.BatchID.
        /// </summary>
        public static Int64 InsertBatch(string strConnection, Batch objBatch)
        {
            Int64 lngfldBatchID = -1;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                string strQuery = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], "
                    + "[fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], "
                    + "[fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) "
                    + "VALUES (@BatchNo, @BatchDate, @BatchDescription, @BatchComment, "
                    + "0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); "
                    + "SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", SqlDbType.BigInt).Value = objBatch.BatchNo;
                    scCommand.Parameters.Add("@BatchDate", SqlDbType.DateTime).Value = objBatch.BatchDate;
                    scCommand.Parameters.Add("@BatchDescription", SqlDbType.VarChar).Value = objBatch.BatchDescription;
                    scCommand.Parameters.Add("@BatchComment", SqlDbType.VarChar).Value = objBatch.BatchComment;
                    // The operator code comes from the app's current operator, not from objBatch,
                    // so AppSettings.Instance.Operator must be set before calling.
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    // The INSERT returns no result set, so ExecuteScalar yields the SCOPE_IDENTITY
                    // value, which is the identity created by this INSERT. It is parsed through
                    // its string form.
                    lngfldBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
                scConnection.Close();
            }
            return lngfldBatchID;
        }

        /// <summary>
        /// Sets every column explicitly on the caller's open connection and returns the new
        /// fldBatchID, or -1 when the scalar comes back null. The species code arrives as Int32 but
        /// is bound as SmallInt.
        /// </summary>
        public static async Task<Int64> InsertAsync(
            SqlConnection scConnection,
            Int64 lngfldBatchNo,
            DateTime dtfldBatchDate,
            string strfldBatchDescription,
            string strfldBatchComment,
            bool blnfldBatchService,
            Int32 shtfldSpecieCode,
            Int32 intfldBatchCount,
            decimal decfldBatchWeight,
            bool blnfldBatchProcessed,
            decimal decfldBatchFreight,
            Int64? lngfldBatchLocationID,
            Int32? intfldBatchColour,
            bool? blnfldBatchActive,
            string strfldBatchOperator,
            decimal? decfldBatchOverheads)
        {
            Int64 lngfldBatchID = -1;
            string strQuery = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator], [fldBatchOverheads]) VALUES (@fldBatchNo, @fldBatchDate, @fldBatchDescription, @fldBatchComment, @fldBatchService, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, @fldBatchProcessed, @fldBatchFreight, @fldBatchLocationID, @fldBatchColour, @fldBatchActive, @fldBatchOperator, @fldBatchOverheads); SELECT SCOPE_IDENTITY();";
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                // Each call waits at most 30 seconds before the command times out.
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@fldBatchNo", SqlDbType.BigInt).Value = lngfldBatchNo;
                scCommand.Parameters.Add("@fldBatchDate", SqlDbType.DateTime).Value = dtfldBatchDate;
                scCommand.Parameters.Add("@fldBatchDescription", SqlDbType.VarChar).Value = strfldBatchDescription;
                scCommand.Parameters.Add("@fldBatchComment", SqlDbType.VarChar).Value = strfldBatchComment;
                scCommand.Parameters.Add("@fldBatchService", SqlDbType.Bit).Value = blnfldBatchService;
                scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt).Value = shtfldSpecieCode;
                scCommand.Parameters.Add("@fldBatchCount", SqlDbType.Int).Value = intfldBatchCount;
                scCommand.Parameters.Add("@fldBatchWeight", SqlDbType.Money).Value = decfldBatchWeight;
                scCommand.Parameters.Add("@fldBatchProcessed", SqlDbType.Bit).Value = blnfldBatchProcessed;
                scCommand.Parameters.Add("@fldBatchFreight", SqlDbType.Money).Value = decfldBatchFreight;
                // A nullable argument is sent as DBNull. In ADO.NET a parameter whose Value is
                // null counts as not supplied, and the statement would fail.
                if (!lngfldBatchLocationID.HasValue)
                    scCommand.Parameters.Add("@fldBatchLocationID", SqlDbType.BigInt).Value = DBNull.Value;
                else
                    scCommand.Parameters.Add("@fldBatchLocationID", SqlDbType.BigInt).Value = lngfldBatchLocationID;
                if (!intfldBatchColour.HasValue)
                    scCommand.Parameters.Add("@fldBatchColour", SqlDbType.Int).Value = DBNull.Value;
                else
                    scCommand.Parameters.Add("@fldBatchColour", SqlDbType.Int).Value = intfldBatchColour;
                if (!blnfldBatchActive.HasValue)
                    scCommand.Parameters.Add("@fldBatchActive", SqlDbType.Bit).Value = DBNull.Value;
                else
                    scCommand.Parameters.Add("@fldBatchActive", SqlDbType.Bit).Value = blnfldBatchActive;
                if (strfldBatchOperator == null)
                    scCommand.Parameters.Add("@fldBatchOperator", SqlDbType.VarChar).Value = DBNull.Value;
                else
                    scCommand.Parameters.Add("@fldBatchOperator", SqlDbType.VarChar).Value = strfldBatchOperator;
                if (!decfldBatchOverheads.HasValue)
                    scCommand.Parameters.Add("@fldBatchOverheads", SqlDbType.Decimal).Value = DBNull.Value;
                else
                    scCommand.Parameters.Add("@fldBatchOverheads", SqlDbType.Decimal).Value = decfldBatchOverheads;
                // The first column of the first result set is SCOPE_IDENTITY, because the INSERT
                // itself returns no rows.
                object objResult = await scCommand.ExecuteScalarAsync();
                if (objResult != null)
                {
                    lngfldBatchID = Converters.ConvertToLong(objResult.ToString());
                }
            }
            return lngfldBatchID;
        }

        #endregion

        #region [Update Methods]

        /// <summary>
        /// Builds the SET list from the parameter names, so each name must be '@' followed by an
        /// exact Batch column name. All names are checked before any SQL is built, and a bad one
        /// throws ApplicationException. With no parameters the SET list is empty and SQL Server
        /// rejects the statement.
        /// </summary>
        public static async Task UpdateAsync(SqlConnection scConnection, Int64 lngfldBatchID, params SqlParameter[] aspParams)
        {
            foreach (SqlParameter spParameter in aspParams)
            {
                if (!spParameter.ParameterName.StartsWith("@"))
                {
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + spParameter.ParameterName);
                }
            }

            string strQuery;
            List<string> lstUpdateParams = new List<string>();
            foreach (SqlParameter spParam in aspParams)
            {
                // For example, "@fldBatchNo" becomes "[fldBatchNo] = @fldBatchNo". The names go
                // into the SQL text, while the values stay bound as parameters.
                lstUpdateParams.Add("[" + spParam.ParameterName.TrimStart('@') + "] = " + spParam.ParameterName);
            }
            strQuery = "UPDATE [Batch] SET " + string.Join(", ", lstUpdateParams.ToArray()) + " WHERE [fldBatchID] = @fldBatchID";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value = lngfldBatchID;
                // A SqlParameter can belong to only one command's collection at a time, so callers
                // must pass new instances for each call.
                scCommand.Parameters.AddRange(aspParams);
                await scCommand.ExecuteNonQueryAsync();
            }
        }
        #endregion

        /// <summary>
        /// Opens a connection from AppSettings.Instance.SQLConnectionString and runs the overload
        /// below on it. Exceptions from that overload pass through to the caller.
        /// </summary>
        public static async Task<Batch> CreateProductBatch(string strProductCode)
        {
            Batch objBatch = null;
            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                objBatch = await CreateProductBatch(scConnection, strProductCode);
                scConnection.Close();
            }
            return objBatch;
        }

        /// <summary>
        /// Looks the product up in the local App.Database and throws if it is missing, before
        /// anything is written to SQL Server.
        /// </summary>
        public static async Task<Batch> CreateProductBatch(SqlConnection scConnection, string strProductCode)
        {
            Product objProduct = App.Database.GetProduct(strProductCode, true);
            if (objProduct == null)
            {
                throw new Exception("Product Code (" + strProductCode + ") not found!");
            }
            // Inserts with batch number -98 as a placeholder, the product's Display as the
            // description and the product's species code. Count, weight and freight are zero,
            // location, colour and overheads are null, active is true, and the operator is stored
            // by name.
            Int64 lngBatchID = await InsertAsync(scConnection, -98,
                    DateTime.Now, objProduct.Display,
                    "Created in Sub Operation by " + AppSettings.Instance.DeviceName, false,
                    objProduct.SpeciesCode, 0, 0, false, 0, null, null,
                    true, AppSettings.Instance.Operator.OperatorName, null);
            // Replaces the placeholder with the identity, for example ID 5012 gives fldBatchNo
            // 5012, and sets BatchProductCode, which InsertAsync does not write. The three
            // statements run without a transaction, so a failure here leaves the row with -98.
            await UpdateAsync(scConnection, lngBatchID,
               new SqlParameter("@fldBatchNo", lngBatchID.ToString()),
               new SqlParameter("@BatchProductCode", objProduct.ProductCode));
            // Reads the row back so the result carries the joined species description and the
            // product code.
            return await GetBatchByIDAsync(scConnection, lngBatchID);
        }
        #endregion

    }

}
