/*
 * Maps rows of the xStock table to objects and runs its reads and inserts over a connection the
 * caller supplies and keeps open. Reading goes through the SqlDataReader constructor, which copies
 * one row's columns into the properties, so GetAvailableStock must move the reader onto each row
 * before building an object from it. Two queries return stock with something left over, oldest
 * StockDate first: one as typed objects filtered on quantity, the other as a DataTable whose
 * filter switches between quantity and weight depending on the product. InsertAsync makes the row
 * key itself and returns it, and GetDataSetLike builds an AND-only filter from caller parameters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Derives from DBSQLGeneral to get the GetGuid, GetDateTime, GetString and GetDecimal column
    /// readers used by the reader constructor.
    /// </summary>
    public class xStock: DBSQLGeneral
    {
        #region Properties
        /// <summary>
        /// Unique identifier for each row in the database table
        /// </summary>
        public System.Guid StockID { get; set; }

        /// <summary>
        /// Both availability queries sort on this column, so their rows come back oldest first.
        /// </summary>
        public System.DateTime StockDate { get; set; }

        public System.DateTime StockReceivedDate { get; set; }

        public string StockPurchaseOrderNumber { get; set; }

        public string StockBatch { get; set; }

        public string ProductCode { get; set; }

        /// <summary>
        /// Quantity remaining is StockQty minus StockQtyUsed, e.g. 10 and 4 leave 6.
        /// </summary>
        public decimal StockQty { get; set; }

        /// <summary>
        /// Weight remaining is StockWeight minus StockWeightUsed; GetStockAvailable filters on it
        /// only for weight-based products.
        /// </summary>
        public decimal StockWeight { get; set; }

        /// <summary>
        /// Once this reaches StockQty the row drops out of the quantity-based queries, since they
        /// keep only rows where the difference is above zero.
        /// </summary>
        public decimal StockQtyUsed { get; set; }

        /// <summary>
        /// Once this reaches StockWeight the row drops out of the weight-based query in
        /// GetStockAvailable.
        /// </summary>
        public decimal StockWeightUsed { get; set; }

        public string StockScannedCode { get; set; }
        #endregion


        #region Constructor
        /// <summary>
        /// Generate a model bound to the database table
        /// </summary>
        public xStock() { }

        /// <summary>
        /// Generate a model bound to the datastore table, populated with values from the database
        /// </summary>
        /// <param name="sdrReader">A valid and open SqlDataReader - if the reader is to return more than one
        /// the read should occur BEFORE this method is called.</param>
        public xStock(SqlDataReader sdrReader)
        {
            // The column names here must match the SELECT lists in this class, and the reader must
            // already sit on a row, because the values are taken from its current row.
            StockID = GetGuid(sdrReader, "StockID");
            StockDate = GetDateTime(sdrReader, "StockDate");
            StockReceivedDate = GetDateTime(sdrReader, "StockReceivedDate");
            StockPurchaseOrderNumber = GetString(sdrReader, "StockPurchaseOrderNumber");
            StockBatch = GetString(sdrReader, "StockBatch");
            ProductCode = GetString(sdrReader, "ProductCode");
            StockQty = GetDecimal(sdrReader, "StockQty");
            StockWeight = GetDecimal(sdrReader, "StockWeight");
            StockQtyUsed = GetDecimal(sdrReader, "StockQtyUsed");
            StockWeightUsed = GetDecimal(sdrReader, "StockWeightUsed");
            StockScannedCode = GetString(sdrReader, "StockScannedCode");
        }
        #endregion


        #region Methods
        /// <summary>
        /// Returns every row for the product with quantity left, as xStock objects ordered by
        /// StockDate; an unknown product code gives an empty list, not null. The filter always
        /// tests quantity, unlike GetStockAvailable, which tests weight for weight-based products.
        /// </summary>
        public static async Task<List<xStock>> GetAvailableStock(SqlConnection scConnection, string strProductCode)
        {
            List<xStock> lstStock = new List<xStock>();

            // Qty and Wgt are the computed remaining amounts; e.g. StockQty 10 with StockQtyUsed
            // 10 gives 0, so the > 0 test leaves the row out.
            string strSQL = "SELECT StockID, StockDate, StockReceivedDate, StockPurchaseOrderNumber, StockBatch, ProductCode, StockQty, StockWeight, StockQtyUsed, StockWeightUsed, StockScannedCode, StockQty - StockQtyUsed AS Qty, StockWeight - StockWeightUsed AS Wgt FROM xStock WHERE (ProductCode = @ProductCode) AND (StockQty - StockQtyUsed > 0) ORDER BY StockDate;";
            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                // The product code goes in as a parameter rather than being joined into the SQL
                // text.
                scCommand.Parameters.Add("@ProductCode", strProductCode);

                using (var sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    // Each ReadAsync moves to the next row before the constructor copies it, which
                    // is the precondition the constructor states.
                    while (await sdrReader.ReadAsync())
                    {
                        lstStock.Add(new xStock(sdrReader));
                    }
                }
            }

            return lstStock;
        }

        /// <summary>
        /// Returns the remaining stock for one product as a DataTable, choosing the filter by
        /// whether the product is weight based; the table also carries QtyRemain and WgtRemain
        /// computed by the query.
        /// </summary>
        public static async Task<System.Data.DataTable> GetStockAvailable(SqlConnection scConnection, string strProductCode)
        {
            DataTable dt = new DataTable();
            string strSQL;

            // Defaults to quantity based, so when GetProduct returns null the quantity filter is
            // used.
            bool blIsWeightBased = false;
            Product p = App.Database.GetProduct(strProductCode, true);

            if(p != null)
            {
                blIsWeightBased = p.IsWeightBased;
            }

            // For weight-based products a row stays while weight remains, even with no quantity
            // left; e.g. StockWeight 25.5, StockWeightUsed 20, StockQty 1, StockQtyUsed 1 gives
            // WgtRemain 5.5 and QtyRemain 0, and only the weight query returns it.
            if(blIsWeightBased)
            {
                strSQL = "SELECT StockID, StockDate, StockReceivedDate, StockPurchaseOrderNumber, StockBatch, ProductCode, StockQty, StockWeight, StockQtyUsed, StockWeightUsed, StockScannedCode, StockQty - StockQtyUsed AS QtyRemain, StockWeight - StockWeightUsed AS WgtRemain FROM xStock WHERE (StockWeight - StockWeightUsed > 0) AND (ProductCode = @ProductCode) ORDER BY StockDate";
            }
            else
            {
                strSQL = "SELECT StockID, StockDate, StockReceivedDate, StockPurchaseOrderNumber, StockBatch, ProductCode, StockQty, StockWeight, StockQtyUsed, StockWeightUsed, StockScannedCode, StockQty - StockQtyUsed AS QtyRemain, StockWeight - StockWeightUsed AS WgtRemain FROM xStock WHERE (StockQty - StockQtyUsed > 0) AND (ProductCode = @ProductCode) ORDER BY StockDate";
            }

            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.AddWithValue("@ProductCode", strProductCode).Value = strProductCode;

                using (var sdaAdapapter = new SqlDataAdapter(scCommand))
                {
                    // dt starts empty, so it ends up holding only the rows this query returns.
                    await sdaAdapapter.FillAsync(dt);
                }
            }

            return dt;
        }

        /// <summary>
        /// Inserts one xStock row and returns its new StockID. A null argument is sent as
        /// DBNull.Value so its column is written as SQL NULL; any other value is sent with the
        /// SqlDbType shown beside it.
        /// </summary>
        public static async Task<Guid> InsertAsync(SqlConnection scConnection, DateTime? dtStockDate, DateTime? dtStockReceivedDate, string strStockPurchaseOrderNumber, string strStockBatch, string strProductCode, Decimal? decStockQty, Decimal? decStockWeight, Decimal? decStockQtyUsed, Decimal? decStockWeightUsed, string strStockScannedCode)
        {
            const string strSQL = "INSERT INTO [xStock] ([StockID], [StockDate], [StockReceivedDate], [StockPurchaseOrderNumber], [StockBatch], [ProductCode], [StockQty], [StockWeight], [StockQtyUsed], [StockWeightUsed], [StockScannedCode]) VALUES (@StockID, @StockDate, @StockReceivedDate, @StockPurchaseOrderNumber, @StockBatch, @ProductCode, @StockQty, @StockWeight, @StockQtyUsed, @StockWeightUsed, @StockScannedCode)";
            // The key is made here rather than by the database, so the caller gets it without a
            // second query.
            Guid guidStockID = Guid.NewGuid();

            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@StockID", SqlDbType.UniqueIdentifier).Value = guidStockID;
                if (dtStockDate == null)
                {
                    scCommand.Parameters.Add("@StockDate", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockDate", SqlDbType.DateTime).Value = dtStockDate;
                }
                if (dtStockReceivedDate == null)
                {
                    scCommand.Parameters.Add("@StockReceivedDate", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockReceivedDate", SqlDbType.DateTime).Value = dtStockReceivedDate;
                }
                if (strStockPurchaseOrderNumber == null)
                {
                    scCommand.Parameters.Add("@StockPurchaseOrderNumber", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockPurchaseOrderNumber", SqlDbType.NVarChar).Value = strStockPurchaseOrderNumber;
                }
                if (strStockBatch == null)
                {
                    scCommand.Parameters.Add("@StockBatch", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockBatch", SqlDbType.NVarChar).Value = strStockBatch;
                }
                if (strProductCode == null)
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                }
                if (decStockQty == null)
                {
                    scCommand.Parameters.Add("@StockQty", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockQty", SqlDbType.Decimal).Value = decStockQty;
                }
                if (decStockWeight == null)
                {
                    scCommand.Parameters.Add("@StockWeight", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockWeight", SqlDbType.Decimal).Value = decStockWeight;
                }
                if (decStockQtyUsed == null)
                {
                    scCommand.Parameters.Add("@StockQtyUsed", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockQtyUsed", SqlDbType.Decimal).Value = decStockQtyUsed;
                }
                if (decStockWeightUsed == null)
                {
                    scCommand.Parameters.Add("@StockWeightUsed", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockWeightUsed", SqlDbType.Decimal).Value = decStockWeightUsed;
                }
                if (strStockScannedCode == null)
                {
                    scCommand.Parameters.Add("@StockScannedCode", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockScannedCode", SqlDbType.NVarChar).Value = strStockScannedCode;
                }

                // Nothing here catches a failure of the insert, so an exception reaches the caller
                // and the Guid is never returned.
                await scCommand.ExecuteNonQueryAsync();
            }

            return guidStockID;
        }

        /// <summary>
        /// Returns a testable DataTable of all records (or records that match property characteristics if provided)
        /// </summary>
        /// <param name="scConnection">Valid open connection</param>
        /// <param name="aspParams">SqlParameters array - names and values with leading '@' in parameter name.
        /// Array can be empty, and LIKE operator is added automatically where value is
        /// string (e.g. StockID is not string VS. ProductCode is)-- only supports AND queries</param>
        public static async Task<DataTable> GetDataSetLike(SqlConnection scConnection,params SqlParameter[] aspParams )
        {
            DataTable dtData = new DataTable();

            // Holds one condition per parameter; they are joined only with AND, so an OR filter
            // can't be expressed through this method.
            List<string> lstWhereConditions = new List<string>();

            string strSQL = "SELECT [StockID], [StockDate], [StockReceivedDate], [StockPurchaseOrderNumber], [StockBatch], [ProductCode], [StockQty], [StockWeight], [StockQtyUsed], [StockWeightUsed], [StockScannedCode] FROM [xStock]";

            foreach (SqlParameter spParam in aspParams)
            {
                // The column name is derived from the parameter name, so a name without '@' throws
                // ApplicationException before any SQL runs.
                if (!spParam.ParameterName.StartsWith("@"))
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + spParam.ParameterName);

                // Strings get LIKE so the caller can pass wildcards, e.g. @ProductCode set to
                // 'AB%' gives [ProductCode] LIKE @ProductCode; other values get equality, e.g. a
                // Guid for @StockID gives [StockID] = @StockID. Trim removes '@' from both ends of
                // the name.
                if (spParam.Value is string)
                {
                    lstWhereConditions.Add("[" + spParam.ParameterName.Trim(new char[1] { '@' }) + "] LIKE " + spParam.ParameterName);
                }
                else
                {
                    lstWhereConditions.Add("[" + spParam.ParameterName.Trim(new char[1] { '@' }) + "] = " + spParam.ParameterName);
                }
            }

            // With no parameters no WHERE clause is added and every row of xStock is returned.
            if (lstWhereConditions.Count > 0)
            {
                strSQL = strSQL + " WHERE " + String.Join(" AND ", lstWhereConditions.ToArray());
            }

            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;
                // The same parameter objects named in the conditions are attached, so each
                // placeholder in the WHERE clause has its value.
                scCommand.Parameters.AddRange(aspParams);
                using (var daAdapter = new SqlDataAdapter(scCommand))
                {
                    await daAdapter.FillAsync(dtData);
                }
            }

            return dtData;
        }

        #endregion
    }
}
