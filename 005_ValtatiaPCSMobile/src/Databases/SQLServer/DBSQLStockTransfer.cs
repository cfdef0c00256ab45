/*
 * Reads and writes StockTransfer rows in SQL Server through ADO.NET commands with inline SQL, and
 * also touches the linked TRANSACTION, TransactionAdditional, Pallet, PalletDetails and
 * SubOperation tables. Methods that take a connection string open and close their own
 * SqlConnection, while those that take a SqlConnection run on a connection the caller has opened
 * and leave it open, so the caller can run several calls on one connection. Rows are tied into
 * batches by GroupingID: inserts and pallet or carton transfers stamp a group, UpdateGroupingID
 * gathers ungrouped rows of a day, listing queries read rows or per-group summaries, and the
 * Complete, Processed, note and UnSell methods act on whole groups or single rows. A boolean flag
 * picks the direction, true for RECEIVED and false for DISPATCH.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLStockTransfer
    {
        /// <summary>
        /// Returns the unprocessed transfer rows of one group, newest first, on its own connection.
        /// Unlike the other GetStockTransfers overloads it does not filter by transfer type, but it
        /// drops rows whose Processed flag is set, so SetStockTransferGroupProcessed or
        /// SetStockTransferProcessed removes rows from this list. The inner joins mean a row
        /// appears only when its transaction, product, stocktake location and ProductAdditional
        /// records all exist; Transfer is LEFT JOINed, so a row without a transfer header is still
        /// returned.
        /// </summary>
        public static List<StockTransfer> GetStockTransfers(string strConnection, Guid guidGroupingID)
        {
            try
            {
                // The list is created before any database work, so a group with no matching rows
                // comes back as an empty list, never null.
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Disposal at the end of the using block also closes the connection, so it is
                // released even if the query or a conversion throws before the explicit Close
                // below.
                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // Qty and Weight depend on ProductAdditional.ProductTraceble. A traceable
                    // product takes the transaction's pieces and net weight. Otherwise Qty is
                    // StockQty, falling back to the transaction pieces, and Weight is the
                    // product's fixed weight times StockQty, or 0 when StockQty is null. Example:
                    // non-traceable, fixed weight 2.5, StockQty 4 gives Qty 4 and Weight 10. With
                    // StockQty null and 6 pieces, the result is Qty 6 and Weight 0.
                    // SalesOrderNumber takes the linked Transfer's number first and the row's own
                    // SalesOrderNo second.
                    String strSql = "SELECT StockTransfer.StockTransferID, StockTakeLocation.fldStockTakeLocationDescription, StockTransfer.PalletID, [TRANSACTION].fldTransactionID, StockTransfer.StockTransferDate, StockTransfer.FromPalletLocationID, StockTransfer.Processed, Product.fldProductCode, Product.fldProductDescription, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionPieces, ISNULL(StockQty, [TRANSACTION].fldTransactionPieces)) AS Qty, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionNetWeight, Product.fldProductFixWeight*ISNULL(StockQty, 0)) AS [Weight], ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote, StockTransfer.TransferID, ISNULL(Transfer.SalesOrderNumber, StockTransfer.SalesOrderNo) AS SalesOrderNumber, StockTransfer.fldStockTakeLocationID FROM StockTransfer INNER JOIN [TRANSACTION] ON StockTransfer.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode INNER JOIN StockTakeLocation ON StockTransfer.fldStockTakeLocationID = StockTakeLocation.fldStockTakeLocationID INNER JOIN ProductAdditional ON ProductAdditional.ProductCode = Product.fldProductCode LEFT JOIN Transfer ON Transfer.TransferID = StockTransfer.TransferID WHERE (ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) = @GroupID) AND ISNULL(Processed, 0) = 0 ORDER BY StockTransfer.StockTransferDate DESC;";

                    using (SqlCommand command = new SqlCommand(strSql, connection))
                    {
                        // The query compares the parameter with GroupingID after ISNULL has
                        // replaced a null with a constant GUID. Ungrouped rows therefore match
                        // only when the caller passes that same constant, and the GroupingID
                        // column read below is never DBNull.
                        command.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                        // The reader keeps the connection busy until it is closed in the finally
                        // block, so no other command can use this connection while the loop runs.
                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            try
                            {
                                // HasRows only guards the loop; Read returning false already ends
                                // it on an empty result.
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Each column is read as an object and converted through
                                        // its text. new Guid(string) throws FormatException on
                                        // text that is not a GUID, and Convert.ToDateTime throws
                                        // when StockTransferDate is DBNull. StocktakeLocation
                                        // receives the location's description, while
                                        // StocktakeLocationID receives its numeric key.
                                        StockTransfer stockTransfer = new StockTransfer()
                                        {
                                            StockTransferID = new Guid(reader["StockTransferID"].ToString()),
                                            StocktakeLocation = reader["fldStockTakeLocationDescription"].ToString(),
                                            PalletID = Converters.ConvertToDecimal(reader["PalletID"].ToString()),
                                            TransactionID = Converters.ConvertToDecimal(reader["fldTransactionID"].ToString()),
                                            StockTransferDate = Convert.ToDateTime(reader["StockTransferDate"]),
                                            ProductCode = reader["fldProductCode"].ToString(),
                                            ProductDescription = reader["fldProductDescription"].ToString(),
                                            StockTransferQuantity = Converters.ConvertToInteger(reader["Qty"].ToString()),
                                            StockTransferWeight = Converters.ConvertToDecimal(reader["Weight"].ToString()),
                                            GroupingID = new Guid(reader["GroupingID"].ToString()),
                                            FromPalletLocationID = Converters.ConvertToLong(reader["FromPalletLocationID"].ToString()),
                                            Processed = Converters.ConvertToBoolean(reader["Processed"].ToString()),
                                            StockTransferBatchNote = reader["StockTransferBatchNote"].ToString(),
                                            StocktakeLocationID = Converters.ConvertToDecimal(reader["fldStockTakeLocationID"].ToString())
                                        };

                                        // TransferID is null for rows without a transfer, and
                                        // SalesOrderNumber is null only when both the Transfer
                                        // number and the row's own number are null. The DBNull
                                        // checks keep new Guid from parsing a null value's text
                                        // and leave both properties at their defaults.
                                        if (reader["TransferID"] != DBNull.Value)
                                            stockTransfer.TransferID = new Guid(reader["TransferID"].ToString());

                                        if (reader["SalesOrderNumber"] != DBNull.Value)
                                            stockTransfer.SalesOrderNo = reader["SalesOrderNumber"].ToString();

                                        lstStockTransfers.Add(stockTransfer);
                                    }

                                }
                            }
                            finally
                            {
                                // Closing the reader in finally runs even when a conversion throws
                                // mid-loop, so the connection can still be closed and disposed.
                                reader.Close();
                            }
                        }
                    }

                    connection.Close();
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                // Any SqlException or conversion error is passed on to the caller; nothing is
                // logged or swallowed here.
                throw error;
            }
        }

        /// <summary>
        /// Lists one group's transfers of one direction, newest first, on its own connection, and
        /// adds their quantities and weights into totals owned by the caller. Unlike the group-only
        /// overload it does not filter on Processed. It maps fewer columns, so
        /// FromPalletLocationID, Processed, note, location ID, transfer and order fields stay at
        /// their defaults.
        /// </summary>
        public static List<StockTransfer> GetStockTransfers(string strConnection, Guid guidGroupingID, Boolean blnStockTransferType, DateTime dteStockTransferDate, ref int intCarton, ref int intQty, ref decimal decWgt)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // Qty and Weight follow the same traceable and non-traceable rule as the
                    // unprocessed-group query. The type is compared with LIKE against a literal
                    // that has no wildcards, so it matches the type text exactly, with case
                    // handling set by the column's collation.
                    String strSql = "SELECT StockTransfer.StockTransferID, StockTakeLocation.fldStockTakeLocationDescription, StockTransfer.PalletID, [TRANSACTION].fldTransactionID, StockTransfer.StockTransferDate, Product.fldProductCode, Product.fldProductDescription, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionPieces, ISNULL(StockQty, [TRANSACTION].fldTransactionPieces)) AS Qty, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionNetWeight, Product.fldProductFixWeight*ISNULL(StockQty, 0)) AS [Weight], ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID FROM StockTransfer INNER JOIN [TRANSACTION] ON StockTransfer.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode INNER JOIN StockTakeLocation ON StockTransfer.fldStockTakeLocationID = StockTakeLocation.fldStockTakeLocationID INNER JOIN ProductAdditional ON ProductAdditional.ProductCode = Product.fldProductCode WHERE (StockTransfer.StockTransferType Like @StockTransferType) And (ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) = @GroupID) ORDER BY StockTransfer.StockTransferDate DESC;";

                    using (SqlCommand command = new SqlCommand(strSql, connection))
                    {
                        command.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                        command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                        // true maps to RECEIVED and false to DISPATCH; no other transfer type can
                        // be listed through this flag.
                        if (blnStockTransferType)
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                        }
                        else
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                        }

                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // The object maps the ten selected columns one to one:
                                        // description into StocktakeLocation, fldTransactionID
                                        // into TransactionID, and Qty and Weight into
                                        // StockTransferQuantity and StockTransferWeight.
                                        StockTransfer stockTransfer = new StockTransfer() { StockTransferID = new Guid(reader["StockTransferID"].ToString()), StocktakeLocation = reader["fldStockTakeLocationDescription"].ToString(), PalletID = Converters.ConvertToDecimal(reader["PalletID"].ToString()), TransactionID = Converters.ConvertToDecimal(reader["fldTransactionID"].ToString()), StockTransferDate = Convert.ToDateTime(reader["StockTransferDate"]), ProductCode = reader["fldProductCode"].ToString(), ProductDescription = reader["fldProductDescription"].ToString(), StockTransferQuantity = Converters.ConvertToInteger(reader["Qty"].ToString()), StockTransferWeight = Converters.ConvertToDecimal(reader["Weight"].ToString()), GroupingID = new Guid(reader["GroupingID"].ToString()) };
                                        lstStockTransfers.Add(stockTransfer);
                                    }

                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }

                    connection.Close();
                }

                // The totals are added to, not reset, so intQty and decWgt keep whatever the
                // caller passed in. Starting from 0 and 0 with rows of 10 pieces at 5.2 and 4
                // pieces at 2.0, intQty ends at 14 and decWgt at 7.2.
                foreach (StockTransfer stTransfer in lstStockTransfers)
                {
                    intQty += stTransfer.StockTransferQuantity;
                    decWgt += stTransfer.StockTransferWeight;
                }

                // intCarton, by contrast, is overwritten with the row count. It counts only the
                // rows returned by this call, 2 in the example above, and does not accumulate
                // across calls.
                intCarton = lstStockTransfers.Count;
                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Gives the same direction-filtered group listing and totals as the connection-string
        /// overload, but on a connection the caller has already opened; it neither opens nor closes
        /// it. It also returns the from-location, the destination location ID, the sales and
        /// purchase order numbers and TransferID.
        /// </summary>
        public static List<StockTransfer> GetStockTransfers(SqlConnection scConnection, Guid guidGroupingID, Boolean blnStockTransferType, DateTime dteStockTransferDate, ref int intCarton, ref int intQty, ref decimal decWgt)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // When StockQty is null, this query's non-traceable weight multiplies the fixed
                // weight by the transaction pieces instead of by 0. A product with fixed weight
                // 2.5 and 6 pieces therefore reports Weight 15 here and 0 in the connection-string
                // overload. ToLocationID is the row's own fldStockTakeLocationID.
                String strSql = "SELECT StockTransfer.StockTransferID, StockTakeLocation.fldStockTakeLocationDescription, StockTransfer.PalletID, [TRANSACTION].fldTransactionID, StockTransfer.StockTransferDate, Product.fldProductCode, Product.fldProductDescription, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionPieces, ISNULL(StockQty, [TRANSACTION].fldTransactionPieces)) AS Qty, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionNetWeight, Product.fldProductFixWeight*ISNULL(StockQty, [TRANSACTION].fldTransactionPieces)) AS [Weight], ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, FromPalletLocationID, StockTransfer.fldStockTakeLocationID AS ToLocationID, SalesOrderNo, PurchaseOrderNo, TransferID FROM StockTransfer INNER JOIN [TRANSACTION] ON StockTransfer.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode INNER JOIN StockTakeLocation ON StockTransfer.fldStockTakeLocationID = StockTakeLocation.fldStockTakeLocationID INNER JOIN ProductAdditional ON ProductAdditional.ProductCode = Product.fldProductCode WHERE (StockTransfer.StockTransferType Like @StockTransferType) And (ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) = @GroupID) ORDER BY StockTransfer.StockTransferDate DESC;";

                // scConnection must already be open; on a closed connection ExecuteReader throws
                // InvalidOperationException.
                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                    command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // StocktakeLocationID is read from ToLocationID through
                                    // ConvertToLong, while the group-only overload uses
                                    // ConvertToDecimal for the same property. SalesOrderNo and
                                    // PurchaseOrderNo go through ToString, so a NULL in either
                                    // becomes empty text rather than null.
                                    StockTransfer stockTransfer = new StockTransfer() {
                                        StockTransferID = new Guid(reader["StockTransferID"].ToString()),
                                        StocktakeLocation = reader["fldStockTakeLocationDescription"].ToString(),
                                        PalletID = Converters.ConvertToDecimal(reader["PalletID"].ToString()),
                                        TransactionID = Converters.ConvertToDecimal(reader["fldTransactionID"].ToString()),
                                        StockTransferDate = Convert.ToDateTime(reader["StockTransferDate"]),
                                        ProductCode = reader["fldProductCode"].ToString(),
                                        ProductDescription = reader["fldProductDescription"].ToString(),
                                        StockTransferQuantity = Converters.ConvertToInteger(reader["Qty"].ToString()),
                                        StockTransferWeight = Converters.ConvertToDecimal(reader["Weight"].ToString()),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        FromPalletLocationID = Converters.ConvertToLong(reader["FromPalletLocationID"].ToString()),
                                        StocktakeLocationID = Converters.ConvertToLong(reader["ToLocationID"].ToString()),
                                        SalesOrderNo = reader["SalesOrderNo"].ToString(),
                                        PurchaseOrderNo = reader["PurchaseOrderNo"].ToString()
                                    };

                                    // Only TransferID is guarded against DBNull, because new Guid
                                    // cannot parse the text of a null value; the order-number
                                    // fields above take it as plain text.
                                    if (reader["TransferID"] != DBNull.Value)
                                        stockTransfer.TransferID = new Guid(reader["TransferID"].ToString());

                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            // Closing the reader frees the shared connection for the caller's next
                            // command. Without Multiple Active Result Sets, a connection allows
                            // only one open reader at a time.
                            reader.Close();
                        }
                    }
                }

                // Summing starts only after the reader is closed and the list is complete, so a
                // failure while reading leaves the caller's ref totals untouched.
                foreach (StockTransfer stTransfer in lstStockTransfers)
                {
                    intQty += stTransfer.StockTransferQuantity;
                    decWgt += stTransfer.StockTransferWeight;
                }

                intCarton = lstStockTransfers.Count;
                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Uses the same filters, mapping and totals as the connection-based GetStockTransfers, but
        /// Qty and Weight always come straight from the transaction's pieces and net weight.
        /// Traceability, StockQty and the product's fixed weight are ignored. ProductAdditional is
        /// still inner-joined, so products without a ProductAdditional row are still left out even
        /// though none of its columns are read.
        /// </summary>
        public static List<StockTransfer> GetStockTransfersPerTransaction(SqlConnection scConnection, Guid guidGroupingID, Boolean blnStockTransferType, DateTime dteStockTransferDate, ref int intCarton, ref int intQty, ref decimal decWgt)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Example: for a non-traceable product with 6 pieces, StockQty 4 and net weight
                // 9.1, this query reports Qty 6 and Weight 9.1, where GetStockTransfers reports
                // Qty 4.
                String strSql = "SELECT StockTransfer.StockTransferID, StockTakeLocation.fldStockTakeLocationDescription, StockTransfer.PalletID, [TRANSACTION].fldTransactionID, StockTransfer.StockTransferDate, Product.fldProductCode, Product.fldProductDescription, [TRANSACTION].fldTransactionPieces AS Qty, [TRANSACTION].fldTransactionNetWeight AS [Weight], ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, FromPalletLocationID, StockTransfer.fldStockTakeLocationID AS ToLocationID, SalesOrderNo, PurchaseOrderNo, TransferID FROM StockTransfer INNER JOIN [TRANSACTION] ON StockTransfer.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode INNER JOIN StockTakeLocation ON StockTransfer.fldStockTakeLocationID = StockTakeLocation.fldStockTakeLocationID INNER JOIN ProductAdditional ON ProductAdditional.ProductCode = Product.fldProductCode WHERE (StockTransfer.StockTransferType Like @StockTransferType) And (ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) = @GroupID) ORDER BY StockTransfer.StockTransferDate DESC;";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                    command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // The mapping matches the connection-based GetStockTransfers
                                    // field for field, so the two can be swapped and only the
                                    // sources of quantity and weight change.
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferID = new Guid(reader["StockTransferID"].ToString()),
                                        StocktakeLocation = reader["fldStockTakeLocationDescription"].ToString(),
                                        PalletID = Converters.ConvertToDecimal(reader["PalletID"].ToString()),
                                        TransactionID = Converters.ConvertToDecimal(reader["fldTransactionID"].ToString()),
                                        StockTransferDate = Convert.ToDateTime(reader["StockTransferDate"]),
                                        ProductCode = reader["fldProductCode"].ToString(),
                                        ProductDescription = reader["fldProductDescription"].ToString(),
                                        StockTransferQuantity = Converters.ConvertToInteger(reader["Qty"].ToString()),
                                        StockTransferWeight = Converters.ConvertToDecimal(reader["Weight"].ToString()),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        FromPalletLocationID = Converters.ConvertToLong(reader["FromPalletLocationID"].ToString()),
                                        StocktakeLocationID = Converters.ConvertToLong(reader["ToLocationID"].ToString()),
                                        SalesOrderNo = reader["SalesOrderNo"].ToString(),
                                        PurchaseOrderNo = reader["PurchaseOrderNo"].ToString()
                                    };

                                    if (reader["TransferID"] != DBNull.Value)
                                        stockTransfer.TransferID = new Guid(reader["TransferID"].ToString());

                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                // Because Qty is the full piece count of each transaction, two rows of 6 and 8
                // pieces add 14 to intQty whatever StockQty says.
                foreach (StockTransfer stTransfer in lstStockTransfers)
                {
                    intQty += stTransfer.StockTransferQuantity;
                    decWgt += stTransfer.StockTransferWeight;
                }

                intCarton = lstStockTransfers.Count;
                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Lists one group's rows of one direction whose StockTransferComplete is exactly 0, using
        /// the same Qty and Weight rule as the unprocessed-group query, and adds them into the
        /// caller's totals. A NULL StockTransferComplete does not satisfy = 0, so such rows are
        /// left out. Rows marked by any Complete method drop out of this list.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransfers(SqlConnection scConnection, Guid guidGroupingID, Boolean blnStockTransferType, DateTime dteStockTransferDate, ref int intCarton, ref int intQty, ref decimal decWgt)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // ORDER BY StockTransferDate DESC puts the most recent incomplete scan first in
                // the returned list.
                String strSql = "SELECT StockTransfer.StockTransferID, StockTakeLocation.fldStockTakeLocationDescription, StockTransfer.PalletID, [TRANSACTION].fldTransactionID, StockTransfer.StockTransferDate, Product.fldProductCode, Product.fldProductDescription, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionPieces, ISNULL(StockQty, [TRANSACTION].fldTransactionPieces)) AS Qty, IIF(ProductAdditional.ProductTraceble = 1, [TRANSACTION].fldTransactionNetWeight, Product.fldProductFixWeight*ISNULL(StockQty, 0)) AS [Weight], ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID FROM StockTransfer INNER JOIN [TRANSACTION] ON StockTransfer.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode INNER JOIN StockTakeLocation ON StockTransfer.fldStockTakeLocationID = StockTakeLocation.fldStockTakeLocationID INNER JOIN ProductAdditional ON ProductAdditional.ProductCode = Product.fldProductCode WHERE (StockTransfer.StockTransferType Like @StockTransferType) And (ISNULL(StockTransfer.GroupingID, cast(cast(0 as binary) as uniqueidentifier)) = @GroupID) AND StockTransfer.StockTransferComplete = 0 ORDER BY StockTransfer.StockTransferDate DESC;";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@GroupID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                    command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // Only the ten selected columns are mapped; from-location,
                                    // order numbers and TransferID keep their defaults in this
                                    // listing.
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferID = new Guid(reader["StockTransferID"].ToString()),
                                        StocktakeLocation = reader["fldStockTakeLocationDescription"].ToString(),
                                        PalletID = Converters.ConvertToDecimal(reader["PalletID"].ToString()),
                                        TransactionID = Converters.ConvertToDecimal(reader["fldTransactionID"].ToString()),
                                        StockTransferDate = Convert.ToDateTime(reader["StockTransferDate"]),
                                        ProductCode = reader["fldProductCode"].ToString(),
                                        ProductDescription = reader["fldProductDescription"].ToString(),
                                        StockTransferQuantity = Converters.ConvertToInteger(reader["Qty"].ToString()),
                                        StockTransferWeight = Converters.ConvertToDecimal(reader["Weight"].ToString()),
                                        GroupingID = new Guid(reader["GroupingID"].ToString())
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                // The totals cover only incomplete rows, so completed rows of the same group add
                // nothing to intQty, decWgt or intCarton.
                foreach (StockTransfer stTransfer in lstStockTransfers)
                {
                    intQty += stTransfer.StockTransferQuantity;
                    decWgt += stTransfer.StockTransferWeight;
                }

                intCarton = lstStockTransfers.Count;
                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Reports, on its own connection, whether the transaction already has a transfer of the
        /// given type dated today. When the customer customization equals one of three specific
        /// values, or AllowMultipleStockTransfers is on, it returns false at once without querying,
        /// so duplicate detection is off for those settings.
        /// </summary>
        public static Boolean CheckScanned(string strConnection, long lngTransactionID, string strStockTransferType)
        {
            Boolean blnCheckedScanned = false;
            // The string comparisons are ordinal and case-sensitive, so a customization value that
            // differs only in letter case does not skip the query.
            if (AppSettings.Instance.DefaultCustomerCustomization == "GALNETRA" || AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex" || AppSettings.Instance.AllowMultipleStockTransfers)
                return false;

            try
            {
                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // Today's window is built from the device clock (DateTime.Now) as the literal
                    // yyyy-MM-dd 00:00:00 to yyyy-MM-dd 23:59:59; the server's clock is not
                    // consulted. The type is compared with LIKE, so any % or _ in
                    // strStockTransferType acts as a pattern.
                    String strSQL = "SELECT StockTransferID FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (fldTransactionID = @fldTransactionID) AND (StockTransferType LIKE @StockTransferType)";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;

                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            try
                            {
                                // Only the existence of a row matters. HasRows is read without
                                // calling Read, so one match and many matches both give true.
                                blnCheckedScanned = reader.HasRows;
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }

                    connection.Close();
                }

                return blnCheckedScanned;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Performs the same duplicate check on the caller's open connection, including the early
        /// false for the listed customizations and AllowMultipleStockTransfers.
        /// </summary>
        public static Boolean CheckScanned(SqlConnection scConnection, long lngTransactionID, string strStockTransferType)
        {
            Boolean blnCheckedScanned = false;
            if (AppSettings.Instance.DefaultCustomerCustomization == "GALNETRA" || AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex" || AppSettings.Instance.AllowMultipleStockTransfers)
                return false;

            try
            {
                // BETWEEN is inclusive and the upper bound has no fraction of a second, so a row
                // stamped later within the day's final second falls outside the window.
                String strSQL = "SELECT StockTransferID FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (fldTransactionID = @fldTransactionID) AND (StockTransferType LIKE @StockTransferType)";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            blnCheckedScanned = reader.HasRows;
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return blnCheckedScanned;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Pallet form of CheckScanned: true when a transfer of the given type for this pallet ID
        /// is dated today by the device clock. The same customization and
        /// AllowMultipleStockTransfers bypass returns false without a query.
        /// </summary>
        public static Boolean CheckPalletScanned(SqlConnection scConnection, long lngPalletID, string strStockTransferType)
        {
            Boolean blnCheckedScanned = false;
            if (AppSettings.Instance.DefaultCustomerCustomization == "GALNETRA" || AppSettings.Instance.DefaultCustomerCustomization == "Melrelin" || AppSettings.Instance.DefaultCustomerCustomization == "CyreBex" || AppSettings.Instance.AllowMultipleStockTransfers)
                return false;

            try
            {
                String strSQL = "SELECT [StockTransferID] FROM [StockTransfer] WHERE (CONVERT(DATETIME, [StockTransferDate], 102) BETWEEN CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND ([PalletID] = @PalletID) AND ([StockTransferType] LIKE @StockTransferType)";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    // The pallet ID is bound as BigInt, while Insert binds PalletID as Decimal;
                    // SQL Server compares the two numerically.
                    command.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            // Only whether a row exists is checked; the StockTransferID values
                            // themselves are never read.
                            blnCheckedScanned = reader.HasRows;
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return blnCheckedScanned;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Writes one transfer row on its own connection through the InsertStockTransfer statement
        /// held in the application's resources and returns ExecuteNonQuery's affected-row count. It
        /// always inserts with StockTransferComplete false. The operator code is read from
        /// AppSettings.Instance.Operator, so Operator must not be null when this is called.
        /// </summary>
        public static int Insert(string strConnection, DateTime dteStockTransferDate, decimal decTransactionID, decimal decStocktakeLocationID, decimal decPalletID, string strStockTransfertype, Guid guidGroupingID, string strPO = "")
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    // The SQL text is looked up under the key InsertStockTransfer in
                    // Application.Current.Resources, so a Xamarin.Forms Application must be
                    // current and hold that key. Every parameter that statement references has to
                    // be added below, or execution fails.
                    using (SqlCommand command = new SqlCommand(Application.Current.Resources["InsertStockTransfer"].ToString(), connection))
                    {
                        // A new StockTransferID is generated on every call, so two calls with the
                        // same arguments insert two rows; repeats are only caught if the caller
                        // checks with CheckScanned or CheckPalletScanned first.
                        command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                        command.Parameters.Add("@StockTransferDate", SqlDbType.DateTime).Value = dteStockTransferDate;
                        command.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = decTransactionID;
                        command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.Decimal).Value = decStocktakeLocationID;
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransfertype;
                        command.Parameters.Add("@PalletID", SqlDbType.Decimal).Value = decPalletID;
                        command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                        command.Parameters.Add("@fldOperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                        command.Parameters.Add("@StockTransferComplete", SqlDbType.Bit).Value = false;
                        // Unlike the connection overload, no note, from-location, TransferID or
                        // sales-order parameters are added; strPO is the only optional value.
                        command.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPO;

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Inserts one row on the caller's open connection with the full set of fields: note,
        /// from-location, TransferID, sales and purchase order numbers and the completion flag. It
        /// returns the affected-row count of the resource-defined statement and generates a fresh
        /// StockTransferID each time.
        /// </summary>
        public static int Insert(SqlConnection scConnection, DateTime dteStockTransferDate, decimal decTransactionID, decimal decStocktakeLocationID, decimal decPalletID, string strStockTransfertype, Guid guidGroupingID, PalletLocation plFromPalletLocation, Guid guidTransferID, string strNote = "", string strSalesOrderNo = "", bool blnComplete = false, string strPO = "")
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlCommand command = new SqlCommand(Application.Current.Resources["InsertStockTransfer"].ToString(), scConnection))
                {
                    command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                    command.Parameters.Add("@StockTransferDate", SqlDbType.DateTime).Value = dteStockTransferDate;
                    command.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = decTransactionID;
                    command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.Decimal).Value = decStocktakeLocationID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransfertype;
                    command.Parameters.Add("@PalletID", SqlDbType.Decimal).Value = decPalletID;
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = guidGroupingID;
                    command.Parameters.Add("@fldOperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    command.Parameters.Add("@StockTransferComplete", SqlDbType.Bit).Value = blnComplete;
                    command.Parameters.Add("@StockTransferNote", SqlDbType.NVarChar).Value = strNote;
                    // A null plFromPalletLocation is stored as SQL NULL through DBNull.Value;
                    // otherwise its PalletLocationID is written as a BigInt.
                    if(plFromPalletLocation == null)
                        command.Parameters.Add("@FromPalletLocationID", SqlDbType.BigInt).Value = DBNull.Value;
                    else
                        command.Parameters.Add("@FromPalletLocationID", SqlDbType.BigInt).Value = plFromPalletLocation.PalletLocationID;
                    // guidTransferID is always bound as a GUID value, never as DBNull.
                    command.Parameters.Add("@TransferID", SqlDbType.UniqueIdentifier).Value = guidTransferID;
                    command.Parameters.Add("@SalesOrderNo", SqlDbType.NVarChar).Value = strSalesOrderNo;
                    command.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPO;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Builds the StockTransfer object first, inserts it with the same resource statement and
        /// parameter set as the connection Insert, and returns that object when at least one row
        /// was affected. Quantity, product code and description come from the barcode entity.
        /// Weight, location description and Processed are not set on the returned object.
        /// </summary>
        public static StockTransfer InsertReturn(SqlConnection scConnection, DateTime dteStockTransferDate, decimal decTransactionID, decimal decStocktakeLocationID, decimal decPalletID, string strStockTransfertype, Guid guidGroupingID, PalletLocation plFromPalletLocation, Guid guidTransferID, ProductBarcodeEntity pbeBarcode, string strNote = "", string strSalesOrderNo = "", bool blnComplete = false, string strPO = "")
        {
            try
            {
                Int32 intRowsAffected = 0;

                // StockTransferID is generated here and reused for the insert, so the returned
                // object's ID matches the stored row. ProductQty is narrowed with an explicit int
                // cast.
                StockTransfer stReturn = new StockTransfer()
                {
                    StockTransferID = Guid.NewGuid(),
                    StockTransferDate = dteStockTransferDate,
                    TransactionID = decTransactionID,
                    StocktakeLocationID = decStocktakeLocationID,
                    StockTransferType = strStockTransfertype,
                    PalletID = decPalletID,
                    GroupingID = guidGroupingID,
                    StockTransferBatchNote = strNote,
                    TransferID = guidTransferID,
                    SalesOrderNo = strSalesOrderNo,
                    PurchaseOrderNo = strPO,
                    StockTransferQuantity = (int)pbeBarcode.ProductQty,
                    ProductCode = pbeBarcode.ProductCode,
                    ProductDescription = pbeBarcode.ProductDescription
                };

                // FromPalletLocationID is set only when a from-location is given; otherwise the
                // property keeps its default, and the insert below binds DBNull instead of that
                // default.
                if (plFromPalletLocation != null)
                    stReturn.FromPalletLocationID = plFromPalletLocation.PalletLocationID;

                using (SqlCommand command = new SqlCommand(Application.Current.Resources["InsertStockTransfer"].ToString(), scConnection))
                {
                    command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = stReturn.StockTransferID;
                    command.Parameters.Add("@StockTransferDate", SqlDbType.DateTime).Value = stReturn.StockTransferDate;
                    command.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value = stReturn.TransactionID;
                    command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.Decimal).Value = stReturn.StocktakeLocationID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = stReturn.StockTransferType;
                    command.Parameters.Add("@PalletID", SqlDbType.Decimal).Value = stReturn.PalletID;
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = stReturn.GroupingID;
                    command.Parameters.Add("@fldOperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                    // blnComplete goes straight to the parameter and is not stored on the returned
                    // object.
                    command.Parameters.Add("@StockTransferComplete", SqlDbType.Bit).Value = blnComplete;
                    command.Parameters.Add("@StockTransferNote", SqlDbType.NVarChar).Value = stReturn.StockTransferBatchNote;
                    if (plFromPalletLocation == null)
                        command.Parameters.Add("@FromPalletLocationID", SqlDbType.BigInt).Value = DBNull.Value;
                    else
                        command.Parameters.Add("@FromPalletLocationID", SqlDbType.BigInt).Value = stReturn.FromPalletLocationID;
                    command.Parameters.Add("@TransferID", SqlDbType.UniqueIdentifier).Value = stReturn.TransferID;
                    command.Parameters.Add("@SalesOrderNo", SqlDbType.NVarChar).Value = stReturn.SalesOrderNo;
                    command.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = stReturn.PurchaseOrderNo;

                    intRowsAffected = command.ExecuteNonQuery();
                }

                // Zero affected rows fall through to the final return null, so callers must check
                // for null. Exceptions are rethrown and never turned into null.
                if (intRowsAffected > 0)
                    return stReturn;
            }
            catch (Exception error)
            {
                throw error;

            }
            return null;
        }

        /// <summary>
        /// Lists, on its own connection, one summary per GroupingID for the chosen direction whose
        /// latest transfer falls on dteDate, ordered by that latest time ascending. Each summary
        /// carries only the group's latest StockTransferDate and its GroupingID; every other
        /// property stays at its default.
        /// </summary>
        public static List<StockTransfer> GetStockTransferDate(string strConnection, DateTime dteDate, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // Grouping by GroupingID and StockTransferType lets HAVING test the type
                    // without aggregating it. A group is kept only if its MAX date lies on the
                    // day, and all rows with a NULL GroupingID form one group. Example: a group
                    // scanned on the previous day and again today is listed for today only,
                    // because its maximum is today.
                    String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID" +
                                     " FROM StockTransfer" +
                                     " GROUP BY GroupingID,StockTransferType" +
                                      " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) ORDER BY Dispatch";

                    using (SqlCommand command = new SqlCommand(strSql, connection))
                    {
                        if (blnStockTransferType)
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                        }
                        else
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                        }

                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Dispatch is the group's latest StockTransferDate; the
                                        // alias is used for RECEIVED listings as well.
                                        StockTransfer stockTransfer = new StockTransfer()
                                        {
                                            StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                            GroupingID = new Guid(reader["GroupingID"].ToString())
                                        };
                                        lstStockTransfers.Add(stockTransfer);
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }

                    connection.Close();
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Builds the same daily group summary on the caller's open connection; the connection
        /// stays open afterwards.
        /// </summary>
        public static List<StockTransfer> GetStockTransferDate(SqlConnection scConnection, DateTime dteDate, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Only the calendar date of dteDate is used; the yyyy-MM-dd format discards its
                // time of day.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString())
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Range version: a group is kept when its latest transfer lies between the start of
        /// dteStartDate and 23:59:59 of dteEndDate. A group whose latest scan is after dteEndDate
        /// is dropped even if earlier scans fall inside the range. A start after the end matches
        /// nothing and gives an empty list.
        /// </summary>
        public static List<StockTransfer> GetStockTransferDate(SqlConnection scConnection, DateTime dteStartDate, DateTime dteEndDate, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Example: a Monday start and a Wednesday end of one week cover Monday 00:00:00
                // through Wednesday 23:59:59; only the date parts of both arguments are used.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteStartDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteEndDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString())
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Daily summary of incomplete groups, with their batch note. StockTransferComplete and
        /// StockTransferBatchNote are added to GROUP BY so HAVING can filter on one and SELECT can
        /// return the other. As a result, one GroupingID yields several summaries when its rows
        /// differ in note, and only those with flag 0 remain.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransferDateByDate(SqlConnection scConnection, DateTime dteDate, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Example: a group whose incomplete rows carry notes A and B returns two summaries
                // with the same GroupingID, one per note, each with its own latest date.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) AND StockTransferComplete = 0 ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // StockTransferBatchNote is read through ToString, so a group
                                    // whose note is NULL returns an empty note rather than null.
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Range form of the incomplete summary. A group is kept when its latest incomplete scan
        /// lies between the start of dteStartDate and the end of dteEndDate, and is split by note
        /// as in the daily form.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransferDateByDate(SqlConnection scConnection, DateTime dteStartDate, DateTime dteEndDate, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // MAX is taken per group, note and flag combination, so an incomplete subgroup is
                // dated by its own latest row, not by later completed rows of the same GroupingID.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteStartDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteEndDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) AND StockTransferComplete = 0 ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Range version limited to destination locations. Adding fldStockTakeLocationID to GROUP
        /// BY lets HAVING filter on it, but a group scanned into several locations now yields one
        /// summary per location. The location IDs are written into the SQL text as a
        /// comma-separated list.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransferDateByDate(SqlConnection scConnection, DateTime dteStartDate, DateTime dteEndDate, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Example: locations 3 and 7 produce fldStockTakeLocationID IN (3,7); each
                // StockTakeLocationID is formatted with its ToString.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteStartDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteEndDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") AND StockTransferComplete = 0 ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    // A GroupingID can repeat in this list, once per location and
                                    // note, so callers that key on GroupingID see duplicates.
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Mirror of the incomplete location and range query with StockTransferComplete = 1, so it
        /// lists groups marked done by Complete. A group with both completed and open rows appears
        /// here and in the incomplete listing, once for each flag.
        /// </summary>
        public static List<StockTransfer> GetCompleteStockTransferDateByDate(SqlConnection scConnection, DateTime dteStartDate, DateTime dteEndDate, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // The location IN list and the range are formatted into the SQL text, while the
                // type is still bound as @StockTransferType.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteStartDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteEndDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") AND StockTransferComplete = 1 ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Same location and range filter with no completion condition. Because the flag is still
        /// part of GROUP BY, a group containing both completed and open rows yields two summaries,
        /// each with its own latest date.
        /// </summary>
        public static List<StockTransfer> GetStockTransferDateByDate(SqlConnection scConnection, DateTime dteStartDate, DateTime dteEndDate, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (MAX(StockTransferDate) BETWEEN CONVERT(DATETIME, '" + dteStartDate.ToString("yyyy-MM-dd") + " 00:00:00', 102) AND CONVERT(DATETIME, '" + dteEndDate.ToString("yyyy-MM-dd") + " 23:59:59', 102)) AND (StockTransferType LIKE @StockTransferType) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Finds incomplete groups of one direction whose batch note contains strSearch, with no
        /// date limit. The text is wrapped in %, so ABC becomes %ABC% and matches a note such as
        /// X-ABC-1. Any % or _ the user types also acts as a wildcard. Rows with a NULL note never
        /// match LIKE.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransferDateBySearch(SqlConnection scConnection, string strSearch, Boolean blnStockTransferType)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote" +
                                  " HAVING (StockTransferType LIKE @StockTransferType) AND StockTransferComplete = 0 AND (StockTransferBatchNote LIKE @Search) ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    // The pattern is bound as a parameter, so quote characters in strSearch are
                    // matched as text and cannot change the statement.
                    command.Parameters.Add("@Search", SqlDbType.NVarChar).Value = "%" + strSearch + "%";

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Applies the same note search to incomplete groups, also restricted to destination
        /// locations. As with the location range query, one GroupingID is split into one summary
        /// per location.
        /// </summary>
        public static List<StockTransfer> GetIncompleteStockTransferDateBySearch(SqlConnection scConnection, string strSearch, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // HAVING can test fldStockTakeLocationID only because it is listed in GROUP BY;
                // removing it from the grouping would make the statement invalid.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (StockTransferType LIKE @StockTransferType) AND StockTransferComplete = 0 AND (StockTransferBatchNote LIKE @Search) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@Search", SqlDbType.NVarChar).Value = "%" + strSearch + "%";

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Searches completed groups (StockTransferComplete = 1) by note within the given
        /// locations. Groups finished through Complete, CompleteByPO or a note match appear here.
        /// </summary>
        public static List<StockTransfer> GetCompleteStockTransferDateBySearch(SqlConnection scConnection, string strSearch, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // The note pattern and type are parameters, while the location list is joined into
                // the SQL text in the same way as in the range queries.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (StockTransferType LIKE @StockTransferType) AND StockTransferComplete = 1 AND (StockTransferBatchNote LIKE @Search) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@Search", SqlDbType.NVarChar).Value = "%" + strSearch + "%";

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Searches by note within locations regardless of completion, still split by flag, note
        /// and location through GROUP BY.
        /// </summary>
        public static List<StockTransfer> GetStockTransferDateBySearch(SqlConnection scConnection, string strSearch, Boolean blnStockTransferType, List<StocktakeLocation> lstLocations)
        {
            try
            {
                List<StockTransfer> lstStockTransfers = new List<StockTransfer>();

                // Without a completion condition, the same group can appear twice when it holds
                // both completed and open rows.
                String strSql = "SELECT MAX(StockTransferDate) AS Dispatch, ISNULL(GroupingID, cast(cast(0 as binary) as uniqueidentifier)) AS GroupingID, StockTransferBatchNote" +
                                 " FROM StockTransfer" +
                                 " GROUP BY GroupingID,StockTransferType, StockTransferComplete, StockTransferBatchNote, fldStockTakeLocationID" +
                                  " HAVING (StockTransferType LIKE @StockTransferType) AND (StockTransferBatchNote LIKE @Search) AND fldStockTakeLocationID IN (" + string.Join(",", lstLocations.Select(p => p.StockTakeLocationID)) + ") ORDER BY Dispatch";

                using (SqlCommand command = new SqlCommand(strSql, scConnection))
                {
                    command.Parameters.Add("@Search", SqlDbType.NVarChar).Value = "%" + strSearch + "%";

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    StockTransfer stockTransfer = new StockTransfer()
                                    {
                                        StockTransferDate = Convert.ToDateTime(reader["Dispatch"]),
                                        GroupingID = new Guid(reader["GroupingID"].ToString()),
                                        StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                    };
                                    lstStockTransfers.Add(stockTransfer);
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return lstStockTransfers;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        public static int SetStockTransferGroupProcessed(string strConnection, Guid guidGrouping, Boolean blnIsProccessed)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    string strSQL = "UPDATE [StockTransfer] SET [Processed] = @Processed WHERE GroupingID=@GroupingID;";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = guidGrouping;
                        command.Parameters.Add("@Processed", SqlDbType.Bit).Value = blnIsProccessed;

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Sets or clears Processed on a single row by StockTransferID; it returns 1 when the row
        /// exists and 0 otherwise.
        /// </summary>
        public static int SetStockTransferProcessed(string strConnection, Guid gStockTransferID, Boolean blnIsProccessed)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    string strSQL = "UPDATE [StockTransfer] SET [Processed] = @Processed WHERE StockTransferID = @StockTransferID;";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = gStockTransferID;
                        command.Parameters.Add("@Processed", SqlDbType.Bit).Value = blnIsProccessed;

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Gathers all ungrouped transfers of one direction dated dteStockTransferDate into one
        /// newly generated group and returns how many rows were assigned. Rows that already have a
        /// GroupingID are left alone. A later call for the same day and type therefore picks up
        /// only rows inserted ungrouped since, and gives them a different GUID.
        /// </summary>
        public static int UpdateGroupingID(string strConnection, DateTime dteStockTransferDate, Boolean blnStockTransferType)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // CONVERT(date, StockTransferDate) drops the time, so every row of the day
                    // matches the date-typed parameter whatever its clock time.
                    String strSQL = "UPDATE [StockTransfer] SET [GroupingID] = @NewGroupingID WHERE CONVERT(date, StockTransferDate) = @StockTransferDate AND GroupingID is null AND (StockTransferType Like @StockTransferType);";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        // Example: three ungrouped DISPATCH rows on the day all receive this one
                        // GUID and the method returns 3; calling again right away returns 0,
                        // because none are null any more.
                        command.Parameters.Add("@NewGroupingID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                        command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                        if (blnStockTransferType)
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                        }
                        else
                        {
                            command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                        }

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Runs the same grouping update on the caller's open connection, generating its own new
        /// GUID per call.
        /// </summary>
        public static int UpdateGroupingID(SqlConnection scConnection, DateTime dteStockTransferDate, Boolean blnStockTransferType)
        {
            try
            {
                Int32 intRowsAffected = 0;

                String strSQL = "UPDATE [StockTransfer] SET [GroupingID] = @NewGroupingID WHERE CONVERT(date, StockTransferDate) = @StockTransferDate AND GroupingID is null AND (StockTransferType Like @StockTransferType);";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@NewGroupingID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                    command.Parameters.Add("@StockTransferDate", SqlDbType.Date).Value = dteStockTransferDate.Date;

                    if (blnStockTransferType)
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "RECEIVED";
                    }
                    else
                    {
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = "DISPATCH";
                    }

                    intRowsAffected = command.ExecuteNonQuery();
                }

                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Overwrites the batch note on every row of a group, so the note-split summaries then show
        /// that group once per location and flag. A NULL GroupingID is never matched, and the count
        /// of rewritten rows is returned.
        /// </summary>
        public static int UpdateNote(SqlConnection scConnection, Guid gID, string strNote)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [StockTransferBatchNote] = @Note WHERE [GroupingID] = @GroupingID;", scConnection))
                {
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gID;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;

                    intRowsAffected = command.ExecuteNonQuery();
                }

                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Looks up, on its own connection, the pallet that holds the given serial (transaction ID)
        /// in PalletDetails. When the pallet ID found is above 0, it passes pallet and serial to
        /// DBSQLPalletDetail.DeletePalletDetailFull and then appends a note to the transaction. It
        /// returns nothing. The connection overload only returns the pallet ID and makes neither
        /// follow-up call.
        /// </summary>
        public static void CheckIfPallet(string strConnection, long lngSerialNo)
        {
            // -1 means no pallet was found. Only IDs greater than 0 trigger the follow-up calls,
            // so a stored 0 is treated the same as no pallet.
            long lngPallet = -1;
            try
            {
                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    string strSQL = "SELECT [fldPalletID] FROM [PalletDetails] WHERE fldTransactionID = @SerialNo;";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row read is used. The query has no ORDER BY, so
                                // if the serial is listed on several pallets the SQL does not fix
                                // which one is picked.
                                if (reader.HasRows && reader.Read())
                                {
                                    lngPallet = Converters.ConvertToLong(reader["fldPalletID"].ToString());
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }

                    connection.Close();
                }

                // The follow-up calls run after this method's own connection is closed and use
                // MyDeclaration.SQLConnectionString, not strConnection.
                if (lngPallet > 0)
                {
                    DBSQLPalletDetail.DeletePalletDetailFull(MyDeclaration.SQLConnectionString, lngPallet, lngSerialNo);
                    // The note text is R, the pallet ID and the device's current date in
                    // yyyy-MM-dd, separated by spaces; pallet 1234 gives R 1234 followed by a
                    // space and the date.
                    string strNew = "R " + lngPallet.ToString() + " " + DateTime.Now.ToString("yyyy-MM-dd");
                    DBSQLTransaction.AppendTransactionNote(MyDeclaration.SQLConnectionString, lngSerialNo, strNew);
                }
            }
            catch (Exception error)
            {
                throw error;

            }
        }

        /// <summary>
        /// Returns the pallet ID holding the serial, or -1 when PalletDetails has no row for it,
        /// using the caller's open connection; unlike the other overload it changes nothing.
        /// </summary>
        public static long CheckIfPallet(SqlConnection scConnection, long lngSerialNo)
        {
            long lngPallet = -1;
            try
            {
                string strSQL = "SELECT [fldPalletID] FROM [PalletDetails] WHERE fldTransactionID = @SerialNo;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows && reader.Read())
                            {
                                lngPallet = Converters.ConvertToLong(reader["fldPalletID"].ToString());
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }
            }
            catch (Exception error)
            {
                throw error;

            }

            // The return follows the catch, so the found pallet ID or the initial -1 is returned
            // only when no exception was raised.
            return lngPallet;
        }

        /// <summary>
        /// Moves every transaction on a pallet in one server-side batch and returns
        /// ExecuteNonQuery's affected-row count. The batch first counts today's StockTransfer rows
        /// for the pallet and type. Only when there are none does it set each transaction's state,
        /// insert one StockTransfer row per transaction and update or create TransactionAdditional
        /// location records. Here the location written to TransactionAdditional is the stocktake
        /// location ID, and the Pallet table is not updated.
        /// </summary>
        public static int TransferPallet(string strConnection, long lngPalletID, String strStockTransferType, long lngStocktakeLocationID, long lngTransactionStateID, Guid gGroupingID)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    // Inside the IF the order is: state update, StockTransfer inserts, updates for
                    // transactions already in TransactionAdditional (the previous location takes
                    // the old current one), then inserts for the rest with previous and current
                    // both set to the new location. Example: a pallet of 3 transactions, 2 already
                    // recorded, gets 3 StockTransfer rows, 2 updated records and 1 new record.
                    string strSQL = "DECLARE @ScannedCount AS int = 0; " +
                            "SELECT @ScannedCount = COUNT(StockTransferID) FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 00:00:00', 102) AND CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 23:59:59', 102)) AND(PalletID = @PalletID) AND(StockTransferType LIKE @StockTransferType); " +
                            "IF @ScannedCount = 0 BEGIN " +
                                  "UPDATE t SET [fldTransactionStateID] = @TransactionStateID FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "INSERT INTO [StockTransfer] ([StockTransferDate], [fldTransactionID], [fldStockTakeLocationID], [StockTransferType], [PalletID], [GroupingID]) SELECT GETDATE(), t.fldTransactionID, @fldStockTakeLocationID, @StockTransferType, @PalletID, @GroupingID FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "UPDATE ta SET ta.fldPreviousLocationID = ta.fldPalletLocationID, ta.fldPalletLocationID = @fldPalletLocationID, ta.ModifiedDateTime = @ModifiedDateTime, ta.fldOperatorCode = @OperatorCode FROM TransactionAdditional ta LEFT JOIN PalletDetails pd ON pd.fldTransactionID = ta.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) SELECT pd.fldTransactionID, @fldPalletLocationID, GETDATE(), @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created' FROM PalletDetails pd LEFT JOIN TransactionAdditional ta ON pd.fldTransactionID = ta.fldTransactionID WHERE pd.fldPalletID = @PalletID AND ta.fldTransactionID IS NULL; " +
                            "END";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        // The same @PalletID drives the duplicate count and every statement in the
                        // batch, so each change is limited to transactions listed in PalletDetails
                        // for this pallet.
                        command.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                        command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                        command.Parameters.Add("@TransactionStateID", SqlDbType.BigInt).Value = lngTransactionStateID;
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;
                        command.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                        command.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                        command.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                        // The duplicate check and the writes run in one batch on the server, so
                        // today's window follows the server clock (GETDATE()). The StockTransfer
                        // insert lists no StockTransferID, Complete or note columns.
                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Performs the same guarded pallet transfer on the caller's connection and also sets
        /// Pallet.fldPalletLocationID. The pallet location comes from its own argument,
        /// lngPalletLocationID, separate from the stocktake location recorded on StockTransfer, and
        /// is also written to TransactionAdditional. It returns whether the pallet was already
        /// recorded today for this type.
        /// </summary>
        public static Boolean TransferPallet(SqlConnection scConnection, long lngPalletID, String strStockTransferType, long lngStocktakeLocationID, long lngPalletLocationID, long lngTransactionStateID, Guid gGroupingID)
        {
            try
            {
                Boolean blnScanned = false;

                // The batch ends with SELECT 0 after doing the transfer and SELECT 1 when today's
                // count was not zero. The variable assignment, UPDATEs and INSERTs return no
                // result set, so ExecuteScalar reads exactly that value.
                string strSQL = "DECLARE @ScannedCount AS int = 0; " +
                            "SELECT @ScannedCount = COUNT(StockTransferID) FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 00:00:00', 102) AND CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 23:59:59', 102)) AND (PalletID = @PalletID) AND(StockTransferType LIKE @StockTransferType); " +
                            "IF @ScannedCount = 0 BEGIN " +
                                  "UPDATE [Pallet] SET [fldPalletLocationID] = @fldPalletLocationID WHERE [fldPalletID] = @PalletID; " +
                                  "UPDATE t SET [fldTransactionStateID] = @TransactionStateID FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "INSERT INTO [StockTransfer] ([StockTransferDate], [fldTransactionID], [fldStockTakeLocationID], [StockTransferType], [PalletID], [GroupingID]) SELECT GETDATE(), t.fldTransactionID, @fldStockTakeLocationID, @StockTransferType, @PalletID, @GroupingID FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "UPDATE ta SET ta.fldPreviousLocationID = ta.fldPalletLocationID, ta.fldPalletLocationID = @fldPalletLocationID, ta.ModifiedDateTime = @ModifiedDateTime, ta.fldOperatorCode = @OperatorCode FROM TransactionAdditional ta LEFT JOIN PalletDetails pd ON pd.fldTransactionID = ta.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                  "INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) SELECT pd.fldTransactionID, @fldPalletLocationID, GETDATE(), @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created' FROM PalletDetails pd LEFT JOIN TransactionAdditional ta ON pd.fldTransactionID = ta.fldTransactionID WHERE pd.fldPalletID = @PalletID AND ta.fldTransactionID IS NULL; " +
                                  "SELECT 0; " +
                            "END " +
                            "ELSE BEGIN " +
                                "SELECT 1; " +
                            "END;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                    command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                    command.Parameters.Add("@TransactionStateID", SqlDbType.BigInt).Value = lngTransactionStateID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;
                    command.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    command.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;
                    command.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                    // The scalar's text, 0 or 1, goes through ConvertToBoolean. The IF/ELSE always
                    // selects one value, so ExecuteScalar does not return null here.
                    blnScanned = Converters.ConvertToBoolean(command.ExecuteScalar().ToString());
                }

                return blnScanned;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Single-transaction counterpart of TransferPallet: the same server-clock duplicate check
        /// keyed on fldTransactionID, then a state update, one StockTransfer insert with PalletID
        /// 0, and the TransactionAdditional update or insert for that transaction. It returns the
        /// batch's affected-row count.
        /// </summary>
        public static int TransferCarton(string strConnection, long lngTransactionID, String strStockTransferType, long lngStocktakeLocationID, long lngTransactionStateID, Guid gGroupingID)
        {
            try
            {
                Int32 intRowsAffected = 0;
                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();

                    // If lngTransactionID matches no TRANSACTION row, each INSERT ... SELECT
                    // selects nothing, so no StockTransfer or TransactionAdditional row is written
                    // even though the IF branch runs.
                    string strSQL = "DECLARE @ScannedCount AS int = 0; " +
                            "SELECT @ScannedCount = COUNT(StockTransferID) FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 00:00:00', 102) AND CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 23:59:59', 102)) AND (fldTransactionID = @fldTransactionID) AND(StockTransferType LIKE @StockTransferType); " +
                            "IF @ScannedCount = 0 BEGIN " +
                                  "UPDATE t SET [fldTransactionStateID] = @TransactionStateID FROM [TRANSACTION] t WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "INSERT INTO [StockTransfer] ([StockTransferDate], [fldTransactionID], [fldStockTakeLocationID], [StockTransferType], [PalletID], [GroupingID]) SELECT GETDATE(), t.fldTransactionID, @fldStockTakeLocationID, @StockTransferType, 0, @GroupingID FROM [TRANSACTION] t WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "UPDATE ta SET ta.fldPreviousLocationID = ta.fldPalletLocationID, ta.fldPalletLocationID = @fldPalletLocationID, ta.ModifiedDateTime = @ModifiedDateTime, ta.fldOperatorCode = @OperatorCode FROM TransactionAdditional ta LEFT JOIN [TRANSACTION] t ON t.fldTransactionID = ta.fldTransactionID WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) SELECT t.fldTransactionID, @fldPalletLocationID, GETDATE(), @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created' FROM [TRANSACTION] t LEFT JOIN TransactionAdditional ta ON t.fldTransactionID = ta.fldTransactionID WHERE t.fldTransactionID = @fldTransactionID AND ta.fldTransactionID IS NULL; " +
                            "END";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                        command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                        command.Parameters.Add("@TransactionStateID", SqlDbType.BigInt).Value = lngTransactionStateID;
                        command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;
                        command.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                        // Both @fldStockTakeLocationID and @fldPalletLocationID receive
                        // lngStocktakeLocationID, so the carton's TransactionAdditional location
                        // equals the transfer's destination.
                        command.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                        command.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Performs the same guarded carton transfer on the caller's connection and returns the
        /// converted result. The batch selects 1 when a transfer of this type already exists today
        /// and nothing was written, and 0 after writing.
        /// </summary>
        public static Boolean TransferCarton(SqlConnection scConnection, long lngTransactionID, String strStockTransferType, long lngStocktakeLocationID, long lngTransactionStateID, Guid gGroupingID)
        {
            try
            {
                Boolean blnScanned = false;

                // Unlike the Boolean TransferPallet, this takes no separate pallet-location
                // argument and touches no Pallet row; the destination location also serves as the
                // TransactionAdditional location.
                string strSQL = "DECLARE @ScannedCount AS int = 0; " +
                            "SELECT @ScannedCount = COUNT(StockTransferID) FROM StockTransfer WHERE (StockTransferDate BETWEEN CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 00:00:00', 102) AND CONVERT(DATETIME, CONVERT(VARCHAR, GETDATE(), 102) + ' 23:59:59', 102)) AND (fldTransactionID = @fldTransactionID) AND(StockTransferType LIKE @StockTransferType); " +
                            "IF @ScannedCount = 0 BEGIN " +
                                  "UPDATE t SET [fldTransactionStateID] = @TransactionStateID FROM [TRANSACTION] t WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "INSERT INTO [StockTransfer] ([StockTransferDate], [fldTransactionID], [fldStockTakeLocationID], [StockTransferType], [PalletID], [GroupingID]) SELECT GETDATE(), t.fldTransactionID, @fldStockTakeLocationID, @StockTransferType, 0, @GroupingID FROM [TRANSACTION] t WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "UPDATE ta SET ta.fldPreviousLocationID = ta.fldPalletLocationID, ta.fldPalletLocationID = @fldPalletLocationID, ta.ModifiedDateTime = @ModifiedDateTime, ta.fldOperatorCode = @OperatorCode FROM TransactionAdditional ta LEFT JOIN [TRANSACTION] t ON t.fldTransactionID = ta.fldTransactionID WHERE t.fldTransactionID = @fldTransactionID; " +
                                  "INSERT INTO TransactionAdditional(fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime, fldPreviousLocationID, fldOperatorCode, TransactionAdditionalStatus) SELECT t.fldTransactionID, @fldPalletLocationID, GETDATE(), @ModifiedDateTime, @fldPalletLocationID, @OperatorCode, 'Created' FROM [TRANSACTION] t LEFT JOIN TransactionAdditional ta ON t.fldTransactionID = ta.fldTransactionID WHERE t.fldTransactionID = @fldTransactionID AND ta.fldTransactionID IS NULL; " +
                                  "SELECT 0; " +
                            "END " +
                            "ELSE BEGIN " +
                                "SELECT 1; " +
                            "END;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                    command.Parameters.Add("@fldStockTakeLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                    command.Parameters.Add("@TransactionStateID", SqlDbType.BigInt).Value = lngTransactionStateID;
                    command.Parameters.Add("@StockTransferType", SqlDbType.NVarChar).Value = strStockTransferType;
                    command.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    command.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngStocktakeLocationID;
                    command.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;

                    blnScanned = Converters.ConvertToBoolean(command.ExecuteScalar().ToString());
                }

                return blnScanned;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// On its own connection, sets every transaction on a pallet to the first TRANSACTIONSTATE
        /// described exactly as Stock and clears fldTransactionSold, then deletes their
        /// SubOperation rows. If no state has that description, the subquery yields NULL and the
        /// state column is set to NULL.
        /// </summary>
        public static int DeleteSubOpByPallet(string strConnection, long lngPalletID)
        {
            try
            {
                Int32 intRowsAffected = 0;

                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    // The count returned adds up both statements: a pallet of 4 transactions with
                    // 3 sub-operation rows returns 7. The state lookup uses exact equality with
                    // Stock, whereas the UnSell methods use LIKE with wildcards.
                    string strSQL = "UPDATE t SET [fldTransactionStateID] = (SELECT TOP(1)[fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] = 'Stock'), [fldTransactionSold] = 0 FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                "DELETE so FROM [SubOperation] so INNER JOIN PalletDetails pd ON so.fldSubOperationTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID;";
                    using (SqlCommand command = new SqlCommand(strSQL, connection))
                    {
                        command.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                        intRowsAffected = command.ExecuteNonQuery();
                    }

                    connection.Close();
                }
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Performs the same state reset and sub-operation delete on the caller's open connection,
        /// with the same combined row count.
        /// </summary>
        public static int DeleteSubOpByPallet(SqlConnection scConnection, long lngPalletID)
        {
            try
            {
                Int32 intRowsAffected = 0;
                
                string strSQL = "UPDATE t SET [fldTransactionStateID] = (SELECT TOP(1)[fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] = 'Stock'), [fldTransactionSold] = 0 FROM [TRANSACTION] t INNER JOIN PalletDetails pd ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID; " +
                                "DELETE so FROM [SubOperation] so INNER JOIN PalletDetails pd ON so.fldSubOperationTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                
                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        public static Boolean Complete(SqlConnection scConnection, List<string> lstIds)
        {
            try
            {
                Int32 intRowsAffected = 0;
                List<string> lstParameterNames = new List<string>();
                for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
                    lstParameterNames.Add("@ID" + intIndex);

                // The parameter names are built in the same loop order as the values bound below,
                // so index n in the list always pairs with @IDn.
                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [StockTransferComplete] = 1 WHERE [fldTransactionID] IN (" + string.Join(",", lstParameterNames) + ");", scConnection))
                {
                    for (int intIndex = 0; intIndex < lstIds.Count; intIndex++)
                        command.Parameters.Add("@ID" + intIndex, SqlDbType.NVarChar).Value = lstIds[intIndex];

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Marks every row of a group complete and returns true if any row changed. Afterwards the
        /// group leaves the incomplete listings, and GetLatestStockTransferGroupID no longer finds
        /// its rows.
        /// </summary>
        public static Boolean Complete(SqlConnection scConnection, Guid gGroupingID)
        {
            try
            {
                Int32 intRowsAffected = 0;
                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [StockTransferComplete] = 1 WHERE [GroupingID] = @GroupingID;", scConnection))
                {
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Performs the same group completion on its own connection. The inner finally closes the
        /// connection even when the update throws, before the outer catch rethrows.
        /// </summary>
        public static Boolean Complete(String strConnection, Guid gGroupingID)
        {
            try
            {
                string strSQL = "UPDATE [StockTransfer] SET [StockTransferComplete] = 1 WHERE [GroupingID] = @GroupingID;";
                int intRowsAffected = 0;
                using (SqlConnection connection = new SqlConnection(strConnection))
                {
                    connection.Open();
                    try
                    {
                        using (SqlCommand command = new SqlCommand(strSQL, connection))
                        {
                            command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;

                            intRowsAffected = command.ExecuteNonQuery();
                        }
                    }
                    finally
                    {
                        connection.Close();
                    }
                    
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Completes every row whose batch note equals strNote exactly, across all groups,
        /// directions and locations. Unlike the search queries, the note is not wrapped in
        /// wildcards, and a NULL note never matches.
        /// </summary>
        public static Boolean Complete(SqlConnection scConnection, string strNote)
        {
            try
            {
                Int32 intRowsAffected = 0;
                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [StockTransferComplete] = 1 WHERE [StockTransferBatchNote] = @Note;", scConnection))
                {
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Completes every row carrying the given purchase order number, regardless of group or
        /// direction, and returns true if any row changed. Run it before POCompleted, which clears
        /// the number this update matches on.
        /// </summary>
        public static Boolean CompleteByPO(SqlConnection scConnection, String strPO)
        {
            try
            {
                Int32 intRowsAffected = 0;
                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [StockTransferComplete] = 1 WHERE [PurchaseOrderNo] = @PurchaseOrderNo;", scConnection))
                {
                    command.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPO;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Leaves StockTransferComplete unchanged and clears PurchaseOrderNo on every row holding
        /// strPO, across all groups. GetOpenPOs then stops returning that order, and CompleteByPO
        /// can no longer find those rows by it. Returns true if any row was cleared.
        /// </summary>
        public static Boolean POCompleted(SqlConnection scConnection, String strPO)
        {
            try
            {
                Int32 intRowsAffected = 0;
                using (SqlCommand command = new SqlCommand("UPDATE [StockTransfer] SET [PurchaseOrderNo] = '' WHERE [PurchaseOrderNo] = @PurchaseOrderNo;", scConnection))
                {
                    command.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPO;

                    intRowsAffected = command.ExecuteNonQuery();
                }
                return intRowsAffected > 0;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Deletes a single transfer row by ID and returns 1, or 0 when no row has that ID. The
        /// transaction it referenced is not changed. UnSellTransferByID must run first if that
        /// transaction's sale fields should be reset, because that update reaches the transaction
        /// through this row.
        /// </summary>
        public static int DeleteStockTransfer(SqlConnection scConnection, Guid gID)
        {
            try
            {
                Int32 intRowsAffected = 0;

                string strSQL = "DELETE FROM [StockTransfer] WHERE StockTransferID = @StockTransferID;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = gID;

                    intRowsAffected = command.ExecuteNonQuery();
                }

                return intRowsAffected;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Finds the most recent incomplete row at the destination location whose note contains
        /// strNote. It returns a StockTransfer holding only that row's GroupingID and note, or null
        /// when nothing matches. The type is not filtered, so RECEIVED and DISPATCH rows compete on
        /// date alone.
        /// </summary>
        public static StockTransfer GetLatestStockTransferGroupID(SqlConnection scConnection, long lngToLocationID, string strNote)
        {
            try
            {
                StockTransfer stReturn = null;

                // TOP(1) with ORDER BY StockTransferDate DESC keeps only the newest match.
                // Example: an older row noted Load 5 and a newer row noted Load 5b, searched with
                // Load 5, return the Load 5b group.
                string strSQL = "SELECT TOP(1) st.[GroupingID], st.[StockTransferBatchNote] FROM [StockTransfer] st WHERE st.[StockTransferComplete] = 0 AND st.[fldStockTakeLocationID] = @ToLocationID AND st.[StockTransferBatchNote] LIKE @Note ORDER BY st.[StockTransferDate] DESC;";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@ToLocationID", SqlDbType.BigInt).Value = lngToLocationID;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = "%" + strNote + "%";
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows && reader.Read())
                            {
                                stReturn = new StockTransfer()
                                {
                                    GroupingID = new Guid(reader["GroupingID"].ToString()),
                                    StockTransferBatchNote = reader["StockTransferBatchNote"].ToString()
                                };
                            }   
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }

                return stReturn;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Returns the purchase order number of every row in the group that has one, one entry per
        /// row and in no guaranteed order. Five rows on order P1 yield P1 five times, so callers
        /// that want distinct orders must remove duplicates.
        /// </summary>
        public static List<string> GetOpenPOs(SqlConnection scConnection, Guid gGroupingID)
        {
            List<String> lstPOs = new List<string>();

            try
            {
                // ISNULL(..., '') <> '' leaves out rows whose purchase order number is NULL or
                // blank, including rows cleared by POCompleted.
                string strSQL = "SELECT [PurchaseOrderNo] FROM [StockTransfer] WHERE [GroupingID] = @GroupingID AND ISNULL([PurchaseOrderNo], '') <> '';";
                using (SqlCommand command = new SqlCommand(strSQL, scConnection))
                {
                    command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                while (reader.Read())
                                {
                                    lstPOs.Add(reader["PurchaseOrderNo"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }
            }
            catch (Exception error)
            {
                throw error;
            }

            return lstPOs;
        }

        /// <summary>
        /// Runs the same query on its own connection, always opened from
        /// MyDeclaration.SQLConnectionString. The inner finally closes that connection even if
        /// reading fails.
        /// </summary>
        public static List<string> GetOpenPOs(Guid gGroupingID)
        {
            try
            {
                List<String> lstPOs = new List<string>();
                string strSQL = "SELECT [PurchaseOrderNo] FROM [StockTransfer] WHERE [GroupingID] = @GroupingID AND ISNULL([PurchaseOrderNo], '') <> '';";
                using (SqlConnection connection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    connection.Open();
                    try
                    {
                        using (SqlCommand command = new SqlCommand(strSQL, connection))
                        {
                            command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                            using (SqlDataReader reader = command.ExecuteReader())
                            {
                                try
                                {
                                    if (reader.HasRows)
                                    {
                                        while (reader.Read())
                                        {
                                            lstPOs.Add(reader["PurchaseOrderNo"].ToString());
                                        }
                                    }
                                }
                                finally
                                {
                                    reader.Close();
                                }
                            }
                        }
                    }
                    finally
                    {
                        connection.Close();
                    }
                }

                return lstPOs;
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Resets every transaction referenced by the group's StockTransfer rows. The state becomes
        /// the first TRANSACTIONSTATE whose description contains stock, and the sold flag,
        /// customer, note, order ID and sub-operation are cleared. The StockTransfer rows
        /// themselves are unchanged. There is no try/catch here, so exceptions reach the caller
        /// directly.
        /// </summary>
        public static int UnSellTransferByGroup(SqlConnection scConnection, Guid gGroupingID)
        {
            int intRowsAffected = 0;
            // A transaction referenced by several rows of the group is still updated once, so the
            // count returned counts transactions, not transfer rows.
            using (SqlCommand command = new SqlCommand(@"UPDATE t SET 
                            t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), 
                            t.[fldTransactionSold] = 0, 
                            t.[fldTransactionCustomer] = '', 
                            t.[fldTrasnactionNote] = '', 
                            t.[fldTransactionOrderID] = NULL,
                            t.[fldTransactionSubOp] = 0
                            FROM [StockTransfer] st
                            INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = st.[fldTransactionID]
                            WHERE st.[GroupingID] = @GroupingID;", scConnection))
            {
                // LIKE with stock inside wildcards matches any description containing that text.
                // TOP (1) without ORDER BY leaves the choice to the server when several states
                // match.
                command.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID;
                intRowsAffected = command.ExecuteNonQuery();
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Resets the one transaction behind a single transfer row. It returns 0 when the
        /// StockTransferID does not exist, for example after DeleteStockTransfer has removed it.
        /// </summary>
        public static int UnSellTransferByID(SqlConnection scConnection, Guid gStockTransferID)
        {
            int intRowsAffected = 0;
            using (SqlCommand command = new SqlCommand(@"UPDATE t SET 
                            t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), 
                            t.[fldTransactionSold] = 0, 
                            t.[fldTransactionCustomer] = '', 
                            t.[fldTrasnactionNote] = '', 
                            t.[fldTransactionOrderID] = NULL,
                            t.[fldTransactionSubOp] = 0
                            FROM [StockTransfer] st
                            INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = st.[fldTransactionID]
                            WHERE st.[StockTransferID] = @StockTransferID;", scConnection))
            {
                command.Parameters.Add("@StockTransferID", SqlDbType.UniqueIdentifier).Value = gStockTransferID;
                intRowsAffected = command.ExecuteNonQuery();
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Resets the transaction with this serial only if it has at least one StockTransfer row,
        /// since the update reaches TRANSACTION through the join. A serial that was never
        /// transferred changes nothing and returns 0.
        /// </summary>
        public static int UnSellTransferBySerial(SqlConnection scConnection, long lngSerialNo)
        {
            int intRowsAffected = 0;
            using (SqlCommand command = new SqlCommand(@"UPDATE t SET 
                            t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), 
                            t.[fldTransactionSold] = 0, 
                            t.[fldTransactionCustomer] = '', 
                            t.[fldTrasnactionNote] = '', 
                            t.[fldTransactionOrderID] = NULL,
                            t.[fldTransactionSubOp] = 0
                            FROM [StockTransfer] st
                            INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = st.[fldTransactionID]
                            WHERE st.[fldTransactionID] = @SerialNo;", scConnection))
            {
                command.Parameters.Add("@SerialNo", SqlDbType.BigInt).Value = lngSerialNo;
                intRowsAffected = command.ExecuteNonQuery();
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Resets the transactions behind a list of transfer rows. The IDs are written into the SQL
        /// as quoted GUID text rather than as parameters: two IDs produce IN ('id1','id2'), each in
        /// Guid's hyphenated ToString form.
        /// </summary>
        public static int UnSellTransferByIDs(SqlConnection scConnection, List<Guid> lstStockTransferIDs)
        {
            int intRowsAffected = 0;
            using (SqlCommand command = new SqlCommand(@"UPDATE t SET 
                            t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), 
                            t.[fldTransactionSold] = 0, 
                            t.[fldTransactionCustomer] = '', 
                            t.[fldTrasnactionNote] = '', 
                            t.[fldTransactionOrderID] = NULL,
                            t.[fldTransactionSubOp] = 0
                            FROM [StockTransfer] st
                            INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = st.[fldTransactionID]
                            WHERE st.[StockTransferID] IN ('" + string.Join("','", lstStockTransferIDs) + "');", scConnection))
            {
                // No parameters are added here; everything the statement needs is already in its
                // text.
                intRowsAffected = command.ExecuteNonQuery();
            }
            return intRowsAffected;
        }
    }
}
