/*
 * Reads, creates and updates rows of the SQL Server Batch table through static, stateless methods.
 * Query results become Models.Batch objects or a DataTable, and inserts return the new identity
 * from SCOPE_IDENTITY. Many operations exist twice: one form takes a connection string and opens
 * and closes its own connection, the other runs on a connection the caller owns and leaves it
 * open, and several also have async forms. Read queries share one column list, usually left-joined
 * to SPECIE for the species description, and map it to the model the same way. The only outside
 * state consulted is the current operator code in AppSettings, which inserts write into rows.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Has no instance state. Besides the static methods, its only member is the DefaultBatchSql
    /// text shared by the three CheckForDefaultBatch overloads, so editing that string changes all
    /// three at once.
    /// </summary>
    class DBSQLBatch
    {
        #region Get Databatble

        /// <summary>
        /// Loads every Batch row into a new DataTable named "Batch", using a connection opened from
        /// the given string and closed before returning. No filter, join or order is applied, so
        /// the table holds five raw columns in whatever order the server returns them. When Batch
        /// has no rows, an empty table comes back.
        /// </summary>
        public static System.Data.DataTable GetBatchTable(string strConnection)
        {
            System.Data.DataTable dtBatch = new System.Data.DataTable("Batch");
            // Only five columns are read here. Species, count and the other Batch columns are left
            // out, so code needing BatchCount or the species description must use the
            // list-returning queries instead.
            string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment] FROM [Batch]";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    // The connection is opened before the adapter runs, so Fill works on an
                    // already open connection, and the Open and Close here govern its lifetime.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        using (SqlDataAdapter sdAdapter = new SqlDataAdapter(scCommand))
                        {
                            // Fill appends the result rows to dtBatch and builds its columns from
                            // the result schema, since the table was created without any.
                            sdAdapter.Fill(dtBatch);
                        }
                    }
                    // Close is explicit here. An exception from Open or Fill skips this line and
                    // leaves the connection to the using block's disposal instead.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // dtBatch is never null at this point, because any failure is thrown out of the catch
            // above. A caller gets either a possibly empty table or an exception.
            return dtBatch;
        }

        /// <summary>
        /// Same query and result as the connection-string overload, but run on a connection the
        /// caller supplies. Nothing here opens or closes it, so its state and lifetime stay with
        /// the caller, for instance when several Batch calls share one connection.
        /// </summary>
        public static System.Data.DataTable GetBatchTable(SqlConnection cnn)
        {
            System.Data.DataTable dtBatch = new System.Data.DataTable("Batch");
            string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment] FROM [Batch]";
            try
            {
                // The command is bound to cnn only for the length of this using block; disposing
                // the command does not end the caller's connection.
                using (SqlCommand scCommand = new SqlCommand(strSQL, cnn))
                {
                    using (SqlDataAdapter sdAdapter = new SqlDataAdapter(scCommand))
                    {
                        sdAdapter.Fill(dtBatch);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dtBatch;
        }

        #endregion

        #region GetBatchByDate

        /// <summary>
        /// Returns every batch dated on the calendar day of batchDate, each with its species
        /// description, in no particular order. The time of day in batchDate is ignored: asking
        /// with 09:15 or 23:59 on the same day gives the same rows. The list exists before anything
        /// runs, so no matches yield an empty list, while connection or query failures propagate to
        /// the caller.
        /// </summary>
        public static List<Models.Batch> GetBatchByDate(string strConnection, DateTime batchDate)
        {
            var BatchList = new List<Models.Batch>();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // CONVERT(date, ...) drops the stored time, so a batch stamped 17:45 matches a
                // request for that day. The LEFT JOIN keeps batches whose fldSpecieCode has no
                // SPECIE row; their fldSpecieDescription comes back NULL instead of the batch
                // being dropped.
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    // Passing batchDate.Date as a Date-typed parameter sends the day only, so both
                    // sides of the comparison are plain dates.
                    scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = batchDate.Date;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // With no rows the loop is skipped and BatchList stays empty rather
                            // than null.
                            if (drReader.HasRows)
                            {
                                while (drReader.Read())
                                {
                                    // Each reader query below that returns Models.Batch repeats
                                    // this mapping, one of them adding ProductCode. Ids and the
                                    // count go through their text form into
                                    // Converters.ConvertToLong or ConvertToInteger. The date is
                                    // parsed back from its text form by Convert.ToDateTime, which
                                    // reads it under the current culture. Description, species and
                                    // comment are copied as text. The reader is indexed by column
                                    // name, so any edit to the SELECT list must keep these seven
                                    // names.
                                    Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                    BatchList.Add(objBatch);
                                }
                            }
                        }
                        finally
                        {
                            // Closing in finally shuts the reader even when a conversion in the
                            // loop throws. Rows already added stay in BatchList, but the exception
                            // still leaves the method, so the caller never receives that partial
                            // list.
                            drReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }
            return BatchList;
        }

        /// <summary>
        /// Async form of the same day query: opening, executing and each row read are awaited, so
        /// the calling thread is not held while the server responds. Rows, ordering and the empty
        /// case match GetBatchByDate(string, DateTime). No try/catch wraps it, so exceptions
        /// surface when the returned task is awaited.
        /// </summary>
        public static async Task<List<Models.Batch>> GetBatchByDateAsync(string strConnection, DateTime batchDate)
        {
            var BatchList = new List<Models.Batch>();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                // The await on OpenAsync completes before the command is created and executed on
                // this connection, which keeps the steps in order.
                await scConnection.OpenAsync();
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = batchDate.Date;
                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (drReader.HasRows)
                            {
                                // Each ReadAsync advances one row; the loop ends when it returns
                                // false after the last row.
                                while (await drReader.ReadAsync())
                                {
                                    Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                    BatchList.Add(objBatch);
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
            return BatchList;
        }

        /// <summary>
        /// Runs the day query on a caller-owned connection that must already be open, since nothing
        /// here opens it, and leaves it open for the caller's next command. Rows and the empty case
        /// match the connection-string overload.
        /// </summary>
        public static List<Models.Batch> GetBatchByDate(SqlConnection scConnection, DateTime batchDate)
        {
            var BatchList = new List<Models.Batch>();
            try
            {
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = batchDate.Date;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows)
                            {
                                while (drReader.Read())
                                {
                                    Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                    BatchList.Add(objBatch);
                                }
                            }
                        }
                        finally
                        {
                            // The reader is closed before returning, so the caller's connection is
                            // no longer occupied by this result set when its next command runs.
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return BatchList;
        }
        /// <summary>
        /// Async day query on a caller-owned, already open connection. The command execution is
        /// awaited, then rows are read one by one with Read. The result list and empty case match
        /// the other GetBatchByDate forms.
        /// </summary>
        public static async Task<List<Models.Batch>> GetBatchByDateAsync(SqlConnection scConnection, DateTime batchDate)
        {

            var BatchList = new List<Models.Batch>();
            string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = batchDate.Date;
                using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drReader.HasRows)
                        {
                            while (drReader.Read())
                            {
                                Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                BatchList.Add(objBatch);
                            }
                        }
                    }
                    finally
                    {
                        // Closing the reader inside the using lets the caller's connection take
                        // its next command as soon as this method returns.
                        drReader.Close();
                    }
                }
            }

            return BatchList;
        }

        #endregion

        #region GetBatchBetweenDate

        /// <summary>
        /// Returns batches dated between two days, both ends included, each with its species
        /// description and in no particular order. The bounds come from dteStartDate.DayMin() and
        /// dteEndDate.DayMax(), so the exact window depends on those helpers. If the start lies
        /// after the end, BETWEEN matches nothing and an empty list comes back.
        /// </summary>
        public static List<Models.Batch> GetBatchBetweenDate(string strConnection, DateTime dteStartDate, DateTime dteEndDate)
        {
            var BatchList = new List<Models.Batch>();
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // BETWEEN includes both bounds, and it compares the raw fldBatchDate with its
                    // time of day, unlike the day queries that CONVERT to date. A row stamped
                    // exactly on either bound is included.
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchDate] BETWEEN @StartDate AND @EndDate;";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        // Both parameters are typed DateTime, so whatever times of day the helpers
                        // set are kept and take part in the comparison.
                        scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.DateTime).Value = dteStartDate.DayMin();
                        scCommand.Parameters.Add("@EndDate", System.Data.SqlDbType.DateTime).Value = dteEndDate.DayMax();
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows)
                                {
                                    while (drReader.Read())
                                    {
                                        Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                        BatchList.Add(objBatch);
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return BatchList;
        }

        #endregion

        #region GetBatchByDate with Specie

        /// <summary>
        /// Returns the batches on the calendar day of batchDate whose species description contains
        /// strSpecies, sorted by species description and then batch number; it is the only list
        /// query here that orders its results. An empty strSpecies, or a null one that
        /// String.Format renders as empty, gives the pattern "%%", which matches every batch with a
        /// species description on that day.
        /// </summary>
        public static List<Models.Batch> GetBatchByDate(string strConnection, DateTime batchDate, string strSpecies)
        {
            var BatchList = new List<Models.Batch>();
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // Putting the LIKE test on the joined SPECIE column makes the LEFT JOIN act
                    // like an inner one. A batch with no matching species has a NULL description,
                    // the comparison is not true, and the batch is dropped.
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE (CONVERT(date, [Batch].[fldBatchDate]) = @BatchDate) AND ([SPECIE].fldSpecieDescription LIKE @fldSpecieDescription)" + "ORDER BY [SPECIE].fldSpecieDescription, [Batch].fldBatchNo;";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = batchDate.Date;
                        // The search text is wrapped in % on both sides, so "eef" becomes "%eef%"
                        // and matches any description containing it. Any % or _ in strSpecies
                        // keeps its LIKE meaning as a wildcard, and whether letter case matters
                        // depends on the column's collation.
                        scCommand.Parameters.Add("@fldSpecieDescription", System.Data.SqlDbType.NVarChar).Value = String.Format("%{0}%", strSpecies);
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows)
                                {
                                    while (drReader.Read())
                                    {
                                        Models.Batch objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                                        BatchList.Add(objBatch);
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return BatchList;
        }
        #endregion

        #region GetBatchByNo

        /// <summary>
        /// Finds the batch with the given batch number, or returns null when none exists. Numbers
        /// are not limited by date here, so if several rows share the number only the first row the
        /// server returns is mapped, and the query sets no order to decide which one that is.
        /// </summary>
        public static Models.Batch GetBatchByNo(string strConnection, long lngBatchNo)
        {
            Models.Batch objBatch = null;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchNo] = @BatchNo";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        // BigInt matches the long argument, so the full 64-bit range of lngBatchNo
                        // reaches the server as given.
                        scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Read is called once, inside the condition: the first row is
                                // mapped and any further rows are ignored.
                                if (drReader.HasRows && drReader.Read())
                                {
                                    objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // objBatch stays null unless a row was mapped, so callers must test for null rather
            // than for an empty object.
            return objBatch;
        }

        /// <summary>
        /// Awaited lookup by batch number on its own connection. Null means no row, and only the
        /// first returned row is used. Exceptions reach the caller when the task is awaited.
        /// </summary>
        public static async Task<Models.Batch> GetBatchByNoAsync(string strConnection, long lngBatchNo)
        {
            Models.Batch objBatch = null;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchNo] = @BatchNo";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (drReader.HasRows && drReader.Read())
                            {
                                objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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

        /// <summary>
        /// Lookup by batch number on a caller-owned connection that must already be open; it is
        /// neither opened nor closed here. Returns the first matching batch or null.
        /// </summary>
        public static Models.Batch GetBatchByNo(SqlConnection scConnection, long lngBatchNo)
        {
            Models.Batch objBatch = null;
            try
            {
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchNo] = @BatchNo";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows && drReader.Read())
                            {
                                objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return objBatch;
        }
        /// <summary>
        /// Async lookup by batch number on a caller-owned, already open connection, with the same
        /// first-row and null rules as the other GetBatchByNo forms.
        /// </summary>
        public static async Task<Models.Batch> GetBatchByNoAsync(SqlConnection scConnection, long lngBatchNo)
        {
            Models.Batch objBatch = null;
            try
            {
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchNo] = @BatchNo";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (drReader.HasRows && drReader.Read())
                            {
                                objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return objBatch;
        }

        #endregion

        #region GetBatchByNoComment

        /// <summary>
        /// Narrows the batch-number lookup with a comment match: the row must carry exactly
        /// lngBatchNo and a fldBatchComment containing strComment. Returns the first such row or
        /// null. It shares the name GetBatchByNo, so a call with a string as third argument lands
        /// here, while one with only connection string and number lands on the two-argument form.
        /// </summary>
        public static Models.Batch GetBatchByNo(string strConnection, long lngBatchNo, string strComment)
        {
            Models.Batch objBatch = null;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // A NULL fldBatchComment never satisfies LIKE, so batches without a comment
                    // are never found here, even with an empty strComment.
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchNo] = @BatchNo AND [fldBatchComment] LIKE @Comment;";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                        // With strComment "load 4" the pattern is "%load 4%". A null or empty
                        // strComment gives "%%", which reduces the filter to any non-NULL comment.
                        scCommand.Parameters.Add("@Comment", System.Data.SqlDbType.NVarChar).Value = String.Format("%{0}%", strComment);
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows && drReader.Read())
                                {
                                    objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return objBatch;
        }
        #endregion

        #region GetBatchByDesc

        /// <summary>
        /// Finds the batch on the calendar day of dtDate whose description equals strDesc
        /// regardless of letter case, returning the first such row or null. The time of day in
        /// dtDate is dropped before the comparison.
        /// </summary>
        public static Models.Batch GetBatchByDesc(string strConnection, DateTime dtDate, string strDesc)
        {
            Models.Batch objBatch = null;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // UPPER on both sides makes the match case-insensitive whatever the collation:
                    // "pen a" finds a batch described "Pen A". It is an equality test, not LIKE,
                    // so extra spaces or partial text do not match.
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE UPPER([fldBatchDescription]) = UPPER(@Desc) AND CONVERT(date, [fldBatchDate]) = @BatchDate;";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.Date).Value = dtDate.Date;
                        // strDesc travels as a parameter, so its text is compared literally and
                        // quotes inside it need no escaping.
                        scCommand.Parameters.Add("@Desc", System.Data.SqlDbType.NVarChar).Value = strDesc;
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows && drReader.Read())
                                {
                                    objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return objBatch;
        }

        #endregion

        #region GetBatchIDByNoDate

        /// <summary>
        /// Returns only the fldBatchID of the batch numbered lngBatchNo and dated on the calendar
        /// day of dteBatchDate, or -1 when there is none. If several rows match, only the first
        /// returned is used.
        /// </summary>
        public static long GetBatchIDByNoDate(string strConnection, long lngBatchNo, DateTime dteBatchDate)
        {
            // -1 is the not-found value; it is replaced only when a row is actually read.
            long lngBatchID = -1;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The window is half-open, from the start of the day inclusive to the start of
                    // the next day exclusive, so every time on the day counts once and midnight of
                    // the following day does not. The column is compared against the two bounds
                    // directly instead of being converted to date.
                    string strSQL = "SELECT [fldBatchID] FROM [Batch] WHERE [fldBatchNo] = @BatchNo AND ([fldBatchDate] >= @StartDate AND [fldBatchDate] < @EndtDate);";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                        scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.Date).Value = dteBatchDate.Date;
                        // With dteBatchDate at 14:30 on some day, @StartDate is that day at 00:00
                        // and @EndtDate the next day at 00:00. A batch stamped 23:59 on that day
                        // matches; one stamped 00:00 the next day does not. Calling AddDays(1)
                        // before .Date gives the same bound as the reverse order.
                        scCommand.Parameters.Add("@EndtDate", System.Data.SqlDbType.Date).Value = dteBatchDate.AddDays(1).Date;
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows && drReader.Read())
                                {
                                    // The id is read as text and converted, the same way BatchID
                                    // is read in the other queries.
                                    lngBatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString());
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngBatchID;
        }

        /// <summary>
        /// Same half-open day lookup as the connection-string form, run on a caller-owned
        /// connection that must already be open; returns -1 when no batch matches.
        /// </summary>
        public static long GetBatchIDByNoDate(SqlConnection scConnection, long lngBatchNo, DateTime dteBatchDate)
        {
            long lngBatchID = -1;
            try
            {
                string strSQL = "SELECT [fldBatchID] FROM [Batch] WHERE [fldBatchNo] = @BatchNo AND ([fldBatchDate] >= @StartDate AND [fldBatchDate] < @EndtDate);";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngBatchNo;
                    scCommand.Parameters.Add("@StartDate", System.Data.SqlDbType.Date).Value = dteBatchDate.Date;
                    scCommand.Parameters.Add("@EndtDate", System.Data.SqlDbType.Date).Value = dteBatchDate.AddDays(1).Date;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows && drReader.Read())
                            {
                                lngBatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString());
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngBatchID;
        }

        #endregion

        #region GetBatchByID

        /// <summary>
        /// Returns the batch whose fldBatchID, the identity column the insert methods return,
        /// equals lngBatchID, or null when there is none. The first row read is mapped.
        /// </summary>
        public static Models.Batch GetBatchByID(string strConnection, long lngBatchID)
        {
            Models.Batch objBatch = null;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchID] = @BatchID";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (drReader.HasRows && drReader.Read())
                                {
                                    objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return objBatch;
        }

        /// <summary>
        /// Async lookup by id on its own connection. Returns null when no row has that id; the
        /// execution and the single row read are awaited.
        /// </summary>
        public static async Task<Models.Batch> GetBatchByIDAsync(string strConnection, long lngBatchID)
        {
            Models.Batch objBatch = null;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchID] = @BatchID";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // HasRows guards the single ReadAsync, so with no rows objBatch stays
                            // null.
                            if (drReader.HasRows)
                            {
                                if (await drReader.ReadAsync())
                                {
                                    objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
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

        /// <summary>
        /// Async lookup by id on a caller-owned, already open connection. It is the only query here
        /// that also reads BatchProductCode, so callers needing Models.Batch.ProductCode must use
        /// this overload; the other reads do not assign it.
        /// </summary>
        public static async Task<Models.Batch> GetBatchByIDAsync(SqlConnection scConnection, long lngBatchID)
        {
            Models.Batch objBatch = null;
            // This command runs only against a Batch table that has the BatchProductCode column;
            // the other by-id overload does not name it.
            string strSQL = "SELECT [fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [SPECIE].fldSpecieDescription as fldSpecieDescription, [fldBatchComment], [fldBatchCount], [BatchProductCode] FROM [Batch] LEFT JOIN [SPECIE] ON [SPECIE].fldSpecieCode = [Batch].fldSpecieCode WHERE [fldBatchID] = @BatchID";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@BatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (drReader.HasRows)
                        {
                            if (await drReader.ReadAsync())
                            {
                                // ProductCode is taken as text through ToString, like the
                                // description fields.
                                objBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) , ProductCode = drReader["BatchProductCode"].ToString()};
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

        #endregion

        #region Insert

        /// <summary>
        /// Inserts a batch from objBatch's number, date, description and comment plus the current
        /// operator code, and returns the new fldBatchID. Every other column gets a fixed value:
        /// service, species code, count, processed, location and colour 0, weight 0.00, freight
        /// 0.0000 and active 1. Other properties of objBatch, such as BatchCount or BatchSpecie,
        /// are not written.
        /// </summary>
        public static long InsertBatch(string strConnection, Models.Batch objBatch)
        {
            // The starting 1 is always overwritten by the value ConvertToLong returns, since any
            // failure before that point throws out of the method.
            long lngBatchID = 1;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // Both statements run as one batch: the INSERT, then SELECT SCOPE_IDENTITY().
                    // That function returns the identity generated by this insert in this scope,
                    // not one produced by other sessions inserting at the same moment.
                    // ExecuteScalar returns that single value.
                    string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES (@BatchNo, @BatchDate, @BatchDescription, @BatchComment, 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY();";
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = objBatch.BatchNo;
                        // DateTime keeps BatchDate's time of day in the row; the day-based queries
                        // above use CONVERT or a day range to set it aside.
                        scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.DateTime).Value = objBatch.BatchDate;
                        scCommand.Parameters.Add("@BatchDescription", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchDescription;
                        scCommand.Parameters.Add("@BatchComment", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchComment;
                        // AppSettings.Instance.Operator.OperatorCode is read when the command is
                        // built, so the operator current at that moment is recorded on the row.
                        scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                        // SCOPE_IDENTITY yields a numeric value; its text form goes through
                        // ConvertToLong, so a returned 1042 becomes the long 1042.
                        lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngBatchID;
        }

        /// <summary>
        /// Same insert and identity return as the connection-string overload, executed on a
        /// caller-owned connection that must already be open and is left open.
        /// </summary>
        public static long InsertBatch(SqlConnection scConnection, Models.Batch objBatch)
        {
            long lngBatchID = 1;
            try
            {
                string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES (@BatchNo, @BatchDate, @BatchDescription, @BatchComment, 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = objBatch.BatchNo;
                    scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.DateTime).Value = objBatch.BatchDate;
                    scCommand.Parameters.Add("@BatchDescription", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchDescription;
                    scCommand.Parameters.Add("@BatchComment", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchComment;
                    scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngBatchID;
        }

        /// <summary>
        /// Async insert on a caller-owned, already open connection, returning the new fldBatchID
        /// from the awaited scalar. Column values and the operator code are set exactly as in
        /// InsertBatch, and exceptions reach the caller when the task is awaited.
        /// </summary>
        public static async Task<long> InsertBatchAsync(SqlConnection scConnection, Models.Batch objBatch)
        {
            try
            {
                string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES (@BatchNo, @BatchDate, @BatchDescription, @BatchComment, 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = objBatch.BatchNo;
                    scCommand.Parameters.Add("@BatchDate", System.Data.SqlDbType.DateTime).Value = objBatch.BatchDate;
                    scCommand.Parameters.Add("@BatchDescription", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchDescription;
                    scCommand.Parameters.Add("@BatchComment", System.Data.SqlDbType.NVarChar).Value = objBatch.BatchComment;
                    scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    // The awaited scalar is converted through its text form. Returning from inside
                    // the using block still disposes the command on the way out.
                    return Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion

        #region CheckForDefaultBatch

        /// <summary>
        /// Checks for a row whose identity is 0, or for a default row already inserted earlier
        /// (fldBatchNo 0, description 'Default'); when neither exists, inserts with fldBatchNo 0 and
        /// lets the identity be generated. Returns 0 when batch 0 exists, else the id of the
        /// existing default row, otherwise the new identity.
        /// </summary>
        internal const string DefaultBatchSql = "IF EXISTS (SELECT * FROM [Batch] WHERE [fldBatchID] = 0 OR ([fldBatchNo] = 0 AND [fldBatchDescription] = 'Default')) BEGIN SELECT MIN([fldBatchID]) FROM [Batch] WHERE [fldBatchID] = 0 OR ([fldBatchNo] = 0 AND [fldBatchDescription] = 'Default') END ELSE BEGIN INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES(0, CURRENT_TIMESTAMP, 'Default', 'Default', 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, 1); SELECT SCOPE_IDENTITY(); END";

        /// <summary>
        /// Makes sure a default batch row exists and returns its id, running DefaultBatchSql on a
        /// connection opened and closed here. A newly inserted default row gets the server's
        /// CURRENT_TIMESTAMP as its date and operator 1, not the current operator. A later call
        /// finds that row and returns its id instead of inserting again.
        /// </summary>
        public static long CheckForDefaultBatch(string strConnection)
        {
            long lngBatchID;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand(DefaultBatchSql, scConnection))
                {
                    scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    // When a matching row exists, MIN(fldBatchID) picks the lowest matching id, so
                    // a row with id 0 wins over a 'Default' row inserted later. Otherwise the new
                    // SCOPE_IDENTITY comes back.
                    lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
                scConnection.Close();
            }
            return lngBatchID;
        }

        /// <summary>
        /// Same check-or-insert as above, on a caller-owned connection that must already be open
        /// and is left open.
        /// </summary>
        public static long CheckForDefaultBatch(SqlConnection scConnection)
        {
            long lngBatchID;
            using (SqlCommand scCommand = new SqlCommand(DefaultBatchSql, scConnection))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
            }
            return lngBatchID;
        }

        /// <summary>
        /// Makes sure a Batch row with the explicit id 0 exists, inserting one described 'N/A' with
        /// comment 'Not Applicable' when needed, on a caller-owned open connection. Returns 0 when
        /// the row already exists; after an insert it returns what SCOPE_IDENTITY reports.
        /// </summary>
        public static long CheckForBatchZero(SqlConnection scConnection)
        {
            long lngBatchID;
            // An identity column refuses explicit values by default, so IDENTITY_INSERT is
            // switched on just for this insert and off straight after. SQL Server allows it on for
            // only one table per session at a time, so leaving it on would block the same switch
            // for any other table on this connection.
            string strSQL = "IF EXISTS (SELECT * FROM [Batch] WHERE [fldBatchID] = 0) BEGIN SELECT 0 END ELSE BEGIN SET IDENTITY_INSERT Batch ON; INSERT INTO [Batch] ([fldBatchID], [fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES(0, 0, CURRENT_TIMESTAMP, 'N/A', 'Not Applicable', 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, 1);SET IDENTITY_INSERT Batch OFF; SELECT SCOPE_IDENTITY();END";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
            }
            return lngBatchID;
        }

        /// <summary>
        /// Transaction-aware form of CheckForDefaultBatch. The command is created with
        /// stTransaction, so the check and any insert belong to the caller's transaction, and a
        /// rollback also removes a default row inserted here. stTransaction must belong to
        /// scConnection.
        /// </summary>
        public static long CheckForDefaultBatch(SqlConnection scConnection, SqlTransaction stTransaction)
        {
            long lngBatchID;
            try
            {
                using (SqlCommand scCommand = new SqlCommand(DefaultBatchSql, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                    lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngBatchID;
        }

        /// <summary>
        /// Returns the fldBatchID of the batch numbered lngCheckBatchNo, first inserting a minimal
        /// row when none exists. A new row gets the server's current timestamp, strDesc as
        /// description, an empty comment, the current operator, and zeros for species, count,
        /// weight and the other numeric columns. When several rows share the number, the first one
        /// the server returns is used, in no set order.
        /// </summary>
        public static long CheckForBatchNo(SqlConnection scConnection, long lngCheckBatchNo, string strDesc)
        {
            long lngBatchID = -1;
            // IF EXISTS picks the branch. Both branches end in a SELECT that yields one value, so
            // ExecuteScalar receives an id whichever path runs.
            string strSQL = "IF EXISTS (SELECT * FROM [Batch] WHERE [fldBatchNo] = @BatchNo) BEGIN SELECT [fldBatchID] FROM [Batch] WHERE [fldBatchNo] = @BatchNo END ELSE BEGIN INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES(@BatchNo, CURRENT_TIMESTAMP, @BatchDescription, '', 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY(); END";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngCheckBatchNo;
                scCommand.Parameters.Add("@BatchDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;
                lngBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
            }

            return lngBatchID;
        }

        /// <summary>
        /// Async check-or-insert by batch number. Unlike CheckForBatchNo, it fills a new row's
        /// species code, count and weight from shtSpecie, intQty and decWgt. An existing row is
        /// returned unchanged, and those three arguments then have no effect.
        /// </summary>
        public static async Task<long> CheckForBatchNoAsync(SqlConnection scConnection, long lngCheckBatchNo, string strDesc, short shtSpecie, int intQty, decimal decWgt)
        {
            long lngBatchID = -1;
            string strSQL = "IF EXISTS (SELECT * FROM [Batch] WHERE [fldBatchNo] = @BatchNo) BEGIN SELECT [fldBatchID] FROM [Batch] WHERE [fldBatchNo] = @BatchNo END ELSE BEGIN INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) VALUES(@BatchNo, CURRENT_TIMESTAMP, @BatchDescription, '', 0, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY(); END";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@BatchNo", System.Data.SqlDbType.BigInt).Value = lngCheckBatchNo;
                scCommand.Parameters.Add("@BatchDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;
                // SmallInt matches the short argument, and Int matches intQty. Money keeps four
                // decimal places, so weight fractions finer than that are not stored.
                scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = shtSpecie;
                scCommand.Parameters.Add("@fldBatchCount", System.Data.SqlDbType.Int).Value = intQty;
                scCommand.Parameters.Add("@fldBatchWeight", System.Data.SqlDbType.Money).Value = decWgt;
                lngBatchID = Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());
            }

            return lngBatchID;
        }

        #endregion

        #region Insert

        /// <summary>
        /// Inserts a fully specified batch row with its own connection and returns the new
        /// fldBatchID. The five optional trailing arguments default to null, and each null is
        /// written as SQL NULL rather than a column default. A call with only the eleven required
        /// arguments therefore leaves location, colour, active, operator and overheads NULL in the
        /// row.
        /// </summary>
        public static long Insert(string strConnection,                      // Connection String
long lngfldBatchNo,                     // Batch Number (9 Char)
DateTime dtfldBatchDate,                // Batch Date (Date + Time)
string strfldBatchDescription,          // Batch Description (50)
string strfldBatchComment,              // Batch Comment (50)
bool blnfldBatchService,                // Batch Service (0 or 1)
int shtfldSpecieCode,                   // Specie Code (6 0r 9)
int intfldBatchCount,                   // Batch Count/Qty (3)
decimal decfldBatchWeight,              // Total weight (kg (6, 2))
bool blnfldBatchProcessed,              // Has the batch been processed
decimal decfldBatchFreight,             // Freight cost
long? lngfldBatchLocationID = null,     // Location of Batch
int? intfldBatchColour = null,          // Batch Colour
bool? blnfldBatchActive = null,         // Batch is active
string strfldBatchOperator = null,      // Batch Operator
decimal? decfldBatchOverheads = null)   // Batch Overheads
        {
            long lngfldBatchID;
            // Unlike InsertBatch, all fifteen columns, fldBatchOverheads included, come from
            // parameters, and the trailing SELECT SCOPE_IDENTITY() returns the generated id.
            string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator], [fldBatchOverheads]) VALUES (@fldBatchNo, @fldBatchDate, @fldBatchDescription, @fldBatchComment, @fldBatchService, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, @fldBatchProcessed, @fldBatchFreight, @fldBatchLocationID, @fldBatchColour, @fldBatchActive, @fldBatchOperator, @fldBatchOverheads); SELECT SCOPE_IDENTITY();";
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    // CommandTimeout is in seconds: the insert ends with an error if the server
                    // takes longer than 30.
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@fldBatchNo", System.Data.SqlDbType.BigInt).Value = lngfldBatchNo;
                    scCommand.Parameters.Add("@fldBatchDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDate;
                    scCommand.Parameters.Add("@fldBatchDescription", System.Data.SqlDbType.NVarChar).Value = strfldBatchDescription;
                    scCommand.Parameters.Add("@fldBatchComment", System.Data.SqlDbType.NVarChar).Value = strfldBatchComment;
                    // The Bit columns receive the bools as 0 or 1.
                    scCommand.Parameters.Add("@fldBatchService", System.Data.SqlDbType.Bit).Value = blnfldBatchService;
                    // shtfldSpecieCode is an int but is sent as SmallInt, which holds -32768 to
                    // 32767; values outside that range do not fit the parameter type.
                    scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = shtfldSpecieCode;
                    scCommand.Parameters.Add("@fldBatchCount", System.Data.SqlDbType.Int).Value = intfldBatchCount;
                    // Money keeps four decimal places for both weight and freight.
                    scCommand.Parameters.Add("@fldBatchWeight", System.Data.SqlDbType.Money).Value = decfldBatchWeight;
                    scCommand.Parameters.Add("@fldBatchProcessed", System.Data.SqlDbType.Bit).Value = blnfldBatchProcessed;
                    scCommand.Parameters.Add("@fldBatchFreight", System.Data.SqlDbType.Money).Value = decfldBatchFreight;
                    // A nullable argument without a value is sent as DBNull.Value, which the
                    // server stores as NULL. The parameter is added in both branches because the
                    // SQL text always names it.
                    if (!lngfldBatchLocationID.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = lngfldBatchLocationID;
                    }
                    if (!intfldBatchColour.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = intfldBatchColour;
                    }
                    if (!blnfldBatchActive.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = blnfldBatchActive;
                    }
                    // The operator here is text sent as NVarChar, not the BigInt operator code
                    // InsertBatch writes; null becomes NULL like the other optional values.
                    if (strfldBatchOperator == null)
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = strfldBatchOperator;
                    }
                    if (!decfldBatchOverheads.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = decfldBatchOverheads;
                    }
                    // ExecuteScalar returns the SCOPE_IDENTITY value, converted through its text
                    // to the long id.
                    lngfldBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
            }

            return lngfldBatchID;
        }

        /// <summary>
        /// Awaited form of the full insert with its own connection. Returns the new fldBatchID, or
        /// -1 when the scalar comes back as a null reference; parameters and NULL handling are
        /// identical to Insert.
        /// </summary>
        public static async Task<long> InsertAsync(string strConnection,                      // Connection String
long lngfldBatchNo,                     // Batch Number (9 Char)
DateTime dtfldBatchDate,                // Batch Date (Date + Time)
string strfldBatchDescription,          // Batch Description (50)
string strfldBatchComment,              // Batch Comment (50)
bool blnfldBatchService,                // Batch Service (0 or 1)
int shtfldSpecieCode,                   // Specie Code (6 0r 9)
int intfldBatchCount,                   // Batch Count/Qty (3)
decimal decfldBatchWeight,              // Total weight (kg (6, 2))
bool blnfldBatchProcessed,              // Has the batch been processed
decimal decfldBatchFreight,             // Freight cost
long? lngfldBatchLocationID = null,     // Location of Batch
int? intfldBatchColour = null,          // Batch Colour
bool? blnfldBatchActive = null,         // Batch is active
string strfldBatchOperator = null,      // Batch Operator
decimal? decfldBatchOverheads = null)   // Batch Overheads
        {
            // -1 remains the result only when no scalar object is returned.
            long lngfldBatchID = -1;
            string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator], [fldBatchOverheads]) VALUES (@fldBatchNo, @fldBatchDate, @fldBatchDescription, @fldBatchComment, @fldBatchService, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, @fldBatchProcessed, @fldBatchFreight, @fldBatchLocationID, @fldBatchColour, @fldBatchActive, @fldBatchOperator, @fldBatchOverheads); SELECT SCOPE_IDENTITY();";
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@fldBatchNo", System.Data.SqlDbType.BigInt).Value = lngfldBatchNo;
                    scCommand.Parameters.Add("@fldBatchDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDate;
                    scCommand.Parameters.Add("@fldBatchDescription", System.Data.SqlDbType.NVarChar).Value = strfldBatchDescription;
                    scCommand.Parameters.Add("@fldBatchComment", System.Data.SqlDbType.NVarChar).Value = strfldBatchComment;
                    scCommand.Parameters.Add("@fldBatchService", System.Data.SqlDbType.Bit).Value = blnfldBatchService;
                    scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = shtfldSpecieCode;
                    scCommand.Parameters.Add("@fldBatchCount", System.Data.SqlDbType.Int).Value = intfldBatchCount;
                    scCommand.Parameters.Add("@fldBatchWeight", System.Data.SqlDbType.Money).Value = decfldBatchWeight;
                    scCommand.Parameters.Add("@fldBatchProcessed", System.Data.SqlDbType.Bit).Value = blnfldBatchProcessed;
                    scCommand.Parameters.Add("@fldBatchFreight", System.Data.SqlDbType.Money).Value = decfldBatchFreight;
                    if (!lngfldBatchLocationID.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = lngfldBatchLocationID;
                    }
                    if (!intfldBatchColour.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = intfldBatchColour;
                    }
                    if (!blnfldBatchActive.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = blnfldBatchActive;
                    }
                    if (strfldBatchOperator == null)
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = strfldBatchOperator;
                    }
                    if (!decfldBatchOverheads.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = decfldBatchOverheads;
                    }
                    // The null check guards the ToString call, so a missing scalar returns -1
                    // instead of throwing.
                    object objScalar = await scCommand.ExecuteScalarAsync();
                    if (objScalar != null)
                    {
                        lngfldBatchID = Converters.ConvertToLong(objScalar.ToString());
                    }
                }
            }

            return lngfldBatchID;
        }

        /// <summary>
        /// Full insert on a caller-owned connection that must already be open and is left open.
        /// Parameters, NULL handling and the returned id match the connection-string Insert.
        /// </summary>
        public static long Insert(SqlConnection scConnection,               // Sql Connection
long lngfldBatchNo,                     // Batch Number (9 Char)
DateTime dtfldBatchDate,                // Batch Date (Date + Time)
string strfldBatchDescription,          // Batch Description (50)
string strfldBatchComment,              // Batch Comment (50)
bool blnfldBatchService,                // Batch Service (0 or 1)
int shtfldSpecieCode,                   // Specie Code (6 0r 9)
int intfldBatchCount,                   // Batch Count/Qty (3)
decimal decfldBatchWeight,              // Total weight (kg (6, 2))
bool blnfldBatchProcessed,              // Has the batch been processed
decimal decfldBatchFreight,             // Freight cost
long? lngfldBatchLocationID = null,     // Location of Batch
int? intfldBatchColour = null,          // Batch Colour
bool? blnfldBatchActive = null,         // Batch is active
string strfldBatchOperator = null,      // Batch Operator
decimal? decfldBatchOverheads = null)   // Batch Overheads
        {
            long lngfldBatchID;
            try
            {
                string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator], [fldBatchOverheads]) VALUES (@fldBatchNo, @fldBatchDate, @fldBatchDescription, @fldBatchComment, @fldBatchService, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, @fldBatchProcessed, @fldBatchFreight, @fldBatchLocationID, @fldBatchColour, @fldBatchActive, @fldBatchOperator, @fldBatchOverheads); SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@fldBatchNo", System.Data.SqlDbType.BigInt).Value = lngfldBatchNo;
                    scCommand.Parameters.Add("@fldBatchDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDate;
                    scCommand.Parameters.Add("@fldBatchDescription", System.Data.SqlDbType.NVarChar).Value = strfldBatchDescription;
                    scCommand.Parameters.Add("@fldBatchComment", System.Data.SqlDbType.NVarChar).Value = strfldBatchComment;
                    scCommand.Parameters.Add("@fldBatchService", System.Data.SqlDbType.Bit).Value = blnfldBatchService;
                    scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = shtfldSpecieCode;
                    scCommand.Parameters.Add("@fldBatchCount", System.Data.SqlDbType.Int).Value = intfldBatchCount;
                    scCommand.Parameters.Add("@fldBatchWeight", System.Data.SqlDbType.Money).Value = decfldBatchWeight;
                    scCommand.Parameters.Add("@fldBatchProcessed", System.Data.SqlDbType.Bit).Value = blnfldBatchProcessed;
                    scCommand.Parameters.Add("@fldBatchFreight", System.Data.SqlDbType.Money).Value = decfldBatchFreight;
                    if (!lngfldBatchLocationID.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = lngfldBatchLocationID;
                    }
                    if (!intfldBatchColour.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = intfldBatchColour;
                    }
                    if (!blnfldBatchActive.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = blnfldBatchActive;
                    }
                    if (strfldBatchOperator == null)
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = strfldBatchOperator;
                    }
                    if (!decfldBatchOverheads.HasValue)
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = decfldBatchOverheads;
                    }
                    lngfldBatchID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngfldBatchID;
        }

        /// <summary>
        /// Async full insert on a caller-owned, already open connection. Returns the new id, or -1
        /// when the scalar is a null reference.
        /// </summary>
        public static async Task<long> InsertAsync(SqlConnection scConnection,  // Sql Connection
long lngfldBatchNo,                     // Batch Number (9 Char)
DateTime dtfldBatchDate,                // Batch Date (Date + Time)
string strfldBatchDescription,          // Batch Description (50)
string strfldBatchComment,              // Batch Comment (50)
bool blnfldBatchService,                // Batch Service (0 or 1)
int shtfldSpecieCode,                   // Specie Code (6 0r 9)
int intfldBatchCount,                   // Batch Count/Qty (3)
decimal decfldBatchWeight,              // Total weight (kg (6, 2))
bool blnfldBatchProcessed,              // Has the batch been processed
decimal decfldBatchFreight,             // Freight cost
long? lngfldBatchLocationID = null,     // Location of Batch
int? intfldBatchColour = null,          // Batch Colour
bool? blnfldBatchActive = null,         // Batch is active
string strfldBatchOperator = null,      // Batch Operator
decimal? decfldBatchOverheads = null)   // Batch Overheads
        {
            long lngfldBatchID = -1;
            string strSQL = "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator], [fldBatchOverheads]) VALUES (@fldBatchNo, @fldBatchDate, @fldBatchDescription, @fldBatchComment, @fldBatchService, @fldSpecieCode, @fldBatchCount, @fldBatchWeight, @fldBatchProcessed, @fldBatchFreight, @fldBatchLocationID, @fldBatchColour, @fldBatchActive, @fldBatchOperator, @fldBatchOverheads); SELECT SCOPE_IDENTITY();";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@fldBatchNo", System.Data.SqlDbType.BigInt).Value = lngfldBatchNo;
                scCommand.Parameters.Add("@fldBatchDate", System.Data.SqlDbType.DateTime).Value = dtfldBatchDate;
                scCommand.Parameters.Add("@fldBatchDescription", System.Data.SqlDbType.NVarChar).Value = strfldBatchDescription;
                scCommand.Parameters.Add("@fldBatchComment", System.Data.SqlDbType.NVarChar).Value = strfldBatchComment;
                scCommand.Parameters.Add("@fldBatchService", System.Data.SqlDbType.Bit).Value = blnfldBatchService;
                scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = shtfldSpecieCode;
                scCommand.Parameters.Add("@fldBatchCount", System.Data.SqlDbType.Int).Value = intfldBatchCount;
                scCommand.Parameters.Add("@fldBatchWeight", System.Data.SqlDbType.Money).Value = decfldBatchWeight;
                scCommand.Parameters.Add("@fldBatchProcessed", System.Data.SqlDbType.Bit).Value = blnfldBatchProcessed;
                scCommand.Parameters.Add("@fldBatchFreight", System.Data.SqlDbType.Money).Value = decfldBatchFreight;
                if (!lngfldBatchLocationID.HasValue)
                {
                    scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBatchLocationID", System.Data.SqlDbType.BigInt).Value = lngfldBatchLocationID;
                }
                if (!intfldBatchColour.HasValue)
                {
                    scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBatchColour", System.Data.SqlDbType.Int).Value = intfldBatchColour;
                }
                if (!blnfldBatchActive.HasValue)
                {
                    scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBatchActive", System.Data.SqlDbType.Bit).Value = blnfldBatchActive;
                }
                if (strfldBatchOperator == null)
                {
                    scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBatchOperator", System.Data.SqlDbType.NVarChar).Value = strfldBatchOperator;
                }
                if (!decfldBatchOverheads.HasValue)
                {
                    scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBatchOverheads", System.Data.SqlDbType.Decimal).Value = decfldBatchOverheads;
                }
                object objScalar = await scCommand.ExecuteScalarAsync();
                if (objScalar != null)
                {
                    lngfldBatchID = Converters.ConvertToLong(objScalar.ToString());
                }
            }

            return lngfldBatchID;
        }

        #endregion

        #region Update

        /// <summary>
        /// Sets fldSpecieCode on the batch whose id is lngBatchID and returns the number of rows
        /// whose id matched, 0 when none did. A row inserted by InsertBatch carries species code 0
        /// until an update like this gives it another, and the SPECIE join in the queries above
        /// then supplies that code's description.
        /// </summary>
        public static int UpdateSpeciesCode(string strConnection, long lngBatchID, int intSpeciesCode)
        {
            int intResult = 0;                                                    //Returns an integer no of rows updated
            try
            {
                string strSQL = "UPDATE [Batch] SET [fldSpecieCode] = @fldSpecieCode WHERE [fldBatchID] = @fldBatchID;";
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))                       //Setup the connection and query
                    {
                        scCommand.CommandTimeout = 30;
                        scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                        // The int argument is sent as SmallInt, so it must lie between -32768 and
                        // 32767.
                        scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = intSpeciesCode;
                        intResult = scCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Same update on a caller-owned connection that must already be open. Returns the affected
        /// row count and leaves the connection open.
        /// </summary>
        public static int UpdateSpeciesCode(SqlConnection scConnection, long lngBatchID, int intSpeciesCode)
        {
            int intResult = 0;                                                    //Returns an integer no of rows updated
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Batch] SET [fldSpecieCode] = @fldSpecieCode WHERE [fldBatchID] = @fldBatchID;", scConnection))                       //Setup the connection and query
                {
                    scCommand.CommandTimeout = 30;
                    scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                    scCommand.Parameters.Add("@fldSpecieCode", System.Data.SqlDbType.SmallInt).Value = intSpeciesCode;
                    intResult = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        #endregion

        #region GetBatch for wizard

        /// <summary>
        /// Returns the first batch dated on the calendar day of dtDate whose comment contains
        /// strComment, or null. Because of the INNER JOIN, a batch without a matching SPECIE row is
        /// never returned here, unlike the other queries. TOP(1) without ORDER BY leaves the choice
        /// among several matches to the server.
        /// </summary>
        public static async Task<Models.Batch> GetBatchByCommentAsync(SqlConnection scConnection, DateTime dtDate, string strComment)
        {
            Models.Batch bBatch = null;
            // b.* reads every Batch column, but only the seven mapped below are used;
            // s.fldSpecieDescription is listed by name so the mapping can read it.
            string strSQL = "SELECT TOP(1) b.*, s.[fldSpecieDescription] FROM [Batch] b INNER JOIN [SPECIE] s ON s.[fldSpecieCode] = b.[fldSpecieCode] WHERE CONVERT(DATE, b.[fldBatchDate]) = @fldBatchDate AND b.[fldBatchComment] LIKE @fldBatchComment;";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@fldBatchDate", System.Data.SqlDbType.Date).Value = dtDate.Date;
                // Concatenation wraps the text in %, so "late" becomes "%late%". A null strComment
                // concatenates as empty and gives "%%", matching any non-NULL comment.
                scCommand.Parameters.Add("@fldBatchComment", System.Data.SqlDbType.NVarChar).Value = "%" + strComment + "%";
                using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                {

                    // The single Read runs after the awaited execution, and the reader is closed
                    // by its using block rather than by an explicit finally.
                    if (drReader.HasRows && drReader.Read())
                    {
                        bBatch = new Models.Batch() { BatchID = Converters.ConvertToLong(drReader["fldBatchID"].ToString()), BatchNo = Converters.ConvertToLong(drReader["fldBatchNo"].ToString()), BatchDate = Convert.ToDateTime(drReader["fldBatchDate"].ToString()), BatchDescription = drReader["fldBatchDescription"].ToString(), BatchSpecie = drReader["fldSpecieDescription"].ToString() ?? "", BatchComment = drReader["fldBatchComment"].ToString(), BatchCount = Converters.ConvertToInteger(drReader["fldBatchCount"].ToString()) };
                    }
                }
            }
            return bBatch;
        }

        #endregion

        #region Update BatchComment

        /// <summary>
        /// Updates chosen columns of one batch, where each SqlParameter both names the column and
        /// carries its value; the name without its leading '@' becomes the column. The caller's
        /// connection must already be open. Nothing is returned, so callers cannot tell whether any
        /// row matched lngfldBatchID.
        /// </summary>
        public static void Update(SqlConnection scConnection, long lngfldBatchID, params SqlParameter[] aspParams)
        {
            List<string> aslParams = new List<string>();

            foreach (SqlParameter spParam in aspParams)
            {
                // Every name is checked before any SQL is built, so one bad name throws
                // ApplicationException and nothing reaches the server.
                if (!spParam.ParameterName.StartsWith("@"))
                {
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + spParam.ParameterName);
                }

                // Each parameter adds one assignment. With @fldBatchComment and @fldBatchCount the
                // statement becomes UPDATE [Batch] SET [fldBatchComment] = @fldBatchComment,
                // [fldBatchCount] = @fldBatchCount WHERE [fldBatchID] = @fldBatchID.
                aslParams.Add("[" + spParam.ParameterName.TrimStart('@') + "] = " + spParam.ParameterName);
            }

            // Each parameter name must match a real Batch column, or the server rejects the
            // statement. With no parameters the SET list is empty and the statement cannot run
            // either.
            using (SqlCommand scCommand = new SqlCommand("UPDATE [Batch] SET " + string.Join(", ", aslParams.ToArray()) + " WHERE [fldBatchID] = @fldBatchID", scConnection))
            {
                scCommand.CommandTimeout = 30;
                // @fldBatchID is added here, so a caller must not pass a parameter of that name,
                // which would duplicate it.
                scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                // The caller's parameters follow @fldBatchID with the types and values the caller
                // set on them.
                scCommand.Parameters.AddRange(aspParams);
                scCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Awaited form of Update with the same naming rule, validation and SQL. The check runs
        /// inside the async method, so a bad parameter name faults the returned task instead of
        /// throwing at the call itself.
        /// </summary>
        public static async Task UpdateAsync(SqlConnection scConnection, long lngfldBatchID, params SqlParameter[] aspParams)
        {

            string strSQL;
            List<string> aslParams = new List<string>();

            foreach (SqlParameter spParam in aspParams)
            {
                if (!spParam.ParameterName.StartsWith("@"))
                {
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + spParam.ParameterName);
                }

                aslParams.Add("[" + spParam.ParameterName.TrimStart('@') + "] = " + spParam.ParameterName);
            }

            // The statement has the same shape as in Update: one assignment per parameter, then
            // the id filter.
            strSQL = "UPDATE [Batch] SET " + string.Join(", ", aslParams.ToArray()) + " WHERE [fldBatchID] = @fldBatchID";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@fldBatchID", System.Data.SqlDbType.BigInt).Value = lngfldBatchID;
                scCommand.Parameters.AddRange(aspParams);
                // No row count is kept, so awaiting the task only tells the caller the statement
                // has finished.
                await scCommand.ExecuteNonQueryAsync();
            }
        }

        #endregion

    }
}
