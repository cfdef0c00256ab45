/*
 * Keeps stock for products that are counted rather than tracked carton by carton. Each holding is
 * a TRANSACTION row whose StockQty, StockConsumed and JSON NonTraceableNote columns record what is
 * left, what was taken, and which orders, transfers, sub-operations or level changes took it.
 * Quantity operations (pick, transfer, sub-op, reduce) load matching rows through a
 * GetCartons-style query ordered by ascending transaction ID, then walk them taking stock from
 * each until the request is met. They change Carton objects in memory and only afterwards write
 * every touched row back through Carton.UpdateCarton. A second group works by weight: it inserts
 * one TRANSACTION plus one TransactionAdditional row per unit or per weight, and removes stock by
 * marking rows sold through AssignTransaction and UpdateTransaction. Overloads taking a
 * SqlTransaction run every command inside it, so the caller commits or rolls back the whole
 * operation; overloads without one run each statement on its own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Helpers
{
    /// <summary>
    /// All members apart from the nested types are static. Callers pass a connection that is
    /// already open, and opening, closing and committing are left to them. The one exception is the
    /// DecreaseStockByWeight overload that takes a connection string, which opens and closes its
    /// own connection.
    /// </summary>
    public class NonTraceable
    {
        #region Methods Receive

        /// <summary>
        /// Inserts one received carton by running the SQL text stored under the key
        /// ReceiveNonTraceableTransaction3 in the running Xamarin.Forms application's resource
        /// dictionary. The statement itself therefore lives outside this class, and any parameter
        /// it references has to be one of the names bound below. The command is not enlisted in any
        /// SqlTransaction. Its scalar result, converted to a long, is what the method returns.
        /// </summary>
        public static long ReceiveTransaction(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, Order oPurchaseOrder, long lngLocationID, DateTime dtExpiryDate, int intOffset, DateTime dtProductionDate, int intPieces, bool blnFresh, long lngTransactionStateID, long lngKillNoStartValue, long lngSizeID, long lngBatchInID, long lngBatchOutID, decimal decPrice)
        {
            // The -1 start value is always overwritten when the method returns normally, because
            // any exception raised by the command is rethrown instead of being turned into a
            // return value.
            long result = -1;
            try
            {
                // The SQL text is looked up through Application.Current on every call, so a
                // running Xamarin.Forms application whose resources hold this key is a
                // precondition of receiving.
                using (var command = new SqlCommand(global::Xamarin.Forms.Application.Current.Resources["ReceiveNonTraceableTransaction3"].ToString(), scConnection))
                {
                    command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value                = pbeBarcode.ProductCode;
                    command.Parameters.Add("@GradeCode", SqlDbType.NVarChar).Value                  = pbeBarcode.GradeCode;
                    command.Parameters.Add("@fldProductPackage", SqlDbType.NVarChar).Value          = pbeBarcode.ProductPackage;
                    command.Parameters.Add("@fldProductExport", SqlDbType.NVarChar).Value           = pbeBarcode.ProductExport;
                    // The carton flag, a weight of zero, an empty external serial and zero
                    // consumed stock are fixed for every receipt. StockQty is taken from the
                    // barcode's ProductQty while Pieces comes from intPieces, so the two figures
                    // can differ for one row.
                    command.Parameters.Add("@fldTransactionCarton", SqlDbType.Bit).Value            = true;
                    command.Parameters.Add("@fldProductEANBarcode", SqlDbType.NVarChar).Value       = pbeBarcode.ProductEANBarcode;
                    command.Parameters.Add("@fldSpecieCode", SqlDbType.Int).Value                   = pbeBarcode.ProductSpeciesCode;
                    command.Parameters.Add("@fldProductPrice", SqlDbType.Decimal).Value             = decPrice;
                    command.Parameters.Add("@fldSizeID", SqlDbType.BigInt).Value                    = lngSizeID;
                    command.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value        = lngTransactionStateID;
                    command.Parameters.Add("@KillNoStartValue", SqlDbType.BigInt).Value             = lngKillNoStartValue;
                    command.Parameters.Add("@ExpiryDate", SqlDbType.DateTime).Value                 = dtExpiryDate;
                    command.Parameters.Add("@ExpiryOffset", SqlDbType.Int).Value                    = intOffset;
                    command.Parameters.Add("@ProductionDate", SqlDbType.DateTime).Value             = dtProductionDate;
                    // The operator code and device name are read from AppSettings.Instance at call
                    // time rather than passed in, so AppSettings.Instance.Operator has to be set
                    // before a receipt runs.
                    command.Parameters.Add("@OperatorCode", SqlDbType.Int).Value                    = AppSettings.Instance.Operator.OperatorCode;
                    command.Parameters.Add("@Weight", SqlDbType.Money).Value                        = 0;
                    command.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value              = AppSettings.Instance.DeviceName;
                    command.Parameters.Add("@Pieces", SqlDbType.Int).Value                          = intPieces;
                    command.Parameters.Add("@Fresh", SqlDbType.Bit).Value                           = blnFresh;
                    // The supplier text places the order number in brackets after the supplier
                    // name; for a supplier name S and order number 42 the value sent is S(42).
                    command.Parameters.Add("@Supplier", SqlDbType.NVarChar).Value                   = oPurchaseOrder.SupplierName + '(' + oPurchaseOrder.OrderNumber + ')';
                    command.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value          = lngLocationID;
                    command.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value             = "";
                    command.Parameters.Add("@StockQty", SqlDbType.Decimal).Value                    = pbeBarcode.ProductQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value               = 0;
                    command.Parameters.Add("@BatchInID", SqlDbType.BigInt).Value                    = lngBatchInID;
                    command.Parameters.Add("@BatchOutID", SqlDbType.BigInt).Value                   = lngBatchOutID;
                    // The scalar returned by the stored statement goes through ToString and then
                    // Converters.ConvertToLong, and that long is the method's result.
                    result = Converters.ConvertToLong(command.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return result;
        }
        #endregion

        #region Methods Select

        /// <summary>
        /// Loads the open holdings of one product at one pallet location: rows not marked sold
        /// whose effective stock is above zero. Effective stock is StockQty, or
        /// fldTransactionPieces when StockQty is NULL. Ascending fldTransactionID order makes every
        /// allocation loop in this class take from the lowest-numbered rows first. The inner join
        /// means a row without a TransactionAdditional entry is never returned. When nothing
        /// matches, the result is an empty list, never null.
        /// </summary>
        public static List<Carton> GetCartons(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;
            
            // StockConsumed is defaulted to 0 and StockQty falls back to the piece count, so rows
            // holding NULL in those columns still give numbers to the Carton constructor. Such
            // rows arise, for example, when CheckTableColumns adds the nullable columns to a table
            // that already has data.
            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID AND (ISNULL([StockQty], [fldTransactionPieces]) > 0) ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value        = pbeBarcode.ProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value     = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                // Each row is mapped by the Carton(SqlDataReader) constructor,
                                // which also deserializes the JSON note. A note that is not valid
                                // JSON throws out of this loop, and the finally block still closes
                                // the reader.
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Same query and ordering as the barcode overload, keyed by a bare product code.
        /// ReduceStock uses this form because it has only a code, not a barcode object.
        /// </summary>
        public static List<Carton> GetCartons(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            // The text is identical to the barcode overload's query, so any change to the filter
            // has to be repeated in every GetCartons variant to keep them returning the same rows.
            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID AND (ISNULL([StockQty], [fldTransactionPieces]) > 0) ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Asynchronous twin of the transactional barcode overload. SubOpAsync uses it when over
        /// sub-ops are not allowed.
        /// </summary>
        public static async Task<List<Carton>> GetCartonsAsync(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            string cmd = "SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID AND (ISNULL([StockQty], [fldTransactionPieces]) > 0) ORDER BY [TRANSACTION].fldTransactionID ASC; ";
            using (SqlCommand scCommand = new SqlCommand(cmd, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value      = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value   = lngLocationID;

                // Only opening the reader is awaited; the rows themselves are then pulled with the
                // synchronous Read call.
                using (var reader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Connection-only overload used by PickCarton and by the Transfer and SubOp overloads that
        /// take no SqlTransaction. The query runs outside any transaction, so it sees only
        /// committed data, or whatever the connection's isolation level allows.
        /// </summary>
        public static List<Carton> GetCartons(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID AND (ISNULL([StockQty], [fldTransactionPieces]) > 0) ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Variant used when over-operations are allowed. It drops both the unsold filter and the
        /// positive-stock filter, so every row of the product at the location comes back in ID
        /// order, including sold rows whose StockQty is 0. The allocation loops therefore always
        /// have a last row to charge an excess to, as long as the product ever had a row at that
        /// location.
        /// </summary>
        public static List<Carton> GetOverCartons(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            // Without the sold and stock filters, zero-stock rows reach the allocation loops.
            // There a row holding 0 falls into the else branch and absorbs the whole quantity
            // still unmet, so an over-operation can consume from an already empty row with a lower
            // ID before rows that still hold stock.
            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Transactional form of GetOverCartons, used by the transactional Transfer and SubOp
        /// overloads so the read sees rows already changed inside the same transaction.
        /// </summary>
        public static List<Carton> GetOverCartons(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Asynchronous twin of the transactional GetOverCartons, used by SubOpAsync. Only
        /// ExecuteReaderAsync is awaited; rows are read synchronously.
        /// </summary>
        public static async Task<List<Carton>> GetOverCartonsAsync(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            string cmd = "SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC; ";
            using (SqlCommand scCommand = new SqlCommand(cmd, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (var reader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Finds every row of the product, at any location and sold or not, whose JSON note text
        /// contains "OrderID": followed by the order number. That is how Newtonsoft.Json writes a
        /// CartonNote.Order entry with default settings. The match is on text only, so ClearPick
        /// takes each carton's quantity for the order from GetOrderQty. GetOrderQty returns 0 when
        /// the note has no entry with exactly that ID.
        /// </summary>
        public static List<Carton> GetPickedCartons(SqlConnection scConnection, string strProductCode, long lngOrderID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [NonTraceableNote] LIKE @OrderID ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value    = strProductCode;
                // For order 57 the pattern is %"OrderID":57%, which matches the serialized
                // fragment {"OrderID":57,"OrderQty":3} wherever it sits inside the note.
                command.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value        = "%\"OrderID\":" + lngOrderID.ToString() + "%";

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Returns the product's rows at the location whose note text contains SubOpID. With
        /// default Newtonsoft.Json naming that text appears only inside entries of the
        /// SubOperations list, so a row qualifies when its note holds at least one sub-operation.
        /// The ordering matches GetCartons, which lets ClearSubOp release sub-op stock from the
        /// lowest-numbered rows first.
        /// </summary>
        public static List<Carton> GetSubOpCartons(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            // Unlike GetCartons, this query keeps sold and zero-stock rows. A row whose stock went
            // entirely into a sub-operation is marked sold by SubOp, yet it still carries the
            // entry that GetCurrentSubOp counts and ClearSubOp has to find.
            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [NonTraceableNote] LIKE @SubOpID AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value        = strProductCode;
                // The pattern is fixed and does not narrow the result to one sub-op ID, so it
                // covers every sub-operation recorded for the product at the location.
                command.Parameters.Add("@SubOpID", SqlDbType.NVarChar).Value            = "%SubOpID%";
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value     = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Transactional form used by ClearSubOp, so the rows it reads reflect changes made earlier
        /// in the same SqlTransaction.
        /// </summary>
        public static List<Carton> GetSubOpCartons(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID)
        {
            List<Carton> lstCartons = new List<Carton>();
            Carton oCarton;

            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [NonTraceableNote] LIKE @SubOpID AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC; ", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                command.Parameters.Add("@SubOpID", SqlDbType.NVarChar).Value = "%SubOpID%";
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                oCarton = new Carton(reader);
                                lstCartons.Add(oCarton);
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return lstCartons;
        }

        /// <summary>
        /// Collects the distinct sub-operation IDs across the given cartons in first-seen order.
        /// For cartons whose notes hold sub-ops 5, 7 and 5, 9 it returns 5, 7, 9; an empty carton
        /// list gives an empty list. Each carton's TransactionNote must be non-null, which the
        /// Carton(SqlDataReader) constructor guarantees.
        /// </summary>
        public static List<long> GetSubOpIDs(List<Carton> lstCartons)
        {
            List<long> lstResult = new List<long>();

            foreach (var oCarton in lstCartons)
            {
                foreach (var oSubOp in oCarton.TransactionNote.SubOperations)
                {
                    if(!lstResult.Contains(oSubOp.SubOpID))
                        lstResult.Add(oSubOp.SubOpID);
                }
            }
            return lstResult;
        }

        #endregion

        #region Methods Pick

        /// <summary>
        /// Picks pbeBarcode.ProductQty units of the product from the location for an SMS order.
        /// Units are taken from the lowest-ID rows first; each touched row's stock moves from
        /// StockQty to StockConsumed, and its note records the quantity against soOrder.OrderID.
        /// The in-memory order detail and order header counters are then raised. No SqlTransaction
        /// is used, so an exception partway through the write loop leaves the rows updated before
        /// it already saved.
        /// </summary>
        public static bool PickCarton(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, SMSOrder soOrder, SMSOrderDetail sodOrderDetail, long lngLocationID, bool blnOverPick = false)
        {
            bool blnResult = false;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            // If ProductQty carries a fraction, the cast drops it (2.9 becomes 2). intStockQtyReq
            // keeps this starting figure for the order totals while intStockQty counts down as
            // rows are used.
            int intStockQty = (int)pbeBarcode.ProductQty;
            var intStockQtyReq = intStockQty;
            int intStockLeft = 0;
            int intStockNeedToPick = 0;
            try
            {
                // Over-picking reads every row at the location, including sold and empty ones, so
                // the shortfall step after the loop has a row to charge even when nothing is left
                // in stock.
                if (blnOverPick)
                {
                    lstCartons = GetOverCartons(scConnection, pbeBarcode, lngLocationID);
                }
                else
                {
                    lstCartons = GetCartons(scConnection, pbeBarcode, lngLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    // intStockQty can only reach 0 through the else branch, which also zeroes
                    // intStockLeft, so leaving the loop here never carries an excess into the
                    // over-pick step.
                    if (intStockQty <= 0)
                        break;

                    // Example: a request of 7 against rows holding 3 and 5. The first row takes
                    // this branch and gives 3, leaving 4 to pick; for the second row 4 > 5 is
                    // false, so the else branch takes the remaining 4 and leaves that row with 1.
                    // A row whose StockQty is 0 or less also lands in the else branch and is
                    // charged the whole remaining quantity.
                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToPick = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToPick = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    // StockQty can drop below zero only for a row that held 0 or less. The clamp
                    // below resets it to 0, while StockConsumed keeps the full amount charged.
                    oCarton.StockQty -= intStockNeedToPick;
                    oCarton.StockConsumed += intStockNeedToPick;
                    // AddOrUpdateOrder merges with an existing entry for the same order ID, so
                    // repeated picks of one order from one row add up into a single entry. That
                    // single entry is what ClearPick later reverses.
                    oCarton.TransactionNote.AddOrUpdateOrder(soOrder.OrderID, intStockNeedToPick);
                    // A row emptied by the pick is marked sold, which removes it from GetCartons
                    // results and from the IsCartonSold check.
                    if(oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    lstCartonsToUpdate.Add(oCarton);
                }

                // intStockLeft is still positive only when every row was walked and the last one
                // could not cover what remained, that is, when the location held less than
                // requested. In over-pick mode the shortfall is booked as extra consumption on the
                // last row, without lowering its StockQty further. That row is the same object
                // already queued for update, so the extra is written below. Outside over-pick mode
                // the shortfall is charged to no row.
                if (blnOverPick && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        // Example: a request of 10 against rows of 3 and 5. The second row first
                        // gives its 5 and then absorbs the remaining 2 here, so its StockConsumed
                        // rises by 7 and its order entry ends at 7 after merging.
                        oCarton.StockConsumed += intStockLeft;
                        oCarton.TransactionNote.AddOrUpdateOrder(soOrder.OrderID, intStockLeft);
                    }
                }

                // Rows are written only after the whole allocation is worked out, each with its
                // own UPDATE outside any transaction. An error while computing therefore writes
                // nothing, but an error during this loop can leave only some rows saved.
                foreach (var oCarton in lstCartonsToUpdate)
                {
                    oCarton.UpdateCarton(scConnection);
                }

                // The order counters grow by the requested quantity, not by what the rows actually
                // covered, and the weight grows by the barcode's ProductWeight. Changed and
                // SetDescription are then called on the detail object after all counters are set.
                sodOrderDetail.OrderItemQuantity += intStockQtyReq;
                sodOrderDetail.OrderItemWeight += pbeBarcode.ProductWeight;
                sodOrderDetail.OrdersDetailCartonCount  += intStockQtyReq;
                sodOrderDetail.OrdersDetailCartonPicked += intStockQtyReq;
                soOrder.OrderCartonCount += intStockQtyReq;

                sodOrderDetail.Changed();
                sodOrderDetail.SetDescription();
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        #endregion

        #region Methods Misc

        /// <summary>
        /// Determines whether carton is sold.
        /// </summary>
        /// <param name="scConnection">The open database connection.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="pbeBarcode">The barcode containing details of the carton.</param>
        /// <returns></returns>
        public static bool IsCartonSold(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode)
        {
            // Starts at true and flips to false as soon as the query returns any row. The answer
            // is therefore true when the product has no unsold row with positive effective stock
            // anywhere. Location and TransactionAdditional play no part, and the check concerns
            // the product code as a whole, not a single carton.
            bool blnResult = true;

            string sql = "SELECT [fldTransactionID] FROM [TRANSACTION] WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND ISNULL([StockQty], [fldTransactionPieces]) > 0;";
            using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        // Only whether a row exists matters; the transaction IDs the query selects
                        // are never read.
                        if (reader.HasRows)
                        {
                            blnResult = false;
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return blnResult;
        }

        /// <summary>
        /// Determines whether [is carton sold] [the specified scConnection].
        /// </summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="pbeBarcode">The pbe barcode.</param>
        /// <returns></returns>
        public static bool IsCartonSold(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode)
        {
            // Same check as the transactional overload, run outside any SqlTransaction, so it sees
            // only data committed by other work.
            bool blnResult = true;

            string sql = "SELECT [fldTransactionID] FROM [TRANSACTION] WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND ISNULL([StockQty], [fldTransactionPieces]) > 0;";
            using (SqlCommand command = new SqlCommand(sql, scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = pbeBarcode.ProductCode;
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            blnResult = false;
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return blnResult;
        }

        #endregion

        #region Methods Transfer

        /// <summary>
        /// Moves pbeBarcode.ProductQty units of the product out of the rows at lngLocationID,
        /// lowest ID first, and records them as one new TRANSACTION row whose StockQty is the
        /// requested quantity. The source rows lose the stock to StockConsumed but get no note
        /// entry. Instead, the new row's note lists, for each source transaction ID, how much came
        /// from it and from which location. Returns the new row's identity from InsertTransaction.
        /// All reads and writes share stTransaction.
        /// </summary>
        public static long Transfer(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, int intOperatorCode, string strDeviceName, long lngLocationID, bool blnOverTransfer = false)
        {
            long lngBatchID = -1;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockQty = (int)pbeBarcode.ProductQty;
            var intStockQtyReq = intStockQty;
            // oNote belongs to the new row, not to any source row, so the source rows keep their
            // existing notes unchanged through a transfer.
            CartonNote oNote = new CartonNote();
            int intStockLeft = 0;
            int intStockNeedToTransfer = 0;
            
            try
            {
                if (blnOverTransfer)
                {
                    // In over mode every row at the location is read, including sold and empty
                    // ones, so a shortfall can be charged to the last row.
                    lstCartons = GetOverCartons(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                else
                {
                    lstCartons = GetCartons(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    if (intStockQty <= 0)
                        break;

                    // Same split as PickCarton: with 6 requested and rows of 4 and 9, the first
                    // row gives 4, and the second gives the remaining 2 and keeps 7.
                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToTransfer = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToTransfer = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    oCarton.StockQty -= intStockNeedToTransfer;
                    oCarton.StockConsumed += intStockNeedToTransfer;
                    if (oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    // Entries are keyed by source transaction ID, so a row charged twice (only
                    // possible through the over-transfer step below) accumulates into one entry.
                    oNote.AddOrUpdateTransfer(oCarton.TransactionID, intStockNeedToTransfer, lngLocationID);
                    lstCartonsToUpdate.Add(oCarton);
                }

                // Over-transfer charges the shortfall to the last row's StockConsumed and to the
                // new note's entry for that row. For 10 requested from rows of 3 and 5, the note
                // records 3 and 7, and the new row still starts with StockQty 10. Outside over
                // mode a shortfall is recorded nowhere, yet the new row is still created with the
                // full requested quantity.
                if (blnOverTransfer && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed += intStockLeft;
                        oNote.AddOrUpdateTransfer(oCarton.TransactionID, intStockLeft, lngLocationID);
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    oCarton.UpdateCarton(scConnection, stTransaction);
                }
                // The quantity is the requested amount, StockConsumed is 0, the batch is 0 and the
                // plain note is empty; the transfer history goes into the JSON note column.
                // InsertTransaction writes no TransactionAdditional row, so the location-filtered
                // queries in this class, which inner-join that table, do not return the new row
                // unless such a row is added for it.
                lngBatchID = InsertTransaction(scConnection, stTransaction, pbeBarcode.ProductCode, pbeBarcode.ProductEANBarcode, intStockQtyReq, 0, intOperatorCode, strDeviceName, 0, "", oNote);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngBatchID;
        }
                
        /// <summary>
        /// Same flow as the transactional overload, with each statement run on its own.
        /// lngFromLocationID is both the location read from and the location noted as the transfer
        /// source in every entry.
        /// </summary>
        public static long Transfer(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, int intOperatorCode, string strDeviceName, long lngFromLocationID, bool blnOverTransfer = false)
        {
            long lngBatchID = -1;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockQty = (int)pbeBarcode.ProductQty;
            var intStockQtyReq = intStockQty;
            CartonNote oNote = new CartonNote();
            int intStockLeft = 0;
            int intStockNeedToTransfer = 0;

            try
            {
                if (blnOverTransfer)
                {
                    lstCartons = GetOverCartons(scConnection, pbeBarcode, lngFromLocationID);
                }
                else
                {
                    lstCartons = GetCartons(scConnection, pbeBarcode, lngFromLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    if (intStockQty <= 0)
                        break;

                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToTransfer = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToTransfer = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    oCarton.StockQty -= intStockNeedToTransfer;
                    oCarton.StockConsumed += intStockNeedToTransfer;
                    if (oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    oNote.AddOrUpdateTransfer(oCarton.TransactionID, intStockNeedToTransfer, lngFromLocationID);
                    lstCartonsToUpdate.Add(oCarton);
                }

                if (blnOverTransfer && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed += intStockLeft;
                        oNote.AddOrUpdateTransfer(oCarton.TransactionID, intStockLeft, lngFromLocationID);
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    oCarton.UpdateCarton(scConnection);
                }
                // Uses the connection-only InsertTransaction, so the new row is committed even if
                // an earlier or later step of the caller's work fails.
                lngBatchID = InsertTransaction(scConnection, pbeBarcode.ProductCode, pbeBarcode.ProductEANBarcode, intStockQtyReq, 0, intOperatorCode, strDeviceName, 0, "", oNote);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngBatchID;
        }

        #endregion

        #region Methods SubOp

        /// <summary>
        /// Sub-Operates the specified sc connection.
        /// </summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="stTransaction">The sqlTransaction within which the processes will operate.</param>
        /// <param name="pbeBarcode">The barcode containing details of the carton.</param>
        /// <param name="lngSubOpID">The operation identifier that will be assigned to the carton(s) when sub-operated.</param>
        /// <param name="lngLocationID">The location identifier from which the carton(s) should be sub-operated.</param>
        /// <param name="blnOverSubOp">Indicator dictating whether over sub-operates are allowed.</param>
        /// <returns></returns>
        public static bool SubOp(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngSubOpID, long lngLocationID, bool blnOverSubOp = false)
        {
            // Moves pbeBarcode.ProductQty units of the product at the location into sub-operation
            // lngSubOpID. Stock goes from StockQty to StockConsumed on the lowest-ID rows first,
            // and each touched row's own note gains or grows its entry for lngSubOpID. Each row is
            // then written with fldTrasnactionNote set to the text Subop, replacing whatever plain
            // note it had. Returns true once all updates have run; errors propagate to the caller,
            // who owns stTransaction.
            bool blnResult = false;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockQty = (int)pbeBarcode.ProductQty;
            int intStockLeft = 0;
            int intStockNeedToSubOp = 0;

            try
            {
                if (blnOverSubOp)
                {
                    lstCartons = GetOverCartons(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                else
                {
                    lstCartons = GetCartons(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    if (intStockQty <= 0)
                        break;

                    // Example: 6 requested and rows of 2 and 10. The first row gives 2 and is
                    // marked sold; the second gives 4 and keeps 6. Each row ends with one SubOp
                    // entry, of 2 and 4 respectively.
                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToSubOp = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToSubOp = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    oCarton.StockQty -= intStockNeedToSubOp;
                    oCarton.StockConsumed += intStockNeedToSubOp;
                    if (oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    // AddOrUpdateSubOp keeps one entry per sub-op ID on each row and adds to it on
                    // a repeat, so sub-operating the same ID twice from a row gives one larger
                    // entry.
                    oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockNeedToSubOp);
                    lstCartonsToUpdate.Add(oCarton);
                }

                // In over mode the shortfall is booked on the last row only as consumption and as
                // sub-op quantity; its StockQty stays at 0.
                if (blnOverSubOp && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed += intStockLeft;
                        oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockLeft);
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    // The third argument overwrites fldTrasnactionNote with Subop. ClearSubOp
                    // later writes an empty string to the same column.
                    oCarton.UpdateCarton(scConnection, stTransaction, "Subop");
                }
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Sub-Operates the specified sc connection.
        /// </summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="stTransaction">The sqlTransaction within which the processes will operate.</param>
        /// <param name="pbeBarcode">The barcode containing details of the carton.</param>
        /// <param name="lngSubOpID">The operation identifier that will be assigned to the carton(s) when sub-operated.</param>
        /// <param name="lngLocationID">The location identifier from which the carton(s) should be sub-operated.</param>
        /// <param name="blnOverSubOp">Indicator dictating whether over sub-operates are allowed.</param>
        /// <returns></returns>
        public static async Task<bool> SubOpAsync(SqlConnection scConnection, SqlTransaction stTransaction, ProductBarcodeEntity pbeBarcode, long lngSubOpID, long lngLocationID, bool blnOverSubOp = false)
        {
            // Asynchronous twin of the transactional SubOp with the same allocation and
            // over-sub-op rules. The carton query and each UPDATE are awaited one after another,
            // so no two commands run at once on the shared connection and transaction.
            bool blnResult = false;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockQty = (int)pbeBarcode.ProductQty;
            int intStockLeft = 0;
            int intStockNeedToSubOp = 0;

            try
            {
                if (blnOverSubOp)
                {
                    lstCartons = await GetOverCartonsAsync(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                else
                {
                    lstCartons = await GetCartonsAsync(scConnection, stTransaction, pbeBarcode, lngLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    if (intStockQty <= 0)
                        break;

                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToSubOp = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToSubOp = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    oCarton.StockQty -= intStockNeedToSubOp;
                    oCarton.StockConsumed += intStockNeedToSubOp;
                    if (oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockNeedToSubOp);
                    lstCartonsToUpdate.Add(oCarton);
                }

                if (blnOverSubOp && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed += intStockLeft;
                        oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockLeft);
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    // Awaiting each update before starting the next keeps a single command active
                    // on the connection, which the shared transaction requires.
                    await oCarton.UpdateCartonAsync(scConnection, stTransaction, "Subop");
                }
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Sub-Operates the specified sc connection.
        /// </summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="pbeBarcode">The barcode containing details of the carton.</param>
        /// <param name="lngSubOpID">The operation identifier that will be assigned to the carton(s) when sub-operated.</param>
        /// <param name="lngLocationID">The location identifier from which the carton(s) should be sub-operated.</param>
        /// <param name="blnOverSubOp">Indicator dictating whether over sub-operates are allowed.</param>
        /// <returns></returns>
        public static bool SubOp(SqlConnection scConnection, ProductBarcodeEntity pbeBarcode, long lngSubOpID, long lngLocationID, bool blnOverSubOp = false)
        {
            // Connection-only SubOp with the same allocation and over rules. Each UPDATE is saved
            // as it runs, so an exception midway leaves the earlier rows already changed.
            bool blnResult = false;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockQty = (int)pbeBarcode.ProductQty;
            int intStockLeft = 0;
            int intStockNeedToSubOp = 0;

            try
            {
                if (blnOverSubOp)
                {
                    lstCartons = GetOverCartons(scConnection, pbeBarcode, lngLocationID);
                }
                else
                {
                    lstCartons = GetCartons(scConnection, pbeBarcode, lngLocationID);
                }
                foreach (var oCarton in lstCartons)
                {
                    if (intStockQty <= 0)
                        break;

                    if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                    {
                        intStockLeft = intStockQty - oCarton.StockQty;
                        intStockNeedToSubOp = oCarton.StockQty;
                        intStockQty = intStockLeft;
                    }
                    else
                    {
                        intStockNeedToSubOp = intStockQty;
                        intStockQty = 0;
                        intStockLeft = 0;
                    }
                    oCarton.StockQty -= intStockNeedToSubOp;
                    oCarton.StockConsumed += intStockNeedToSubOp;
                    if (oCarton.StockQty <= 0)
                    {
                        oCarton.TransactionSold = true;
                        oCarton.StockQty = 0;
                    }
                    oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockNeedToSubOp);
                    lstCartonsToUpdate.Add(oCarton);
                }

                if (blnOverSubOp && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed += intStockLeft;
                        oCarton.TransactionNote.AddOrUpdateSubOp(lngSubOpID, intStockLeft);
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    // Uses the UpdateCarton overload without a transaction that still replaces
                    // fldTrasnactionNote with Subop.
                    oCarton.UpdateCarton(scConnection, "Subop");
                }
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        #endregion

        #region Methods NonTraceable;

        /// <summary>
        /// Inserts the transaction.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="strEANBarcode">The barcode.</param>
        /// <param name="intStockQty">Stock Quantity.</param>
        /// <param name="decStockConsumed">Stock Consumed.</param>
        /// <param name="intOperatorCode">The operator code.</param>
        /// <param name="strDeviceName">Name of the device.</param>
        /// <param name="lngBatchID">The batch identifier.</param>
        /// <param name="strNote">The note.</param>
        /// <param name="cnNote">The CartonNote to be added to the transaction.</param>
        /// <returns></returns>
        public static long InsertTransaction(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, string strEANBarcode, int intStockQty, decimal decStockConsumed, int intOperatorCode, string strDeviceName, long lngBatchID, string strNote, CartonNote cnNote)
        {
            // Inserts one TRANSACTION row using the product's own values rather than the caller's.
            // Grade, fresh flag, package, export flag, main EAN and price come from PRODUCT. The
            // expiry offset comes from the PRODUCTEXPIRY row matching code, package and freshness,
            // defaulting to 7 days. The state is the first TRANSACTIONSTATE whose description
            // contains stock. The caller supplies quantity, consumed amount, operator, device,
            // batch, plain note and the CartonNote, which is stored as JSON. Returns
            // SCOPE_IDENTITY() of the insert as a long.
            long lngTransactionID = -1;

            // fldProductFrozen ^1 flips the frozen bit, so a frozen product (1) is stored with
            // fresh 0 and joined to the PRODUCTEXPIRY row flagged not fresh. GROUP BY with HAVING
            // keeps only the product whose code matches and whose main EAN or any alternative
            // barcode equals the one given; TOP (1) keeps a single row when several barcode rows
            // match. fldProductEAN receives the product's main EAN even when the match came
            // through an alternative barcode. No row is inserted when nothing matches.
            string sql = "INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldExternalSerial], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionCustomer], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionPrice], [StockQty], [StockConsumed], [NonTraceableNote]) SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), @StockQty, PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode,  '', @OperatorCode, @Weight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), '', 0.0000, @TransactionNote, '', PRODUCT.fldProductPrice, @StockQty, @StockConsumed, @NonTraceableNote FROM PRODUCT LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport, PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes HAVING (PRODUCT.fldProductCode = @ProductCode AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode)); SELECT SCOPE_IDENTITY();";
            using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value        = strProductCode;
                // The EAN arrives as a string and is compared as a BigInt after
                // Converters.ConvertToLong, so the barcode columns are matched by number, not by
                // text.
                command.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value           = Converters.ConvertToLong(strEANBarcode);
                // @StockQty fills both fldTransactionPieces and StockQty, so a new row's effective
                // stock equals the quantity passed, whichever column a query reads.
                command.Parameters.Add("@StockQty", SqlDbType.Int).Value                = intStockQty;
                command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value       = decStockConsumed;
                command.Parameters.Add("@Weight", SqlDbType.Decimal).Value              = 0;
                command.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value       = intOperatorCode;
                command.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value      = strDeviceName;
                command.Parameters.Add("@BatchID", SqlDbType.BigInt).Value              = lngBatchID;
                // The device's local clock sets both the transaction time and, through DATEADD,
                // the expiry date; with no expiry row the expiry falls 7 days after this moment.
                command.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value    = DateTime.Now;
                command.Parameters.Add("@TransactionNote", SqlDbType.NVarChar).Value    = strNote;
                // The CartonNote is serialized with default Newtonsoft.Json settings. That is the
                // same form the Carton constructor reads back and that GetPickedCartons and
                // GetSubOpCartons search with LIKE.
                command.Parameters.Add("@NonTraceableNote", SqlDbType.NVarChar).Value   = JsonConvert.SerializeObject(cnNote);
                // SCOPE_IDENTITY() reports the identity created by this batch's INSERT; when the
                // INSERT selects no product row it is NULL.
                lngTransactionID = Convert.ToInt64(command.ExecuteScalar());
            }
            return lngTransactionID;
        }

        /// <summary>
        /// Inserts the transaction.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="strEANBarcode">The barcode.</param>
        /// <param name="intStockQty">Stock Quantity.</param>
        /// <param name="decStockConsumed">Stock Consumed.</param>
        /// <param name="intOperatorCode">The operator code.</param>
        /// <param name="strDeviceName">Name of the device.</param>
        /// <param name="lngBatchID">The batch identifier.</param>
        /// <param name="strNote">The note.</param>
        /// <param name="cnNote">The CartonNote to be added to the transaction.</param>
        /// <returns></returns>
        public static long InsertTransaction(SqlConnection scConnection, string strProductCode, string strEANBarcode, int intStockQty, decimal decStockConsumed, int intOperatorCode, string strDeviceName, long lngBatchID, string strNote, CartonNote cnNote)
        {
            // Same insert as the transactional overload, run outside any SqlTransaction. The
            // connection-only Transfer uses it to create the destination row.
            long lngTransactionID = -1;

            string sql = "INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionExport], [fldTransactionCarton], [fldProductEAN], [fldExternalSerial], [fldOperatorCode], [fldTransactionNetWeight], [fldTransactionPC], [fldBatchID], [fldTransactionSold], [fldTransactionStateID], [fldTransactionCustomer], [fldTransactionTareWeight], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionPrice], [StockQty], [StockConsumed], [NonTraceableNote]) SELECT TOP (1) PRODUCT.fldProductCode, PRODUCT.fldProductGrade, PRODUCT.fldProductFrozen ^1 as fldProductFrozen, ISNULL(PRODUCT.fldProductPackage, ''), @TransactionDate, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), DATEADD(day, ISNULL(PRODUCTEXPIRY.fldProductBestBeforeOffset, 7), @TransactionDate), @StockQty, PRODUCT.fldProductExport, 1, PRODUCT.fldProductEANBarcode,  '', @OperatorCode, @Weight, @TransactionPC, @BatchID, 0, (SELECT TOP (1) fldTransactionStateID FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription LIKE '%stock%'), '', 0.0000, @TransactionNote, '', PRODUCT.fldProductPrice, @StockQty, @StockConsumed, @NonTraceableNote FROM PRODUCT LEFT JOIN PRODUCTEXPIRY ON PRODUCT.fldProductCode = PRODUCTEXPIRY.fldProductCode AND PRODUCT.fldProductPackage = PRODUCTEXPIRY.fldPackageCode AND PRODUCT.fldProductFrozen ^1 = PRODUCTEXPIRY.fldProductFresh LEFT JOIN ProductBarcodes ON PRODUCT.fldProductCode = ProductBarcodes.fldProductCode GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductPackage, PRODUCT.fldProductFrozen, PRODUCT.fldProductGrade, PRODUCTEXPIRY.fldProductBestBeforeOffset, PRODUCT.fldProductPieces, PRODUCT.fldProductExport, PRODUCT.fldProductPiecesDependent, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductPrice, ProductBarcodes.fldProductAltBarcodes HAVING (PRODUCT.fldProductCode = @ProductCode AND (PRODUCT.fldProductEANBarcode = @EANBarcode OR ProductBarcodes.fldProductAltBarcodes = @EANBarcode)); SELECT SCOPE_IDENTITY();";
            using (SqlCommand command = new SqlCommand(sql, scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                command.Parameters.Add("@EANBarcode", SqlDbType.BigInt).Value = Converters.ConvertToLong(strEANBarcode);
                command.Parameters.Add("@StockQty", SqlDbType.Int).Value = intStockQty;
                command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value = decStockConsumed;
                command.Parameters.Add("@Weight", SqlDbType.Decimal).Value = 0;
                command.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = intOperatorCode;
                command.Parameters.Add("@TransactionPC", SqlDbType.NVarChar).Value = strDeviceName;
                command.Parameters.Add("@BatchID", SqlDbType.BigInt).Value = lngBatchID;
                command.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = DateTime.Now;
                command.Parameters.Add("@TransactionNote", SqlDbType.NVarChar).Value = strNote;
                command.Parameters.Add("@NonTraceableNote", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(cnNote);
                lngTransactionID = Convert.ToInt64(command.ExecuteScalar());
            }
            return lngTransactionID;
        }

        /// <summary>
        /// Gets the total stock.
        /// </summary>
        /// <param name="lstCartons">A list of cartons.</param>
        /// <returns></returns>
        public static int GetTotalStock(List<Carton> lstCartons)
        {
            // Sums StockQty over the given cartons and floors the total at 0. For quantities 4 and
            // -6 the sum is -2 and 0 is returned; an empty list also gives 0. StockConsumed and
            // the sold flag play no part.
            int intTotalStock = 0;

            foreach(var oCarton in lstCartons)
            {
                intTotalStock += oCarton.StockQty;
            }
            if(intTotalStock < 0)
            {
                intTotalStock = 0;
            }
            return intTotalStock;
        }
        
        /// <summary>
        /// Gets the total stock from a specific location.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <returns></returns>
        public static int GetCurrentStock(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID)
        {
            // Asks the server for the sum of effective stock (StockQty, or fldTransactionPieces
            // when NULL) over unsold rows of the product at the location. Unlike GetCartons it has
            // no positive-stock filter, so a row with zero or negative stock counts toward the
            // sum. Rows without a TransactionAdditional entry are left out by the inner join.
            int intTotalStock = 0;

            using (SqlCommand command = new SqlCommand("SELECT SUM(ISNULL([TRANSACTION].[StockQty], [TRANSACTION].[fldTransactionPieces])) AS [Total] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID;", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value        = strProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value     = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            if (reader.Read())
                            {
                                // SUM over no matching rows still yields one row, holding NULL.
                                // The DBNull check turns that into 0 instead of failing the
                                // conversion.
                                if (reader["Total"] != DBNull.Value)
                                {
                                    intTotalStock = Convert.ToInt16(reader["Total"]);
                                }
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return intTotalStock;
        }

        /// <summary>
        /// Gets the total stock from a specific location.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <returns></returns>
        public static async Task<int> GetCurrentStockAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID)
        {
            // Asynchronous form of the transactional GetCurrentStock with the same query and NULL
            // handling; only opening the reader is awaited.
            int intTotal = 0;

            string cmd = "SELECT SUM(ISNULL([TRANSACTION].[StockQty], [TRANSACTION].[fldTransactionPieces])) AS [Total] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID;";
            using (SqlCommand scCommand = new SqlCommand(cmd, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (var reader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            if (reader.Read())
                            {
                                if (reader["Total"] != DBNull.Value)
                                {
                                    intTotal = Convert.ToInt16(reader["Total"]);
                                }
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return intTotal;
        }

        /// <summary>
        /// Gets the total stock from a specific location.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <returns></returns>
        public static int GetCurrentStock(SqlConnection scConnection, string strProductCode, long lngLocationID)
        {
            // Connection-only form of GetCurrentStock, run outside any SqlTransaction.
            int intTotalStock = 0;

            using (SqlCommand command = new SqlCommand("SELECT SUM(ISNULL([TRANSACTION].[StockQty], [TRANSACTION].[fldTransactionPieces])) AS [Total] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [fldTransactionSold] = 0 AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID;", scConnection))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngLocationID;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            if (reader.Read())
                            {
                                if (reader["Total"] != DBNull.Value)
                                {
                                    intTotalStock = Convert.ToInt16(reader["Total"]);
                                }
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return intTotalStock;
        }
        
        /// <summary>
        /// Returns the current sub-operate available at a specified location.
        /// </summary>
        /// <param name="scConnection">SQLConnection to the database.</param>
        /// <param name="stTransaction">SQLTransaction to be implemented.</param>
        /// <param name="strProductCode">The product associated with the carton.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <returns></returns>
        public static int GetCurrentSubOp(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, long lngLocationID)
        {
            // Adds up the positive SubOperationQty values on every row of the product at the
            // location whose note mentions SubOpID, sold rows included. Entries at 0 or below are
            // skipped. For notes holding sub-ops of 3 and 4 on one row and 2 on another, the
            // result is 9. An empty result gives 0.
            int intTotalSubOp = 0;

            using (SqlCommand command = new SqlCommand("SELECT [TRANSACTION].fldTransactionID, ISNULL([StockQty], [fldTransactionPieces]) AS [StockQty], ISNULL([StockConsumed], 0) AS [StockConsumed], [fldTransactionDateTime], [NonTraceableNote], [fldTransactionSold] FROM [TRANSACTION] INNER JOIN [TransactionAdditional] ON [TRANSACTION].fldTransactionID = [TransactionAdditional].fldTransactionID WHERE [fldProductCode] = @ProductCode AND [NonTraceableNote] LIKE @SubOpID AND [TransactionAdditional].fldPalletLocationID = @PalletLocationID ORDER BY [TRANSACTION].fldTransactionID ASC;", scConnection, stTransaction))
            {
                command.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value            = strProductCode;
                command.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value         = lngLocationID;
                command.Parameters.Add("@SubOpID", SqlDbType.NVarChar).Value                = "%SubOpID%";

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                // Rows are turned into Carton objects only to reuse the note
                                // deserialization; nothing is written back.
                                Carton oCarton = new Carton(reader);
                                foreach (CartonNote.SubOperation oSubOp in oCarton.TransactionNote.SubOperations)
                                {
                                    if (oSubOp.SubOperationQty > 0)
                                    {
                                        intTotalSubOp += oSubOp.SubOperationQty;
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }
            return intTotalSubOp;
        }

        /// <summary>
        /// Checks whether the [NonTraceableNote], [StockQty] and [StockConsumed] columns of [TRANSACTION] and the [ProductTraceble] column of [ProductAdditional] exist; adding them if needed.
        /// </summary>
        /// <param name="scConnection">The open database connection.</param>
        /// <returns></returns>
        public static int CheckTableColumns(SqlConnection scConnection)
        {
            // Runs one batch in which each IF NOT EXISTS checks INFORMATION_SCHEMA.COLUMNS and
            // adds the column only when it is missing, so a repeat call adds nothing. The new
            // columns allow NULL. The queries in this class read StockQty and StockConsumed
            // through ISNULL, so rows holding NULL there still give numbers. The return value is
            // the command's rows-affected figure, not a count of the columns added.
            int intCount = 0;
            string cmd = "IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'NonTraceableNote') BEGIN ALTER TABLE [TRANSACTION] ADD NonTraceableNote VARCHAR(MAX) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'StockQty') BEGIN ALTER TABLE [TRANSACTION] ADD StockQty NUMERIC(18, 0) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'StockConsumed') BEGIN ALTER TABLE [TRANSACTION] ADD StockConsumed NUMERIC(18, 0) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'ProductAdditional' AND COLUMN_NAME = 'ProductTraceble') BEGIN ALTER TABLE [ProductAdditional] ADD ProductTraceble bit NULL; END; ";

            using (SqlCommand command = new SqlCommand(cmd, scConnection))
            {
                intCount = command.ExecuteNonQuery();
            }
            return intCount;
        }

        /// <summary>
        /// Checks whether the [NonTraceableNote], [StockQty] and [StockConsumed] columns of [TRANSACTION] and the [ProductTraceble] column of [ProductAdditional] exist; adding them if needed.
        /// </summary>
        /// <param name="scConnection">The open database connection.</param>
        /// <returns></returns>
        public static async Task<int> CheckTableColumnsAsync(SqlConnection scConnection)
        {
            int intCount = 0;
            // Same batch, awaited, with CommandTimeout set to 60 seconds; the synchronous form
            // keeps the command's default timeout.
            string cmd = "IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'NonTraceableNote') BEGIN ALTER TABLE [TRANSACTION] ADD NonTraceableNote VARCHAR(MAX) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'StockQty') BEGIN ALTER TABLE [TRANSACTION] ADD StockQty NUMERIC(18, 0) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'TRANSACTION' AND COLUMN_NAME = 'StockConsumed') BEGIN ALTER TABLE [TRANSACTION] ADD StockConsumed NUMERIC(18, 0) NULL; END; IF NOT EXISTS(SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'ProductAdditional' AND COLUMN_NAME = 'ProductTraceble') BEGIN ALTER TABLE [ProductAdditional] ADD ProductTraceble bit NULL; END; ";
            using (SqlCommand scCommand = new SqlCommand(cmd, scConnection))
            {
                scCommand.CommandTimeout = 60;
                intCount = await scCommand.ExecuteNonQueryAsync();
            }
            return intCount;
        }

        #endregion

        #region Methods Clear

        /// <summary>
        /// Clears the picked carton.
        /// </summary>
        /// <param name="scConnection">The Database connection.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngOrderID">The order identifier.</param>
        /// <returns></returns>
        public static bool ClearPick(SqlConnection scConnection, string strProductCode, long lngOrderID)
        {
            // Undoes the picks recorded for one order on one product, at any location. For each
            // row whose note text matches the order, it reads the order's quantity from the note
            // and returns up to that much from StockConsumed to StockQty. It then rechecks the
            // sold flag, shrinks the note's order entry by the full recorded quantity, and writes
            // the row back. Each UPDATE runs separately, outside any transaction. Returns true
            // when all rows were written; errors propagate.
            bool blnResult = false;
            List<Carton> lstCartons = new List<Carton>();
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intOrderQty = 0;
            int intStockLeft = 0;
            int intStockNeedToUpdate = 0;
            try
            {
                lstCartons = GetPickedCartons(scConnection, strProductCode, lngOrderID);
                foreach (var oCarton in lstCartons)
                {
                    intOrderQty = oCarton.TransactionNote.GetOrderQty(lngOrderID);
                    intStockLeft = intOrderQty;
                    // The amount returned is capped at what the row has consumed. Order quantity 5
                    // on a row with StockConsumed 3 returns 3 and leaves StockConsumed 0, while
                    // the note's entry is still reduced by 5 and so removed. A row matched by the
                    // text search but holding no entry for this order has quantity 0 and is
                    // unchanged apart from the sold-flag recheck.
                    if (intStockLeft > oCarton.StockConsumed)
                    {
                        int intStockRemaining = oCarton.StockConsumed - intStockLeft;
                        intStockNeedToUpdate = oCarton.StockConsumed;
                        intStockLeft = intStockRemaining;
                    }
                    else
                    {
                        intStockNeedToUpdate = intStockLeft;
                        intStockLeft = 0;
                    }
                    // Example: a row with StockQty 0, StockConsumed 4 and an order entry of 4 ends
                    // with StockQty 4, StockConsumed 0, the sold flag cleared and the entry gone.
                    oCarton.StockQty += intStockNeedToUpdate;
                    oCarton.StockConsumed -= intStockNeedToUpdate;
                    // The sold flag is cleared once stock is back in StockQty or StockConsumed
                    // reaches 0.
                    if (oCarton.StockQty > 0)
                    {
                        oCarton.TransactionSold = false;
                    }
                    if(oCarton.StockConsumed <= 0)
                    {
                        oCarton.TransactionSold = false;
                        oCarton.StockConsumed = 0;
                    }
                    // When the entry exists, DecreaseOrder removes it: the full recorded quantity
                    // is subtracted, which takes the entry to 0. When it does not exist, nothing
                    // happens.
                    oCarton.TransactionNote.DecreaseOrder(lngOrderID, intOrderQty);
                    lstCartonsToUpdate.Add(oCarton);
                }
                // Every matched row is written back, including rows whose quantities did not
                // change, so their sold flag and note are rewritten as well.
                foreach (var oCarton in lstCartonsToUpdate)
                {
                    oCarton.UpdateCarton(scConnection);
                }
                blnResult = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnResult;
        }

        /// <summary>
        /// Clears the sub operation.
        /// </summary>
        /// <param name="scConnection">The sc connection.</param>
        /// <param name="stTransaction">The sqlTransaction within which the processes will operate.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="intQty">The int qty.</param>
        /// <param name="lngLocationID">The location id.</param>
        /// <param name="blnOverSubOp">if set to <c>true</c> [BLN over sub op].</param>
        /// <returns></returns>
        public static List<long> ClearSubOp(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, int intQty, long lngLocationID, bool blnOverSubOp = false)
        {
            // Reverses up to intQty units of sub-operation stock for the product at the location,
            // across all sub-op IDs. It walks the matching rows in ID order and, within each row,
            // the note's sub-op entries in list order, moving quantity from the entry and
            // StockConsumed back to StockQty until intQty is used up. Entries that reach 0 are
            // removed, and their IDs are returned once for each row on which they emptied, so an
            // ID can appear more than once. Every touched row is written within stTransaction with
            // its plain note set to an empty string.
            List<long> lstRemovedSubOpIDs = new List<long>();
            List<CartonNote.SubOperation> lstSubOpToRemove                  = new List<CartonNote.SubOperation>();
            List<Carton>                  lstCartons 		                  = new List<Carton>();
            List<Carton>                  lstCartonsToUpdate                = new List<Carton>();
            // intStockLeft counts down what is still to be cleared. intStockRemaining keeps the
            // value from the last step through the first branch, which the over step below reuses.
            int intStockLeft = intQty;
            int intSubOpQty = 0;
            int intStockLost = 0;
            int intStockRemaining = 0;
            try
            {
                lstCartons = GetSubOpCartons(scConnection, stTransaction, strProductCode, lngLocationID);
                foreach (var oCarton in lstCartons)
                {
                    if (intStockLeft <= 0)
                        break;

                    // Each row gets a fresh removal list, because entries cannot be removed from
                    // SubOperations while the foreach below enumerates it; they are removed after
                    // that loop ends.
                    lstSubOpToRemove = new List<CartonNote.SubOperation>();
                    foreach (var oSubOp in oCarton.TransactionNote.SubOperations)
                    {
                        if (intStockLeft <= 0)
                            break;

                        intSubOpQty = oSubOp.SubOperationQty;
                        // Example: intQty 5, with an entry of 3 on the first row and 4 on the
                        // second. The first entry takes this branch, loses 3 and is removed,
                        // leaving 2 to clear. The second entry falls to the else branch and drops
                        // to 2. The first row gains 3 in StockQty, the second gains 2, and the
                        // result lists the first entry's ID.
                        if(intStockLeft > intSubOpQty)
                        {
                            intStockRemaining = intStockLeft - intSubOpQty;
                            intStockLost = intSubOpQty;
                            intStockLeft = intStockRemaining;
                        }
                        else
                        {
                            intStockLost = intStockLeft;
                            intStockLeft = 0;
                        }
                        oSubOp.SubOperationQty -= intStockLost;
                        oCarton.StockConsumed -= intStockLost;
                        oCarton.StockQty += intStockLost;
                        if (oSubOp.SubOperationQty <= 0)
                        {
                            lstSubOpToRemove.Add(oSubOp);
                            lstRemovedSubOpIDs.Add(oSubOp.SubOpID);
                        }
                    }
                    // Any row that regained stock counts as unsold again. StockConsumed is floored
                    // at 0 for the case where the entries held more than the row had consumed.
                    if (oCarton.StockQty > 0)
                    {
                        oCarton.TransactionSold = false;
                    }
                    if (oCarton.StockConsumed <= 0)
                    {
                        oCarton.StockConsumed = 0;
                    }
                    foreach (var oSubOp in lstSubOpToRemove)
                    {
                        oCarton.TransactionNote.SubOperations.Remove(oSubOp);
                    }
                    // A row is queued even when its sub-ops were only partly cleared, so its
                    // reduced quantities and shortened note are saved.
                    lstCartonsToUpdate.Add(oCarton);
                }

                // Over mode handles a request larger than all entries together. intStockRemaining
                // equals intStockLeft here whenever at least one entry was processed, because a
                // positive intStockLeft can only remain after the first branch, which sets both to
                // the same value. The excess is returned from the last row's StockConsumed
                // (floored at 0) to its StockQty and taken off that row's last surviving sub-op
                // entry. If all of that row's entries were removed above, no note is reduced.
                if (blnOverSubOp && intStockLeft > 0)
                {
                    var oCarton = lstCartons.LastOrDefault();
                    if (oCarton != null)
                    {
                        oCarton.StockConsumed -= intStockRemaining;
                        if(oCarton.StockConsumed <= 0)
                        {
                            oCarton.StockConsumed = 0;
                        }
                        oCarton.StockQty += intStockRemaining;
                        if(oCarton.StockQty > 0)
                        {
                            oCarton.TransactionSold = false;
                        }
                        var oSubOp = oCarton.TransactionNote.SubOperations.LastOrDefault();
                        if (oSubOp != null)
                        {
                            oCarton.TransactionNote.DecreaseSubOp(oSubOp.SubOpID, intStockRemaining);
                        }
                    }
                }

                foreach (var oCarton in lstCartonsToUpdate)
                {
                    // An empty string overwrites fldTrasnactionNote, replacing the Subop text that
                    // SubOp wrote.
                    oCarton.UpdateCarton(scConnection, stTransaction, "");
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lstRemovedSubOpIDs;
        }

        #endregion

        #region Methods Misc 2

        /// <summary>
        /// Reduces the stock among other things.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="stTransaction">The sqlTransaction within which the processes will operate.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="intStockQty">The stock quantity.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="lngOperatorCode">The operator code.</param>
        /// <param name="strNote">The note.</param>
        /// <returns></returns>
        public static bool ReduceStock(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, int intStockQty, long lngLocationID, long lngOperatorCode, string strNote)
        {
            // Lowers the product's stock at the location by intStockQty units. Rows are taken
            // lowest ID first, as in PickCarton. Each touched row's note gains a ProductLevel
            // entry marking a decrease of the amount taken from that row by lngOperatorCode. Every
            // touched row is written inside stTransaction, with strNote replacing its plain note.
            // A request larger than the rows' stock is not recorded beyond what the rows held.
            bool blnResult = false;
            List<Carton> lstCartons = GetCartons(scConnection, stTransaction, strProductCode, lngLocationID);
            List<Carton> lstCartonsToUpdate = new List<Carton>();
            int intStockNeedToPick = 0;
            // There is no over mode. GetCartons returns only unsold rows with positive effective
            // stock, so the else branch is reached only when the current row can cover the rest.
            // Example: reducing 5 from rows of 2 and 6 takes 2 and then 3, leaving the second row
            // with 3.
            foreach (var oCarton in lstCartons)
            {
                if (intStockQty <= 0)
                    break;

                if (intStockQty > oCarton.StockQty && oCarton.StockQty > 0)
                {
                    int intStockLeft = intStockQty - oCarton.StockQty;
                    intStockNeedToPick = oCarton.StockQty;
                    intStockQty = intStockLeft;
                }
                else
                {
                    intStockNeedToPick = intStockQty;
                    intStockQty = 0;
                }
                oCarton.StockQty -= intStockNeedToPick;
                oCarton.StockConsumed += intStockNeedToPick;
                if(oCarton.StockQty <= 0)
                {
                    oCarton.TransactionSold = true;
                    oCarton.StockQty = 0;
                }
                // Unlike orders and sub-ops, ProductLevel entries are appended and never merged,
                // so each reduction leaves its own record on each row it touched.
                oCarton.TransactionNote.AddProductLevel(false, intStockNeedToPick, lngOperatorCode);
                lstCartonsToUpdate.Add(oCarton);
            }

            foreach (var oCarton in lstCartonsToUpdate)
            {
                oCarton.UpdateCarton(scConnection, stTransaction, strNote);
            }
            return blnResult;
        }
        
        #endregion

        #region Methods Common

        /// <summary>
        /// Gets a datarow assocaited with a product.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strfldProductCode">The product code.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        private static DataRow GetProductDataRow(SqlConnection scConnection, string strfldProductCode, SqlTransaction stTransaction = null)
        {
            // Reads the product's PRODUCT row through a data adapter and returns the first row, or
            // null when the code is unknown. The callers in this class read only the EAN, grade,
            // frozen flag, package, value and fixed weight from it.
            DataRow drResult = null;
            
            string sql = "SELECT [fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch] FROM [Product] WHERE [fldProductCode] = @fldProductCode";
            using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                command.Parameters.AddWithValue("@fldProductCode", strfldProductCode);
                using (SqlDataAdapter da = new SqlDataAdapter(command))
                {
                    using (DataTable dtMaster = new DataTable())
                    {
                        da.Fill(dtMaster);
                        // If several rows shared the code, only the first row filled into the
                        // table would be used.
                        if (dtMaster.Rows.Count > 0)
                        {
                            drResult = dtMaster.Rows[0];
                        }
                    }
                }
            }
            return drResult;
        }

        /// <summary>
        /// Gets the expiry offset of a product.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="strPackageCode">The package code.</param>
        /// <param name="blnIsFresh">if set to <c>true</c> [BLN is fresh].</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        private static int GetProductExpiryOffset(SqlConnection scConnection, string strProductCode, string strPackageCode, bool blnIsFresh, SqlTransaction stTransaction = null)
        {
            // Looks up the best-before offset in days for the product, package and fresh flag in
            // PRODUCTEXPIRY. It returns 0 when no row matches, which makes the callers' expiry
            // date equal to the moment of insertion. The SQL in the public InsertTransaction
            // defaults to 7 days instead.
            int intResult = 0;

            SqlCommand commRead;
            SqlDataReader drResult;
            string sql;
            sql              = "SELECT fldProductBestBeforeOffset FROM PRODUCTEXPIRY WHERE (fldPackageCode LIKE @fldPackageCode) AND (fldProductCode LIKE @fldProductCode) AND (fldProductFresh LIKE @fldProductFresh)";
            commRead         = new SqlCommand(sql, scConnection, stTransaction);
            commRead.Parameters.AddWithValue("@fldProductCode", strProductCode);
            commRead.Parameters.AddWithValue("@fldPackageCode", strPackageCode);
            commRead.Parameters.AddWithValue("@fldProductFresh", blnIsFresh);
            drResult         = commRead.ExecuteReader();
            // Every matching row overwrites intResult, so when several rows match, the last one
            // read decides.
            while (drResult.Read())
            {
                intResult    = Convert.ToInt32(drResult[0]);
            }
            drResult.Close();
            return intResult;
        }

        /// <summary>
        /// Gets all available transactions.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static List<Transaction> AllAvailableTransactions(SqlConnection scConnection, string strProductCode, long lngLocationID = -1, SqlTransaction stTransaction = null)
        {
            // Lists the ID and net weight of every unsold row of the product. The list is limited
            // to one location unless lngLocationID is -1 or lower; 0 counts as a real location.
            // The query has no ORDER BY, so AdjustStockByWeight consumes rows in whatever order
            // the server returns them.
            List<Transaction> lstTransactions = new List<Transaction>();

            string sql = @"SELECT t.[fldTransactionID], [fldTransactionNetWeight] FROM [TRANSACTION] t 
                        INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] 
                        WHERE t.[fldProductCode] = @ProductCode AND t.[fldTransactionSold] = 0";
            // The location clause and its parameter are added under the same condition, so the
            // text and the parameter list always agree.
            if(lngLocationID > -1)
            {
                sql += " AND ta.[fldPalletLocationID] = @PalletLocationID";
            }

            using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
            {
                command.Parameters.AddWithValue("@ProductCode", strProductCode);
                if (lngLocationID > -1)
                {
                    command.Parameters.AddWithValue("@PalletLocationID", lngLocationID);
                }
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // The net weight is read as stored; a NULL fldTransactionNetWeight makes
                        // Convert.ToDecimal throw InvalidCastException.
                        lstTransactions.Add(new Transaction(Convert.ToInt64(reader["fldTransactionID"]), Convert.ToDecimal(reader["fldTransactionNetWeight"])));
                    }
                }
            }
            return lstTransactions;
        }

        /// <summary>
        /// Inserts a transaction record.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strfldProductCode">The product code.</param>
        /// <param name="strfldGradeCode">The grade code.</param>
        /// <param name="blnfldTransactionFresh">if set to <c>true</c> the transaction is fresh.</param>
        /// <param name="strfldPackageCode">The package code.</param>
        /// <param name="dtfldTransactionDateTime">The transaction date time.</param>
        /// <param name="intfldTransactionExpiryOffset">The transaction expiry offset.</param>
        /// <param name="dtfldTransactionExpiryDate">The transaction expiry date.</param>
        /// <param name="intfldTransactionPieces">The transaction pieces.</param>
        /// <param name="decfldTransactionNetWeight">Net Weight of the transaction.</param>
        /// <param name="blnfldTransactionExport">if set to <c>true</c> the transaction is a export.</param>
        /// <param name="shtfldOperatorCode">The operator code.</param>
        /// <param name="blnfldTransactionCarton">if set to <c>true</c> [BLN fldTransaction carton].</param>
        /// <param name="lngfldProductEAN">The fldProduct EAN.</param>
        /// <param name="lngfldTransactionStateID">The fldTransaction state identifier.</param>
        /// <param name="blnfldTransactionSold">if set to <c>true</c> [BLN fldTransaction sold].</param>
        /// <param name="strfldTransactionPC">The fldTransaction fldPC.</param>
        /// <param name="lngfldBatchID">The fldBatch identifier.</param>
        /// <param name="blnfldTrasnactionMark">The fldTrasnactionMark.</param>
        /// <param name="strfldTrasnactionNote">The fldTrasnactionNote.</param>
        /// <param name="strfldTransactionSupplier">The fldTransactionSupplier.</param>
        /// <param name="decfldTransactionTareWeight">Weight of the transaction tare.</param>
        /// <param name="decfldTransactionPrice">The transaction price.</param>
        /// <param name="strfldTransactionCustomer">The transaction customer.</param>
        /// <param name="strfldExternalSerial">The external transaction serial.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        private static long InsertTransaction(SqlConnection scConnection, string strfldProductCode, string strfldGradeCode, bool blnfldTransactionFresh, string strfldPackageCode, DateTime dtfldTransactionDateTime, int intfldTransactionExpiryOffset, DateTime dtfldTransactionExpiryDate, int? intfldTransactionPieces, decimal decfldTransactionNetWeight, bool blnfldTransactionExport, short shtfldOperatorCode, bool blnfldTransactionCarton, long? lngfldProductEAN, long? lngfldTransactionStateID, bool? blnfldTransactionSold, string strfldTransactionPC, long? lngfldBatchID, bool? blnfldTrasnactionMark, string strfldTrasnactionNote, string strfldTransactionSupplier, decimal? decfldTransactionTareWeight, decimal? decfldTransactionPrice, string strfldTransactionCustomer, string strfldExternalSerial, SqlTransaction stTransaction = null)
        {
            // Inserts a fully specified TRANSACTION row from the caller's values, mapping each
            // nullable argument without a value, and each null string, to SQL NULL. StockQty,
            // StockConsumed and NonTraceableNote are left unset, so the quantity queries in this
            // class see such a row's effective stock as its fldTransactionPieces through ISNULL.
            // The new ID is then read with a second command.
            long retval;
            using (SqlCommand command = new SqlCommand("INSERT INTO [TRANSACTION] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionPrice], [fldTransactionCustomer], [fldExternalSerial]) VALUES (@fldProductCode, @fldGradeCode, @fldTransactionFresh, @fldPackageCode, @fldTransactionDateTime, @fldTransactionExpiryOffset, @fldTransactionExpiryDate, @fldTransactionPieces, @fldTransactionNetWeight, @fldTransactionExport, @fldOperatorCode, @fldTransactionCarton, @fldProductEAN, @fldTransactionStateID, @fldTransactionSold, @fldTransactionPC, @fldBatchID, @fldTrasnactionMark, @fldTrasnactionNote, @fldTransactionSupplier, @fldTransactionTareWeight, @fldTransactionPrice, @fldTransactionCustomer, @fldExternalSerial)", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                command.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value         = strfldProductCode;
                command.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value           = strfldGradeCode;
                command.Parameters.Add("@fldTransactionFresh", SqlDbType.Bit).Value         = blnfldTransactionFresh;
                command.Parameters.Add("@fldPackageCode", SqlDbType.NVarChar).Value         = strfldPackageCode;
                command.Parameters.Add("@fldTransactionDateTime", SqlDbType.DateTime).Value = dtfldTransactionDateTime;
                command.Parameters.Add("@fldTransactionExpiryOffset", SqlDbType.Int).Value  = intfldTransactionExpiryOffset;
                command.Parameters.Add("@fldTransactionExpiryDate", SqlDbType.DateTime).Value = dtfldTransactionExpiryDate;
                // A missing piece count becomes NULL, and ISNULL(StockQty, fldTransactionPieces)
                // then yields NULL too. Such a row fails the positive-stock filter of GetCartons.
                if (!intfldTransactionPieces.HasValue)
                {
                    command.Parameters.Add("@fldTransactionPieces", SqlDbType.Int).Value    = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionPieces", SqlDbType.Int).Value    = intfldTransactionPieces;
                }
                command.Parameters.Add("@fldTransactionNetWeight", SqlDbType.Money).Value   = decfldTransactionNetWeight;
                command.Parameters.Add("@fldTransactionExport", SqlDbType.Bit).Value        = blnfldTransactionExport;
                command.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value        = shtfldOperatorCode;
                command.Parameters.Add("@fldTransactionCarton", SqlDbType.Bit).Value        = blnfldTransactionCarton;
                if (!lngfldProductEAN.HasValue)
                {
                    command.Parameters.Add("@fldProductEAN", SqlDbType.BigInt).Value        = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldProductEAN", SqlDbType.BigInt).Value        = lngfldProductEAN;
                }
                if(!lngfldTransactionStateID.HasValue)
                {
                    command.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = lngfldTransactionStateID;
                }
                if(!blnfldTransactionSold.HasValue)
                {
                    command.Parameters.Add("@fldTransactionSold", SqlDbType.Bit).Value      = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionSold", SqlDbType.Bit).Value      = blnfldTransactionSold;
                }
                if(strfldTransactionPC == null)
                {
                    command.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value   = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value   = strfldTransactionPC;
                }
                if (!lngfldBatchID.HasValue)
                {
                    command.Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value           = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value           = lngfldBatchID;
                }
                if(!blnfldTrasnactionMark.HasValue)
                {
                    command.Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit).Value      = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit).Value      = blnfldTrasnactionMark;
                }
                if(strfldTrasnactionNote == null)
                {
                    command.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = strfldTrasnactionNote;
                }
                if(strfldTransactionSupplier == null)
                {
                    command.Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar).Value = strfldTransactionSupplier;
                }
                if(!decfldTransactionTareWeight.HasValue)
                {
                    command.Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money).Value = decfldTransactionTareWeight;
                }
                if(!decfldTransactionPrice.HasValue)
                {
                    command.Parameters.Add("@fldTransactionPrice", SqlDbType.Money).Value   = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionPrice", SqlDbType.Money).Value   = decfldTransactionPrice;
                }
                if(strfldTransactionCustomer == null)
                {
                    command.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = strfldTransactionCustomer;
                }
                if(strfldExternalSerial == null)
                {
                    command.Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar).Value  = DBNull.Value;
                }
                else
                {
                    command.Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar).Value  = strfldExternalSerial;
                }

                command.ExecuteNonQuery();
            }

            // @@IDENTITY is read in a separate command on the same connection and transaction. It
            // reports the last identity value created in that session, which is the row inserted
            // just above when nothing else inserted rows in between.
            using (SqlCommand command = new SqlCommand("SELECT @@Identity", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                retval = Convert.ToInt64(command.ExecuteScalar());
            }
            return retval;
        }

        /// <summary>
        /// Inserts the transaction additional.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="guidTransactionAdditionalID">The transaction additional identifier.</param>
        /// <param name="decfldTransactionID">The transaction identifier.</param>
        /// <param name="decfldPalletLocationID">The pallet location identifier.</param>
        /// <param name="dtCreatedDateTime">The created date time.</param>
        /// <param name="dtModifiedDateTime">The modified date time.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        private static void InsertTransactionAdditional(SqlConnection scConnection, Guid guidTransactionAdditionalID, decimal decfldTransactionID, decimal decfldPalletLocationID, DateTime dtCreatedDateTime, DateTime dtModifiedDateTime, SqlTransaction stTransaction = null)
        {
            // Links a transaction to a pallet location under a caller-supplied GUID key and
            // timestamps. The long transaction and location IDs widen to decimal without loss.
            // This row is what the location-filtered queries in this class join on.
            using (SqlCommand command = new SqlCommand("INSERT INTO [TransactionAdditional] ([TransactionAdditionalID], [fldTransactionID], [fldPalletLocationID], [CreatedDateTime], [ModifiedDateTime]) VALUES (@TransactionAdditionalID, @fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime)", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                command.Parameters.Add("@TransactionAdditionalID", SqlDbType.UniqueIdentifier).Value   = guidTransactionAdditionalID;
                command.Parameters.Add("@fldTransactionID", SqlDbType.Decimal).Value                    = decfldTransactionID;
                command.Parameters.Add("@fldPalletLocationID", SqlDbType.Decimal).Value                 = decfldPalletLocationID;
                command.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime).Value                   = dtCreatedDateTime;
                command.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime).Value                  = dtModifiedDateTime;

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Gets the identifier of a transaction state, creating the state if it does not exist.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strStateDescription">State Description.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        private static int GetTransactionStateID(SqlConnection scConnection, string strStateDescription, SqlTransaction stTransaction = null)
        {
            // Finds a transaction state by description using LIKE without added wildcards, so the
            // description has to match the whole stored text, subject to the column's collation.
            // With several matches the last row read wins. When none matches, the state is created
            // as active and its new ID returned. The SQL in the public InsertTransaction instead
            // takes the first state whose description contains stock anywhere.
            int retval = -1;

            SqlCommand commRead;
            SqlDataReader drResult;
            string sql;

            sql = "SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE (fldTransactionStateDescription LIKE @Stock)";
            commRead = new SqlCommand(sql, scConnection, stTransaction);
            commRead.Parameters.AddWithValue("@Stock", strStateDescription);

            drResult = commRead.ExecuteReader();
            while (drResult.Read())
            {
                retval = Convert.ToInt32(drResult[0]);
            }
            drResult.Close();

            // A negative value means no state matched. The description is then inserted within the
            // same transaction, so a rollback removes the new state again.
            if(retval < 0)
            {
                retval = (int)(InsertTransactionState(scConnection, strStateDescription, true, stTransaction));
            }

            return retval;
        }

        /// <summary>
        /// Inserts the transaction state.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strfldTransactionStateDescription">The transaction state description.</param>
        /// <param name="blnfldTransactionStateActive">if set to <c>true</c> [BLN fldTransaction state active].</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        private static long InsertTransactionState(SqlConnection scConnection, string strfldTransactionStateDescription, bool blnfldTransactionStateActive, SqlTransaction stTransaction = null)
        {
            // Inserts the state and reads its ID back with @@IDENTITY on the same connection and
            // transaction. The value passes through Convert.ToInt32 before widening to long.
            long retval;
            using (SqlCommand command = new SqlCommand("INSERT INTO [TransactionState] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES (@fldTransactionStateDescription, @fldTransactionStateActive)", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                command.Parameters.Add("@fldTransactionStateDescription", SqlDbType.NVarChar).Value    = strfldTransactionStateDescription;
                command.Parameters.Add("@fldTransactionStateActive", SqlDbType.Bit).Value               = blnfldTransactionStateActive;

                command.ExecuteNonQuery();
            }

            using (SqlCommand command = new SqlCommand("SELECT @@Identity", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                retval = Convert.ToInt32(command.ExecuteScalar());
            }
            return retval;
        }

        /// <summary>
        /// Updates the transaction identified by fldTransactionID.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="lngfldTransactionID">The fldTransaction identifier.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="aspSetParams">The asp set parameters.</param>
        /// <param name="aspConcatParams">The asp concat parameters.</param>
        /// <returns></returns>
        public static int UpdateTransaction(SqlConnection scConnection, long lngfldTransactionID, SqlTransaction stTransaction, SqlParameter[] aspSetParams, SqlParameter[] aspConcatParams)
        {
            // Builds an UPDATE for one row from parameter names. Each set parameter @X becomes [X]
            // = @X, and each concat parameter @Y becomes [Y] = CONCAT([Y], ' ', @Y), appending to
            // the current value after a space. For example, @fldTransactionSold with concat
            // @fldTrasnactionNote gives SET [fldTransactionSold] = @fldTransactionSold,
            // [fldTrasnactionNote] = CONCAT([fldTrasnactionNote], ' ', @fldTrasnactionNote).
            // Parameter names therefore have to equal column names. Returns the number of rows
            // matched by fldTransactionID.
            int retval = 0;

            List<string> lpstUpdates = new List<string>();

            foreach (SqlParameter sqlp in aspSetParams)
            {
                // A name without the leading @ stops the method with ApplicationException before
                // any command is created or run.
                if (!sqlp.ParameterName.StartsWith("@"))
                {
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + sqlp.ParameterName);
                }

                lpstUpdates.Add("[" + sqlp.ParameterName.TrimStart('@') + "] = " + sqlp.ParameterName);
            }

            foreach (SqlParameter sqlp in aspConcatParams)
            {
                if (!sqlp.ParameterName.StartsWith("@"))
                {
                    throw new ApplicationException("Parameter name missing leading '@'. Parameter: " + sqlp.ParameterName);
                }

                // CONCAT treats a NULL column as an empty string, so appending to a NULL note
                // yields a leading space followed by the new text.
                lpstUpdates.Add("[" + sqlp.ParameterName.TrimStart('@') + "] = CONCAT([" + sqlp.ParameterName.TrimStart('@') + "], ' ', " + sqlp.ParameterName + ")");
            }


            using (SqlCommand command = new SqlCommand("UPDATE [TRANSACTION] SET " + string.Join(", ", lpstUpdates.ToArray()) + " WHERE [fldTransactionID] = @fldTransactionID", scConnection, stTransaction))
            {
                command.CommandTimeout = 30;
                // The row key is bound separately from the caller's arrays, so the caller passes
                // only the columns to change.
                command.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value     = lngfldTransactionID;

                if (aspSetParams.Count() > 0)
                {
                    command.Parameters.AddRange(aspSetParams);
                }

                if (aspConcatParams.Count() > 0)
                {
                    command.Parameters.AddRange(aspConcatParams);
                }

                retval = command.ExecuteNonQuery();
            }

            return retval;
        }

        #endregion

        #region Methods Receive Nontraceable
        
        /// <summary>Adds the portion of product's stock based on qty.</summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="intQty">The int qty.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static List<Transaction> IncreaseStockByQty(SqlConnection scConnection, string strProductCode, int intQty, int intOperator, long lngLocationID, string strMachine, SqlTransaction stTransaction = null)
        {

            // Adds intQty units of the product at the location as intQty separate rows. Each has
            // one piece and a net weight equal to the product's fixed weight, and each is linked
            // to the location through TransactionAdditional. Product details, expiry offset, price
            // and the stock state ID are resolved once before the loop. Returns one Transaction
            // per inserted row; an unknown product, or an intQty of 0 or less, gives an empty
            // list.
            List<Transaction> lstTransactions = new List<Transaction>();

            DataRow drProduct = GetProductDataRow(scConnection, strProductCode, stTransaction);
            if (drProduct != null)
            {
                long lngfldProductEAN               = Convert.ToInt64(drProduct["fldProductEANBarcode"]);
                string strfldProductGrade           = drProduct["fldProductGrade"].ToString();
                // The product stores a frozen flag; fresh is its negation, and the expiry lookup
                // and the inserted rows both use that fresh value.
                bool blnfldProductFresh             = !Convert.ToBoolean(drProduct["fldProductFrozen"]);
                string strfldProductPackage         = drProduct["fldProductPackage"].ToString();
                int intProductOffset                = GetProductExpiryOffset(scConnection, strProductCode, strfldProductPackage, blnfldProductFresh, stTransaction);
                // The expiry date is computed once before the loop, so every row from one call
                // shares it, while each row's transaction time is taken anew.
                DateTime dtExpiryDate               = DateTime.Now.AddDays(intProductOffset);
                float sngPrice                      = Convert.ToSingle(drProduct["fldProductValue"]);
                // Looks up, or creates, the state whose description matches stock. The lookup runs
                // inside stTransaction, so a created state disappears again on rollback.
                long lngTransactionStateID          = GetTransactionStateID(scConnection, "stock", stTransaction);
                decimal decFixWeight                = drProduct.GetDecimal("fldProductFixWeight");

                for (int i = 0; i < intQty; i++)
                {
                    // Every row gets one piece, the fixed weight, the carton flag, sold false,
                    // batch 0, empty note, supplier, customer and serial, and tare 0. The operator
                    // code is narrowed to short. StockQty is left unset, so each row counts as one
                    // unit of effective stock.
                    long lngTransactionID = InsertTransaction(scConnection, strProductCode, strfldProductGrade, blnfldProductFresh, strfldProductPackage, DateTime.Now, intProductOffset, dtExpiryDate, 1, decFixWeight, false, (short)intOperator, true, lngfldProductEAN, lngTransactionStateID, false, strMachine, 0, false, "", "", 0, (decimal)sngPrice, "", "", stTransaction);
                    // The TransactionAdditional row is what places the new row at lngLocationID;
                    // without it the location-filtered queries would not see the row.
                    InsertTransactionAdditional(scConnection, Guid.NewGuid(), lngTransactionID, lngLocationID, DateTime.Now, DateTime.Now, stTransaction);
                    lstTransactions.Add(new Transaction(lngTransactionID, decFixWeight));
                }
            }


            return lstTransactions;
        }

        /// <summary>
        /// Gets the average weight of a transaction.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngPalletLocationID">The location identifier of the pallet.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static decimal GetAverageWeight(SqlConnection scConnection, string strProductCode, long lngPalletLocationID, SqlTransaction stTransaction = null)
        {
            // Returns the mean net weight of all rows of the product at the pallet location, sold
            // rows included, or 0 when there are none, through ISNULL around AVG. For rows of 2, 3
            // and 7 kg the result is 4.
            decimal decResult = 0;
            object res;
            string query = @"SELECT ISNULL(AVG(t.[fldTransactionNetWeight]), 0) AS AverageWeight FROM [TRANSACTION] t 
                                INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID]
                                WHERE t.[fldProductCode] = @fldProductCode AND ta.[fldPalletLocationID] = @fldPalletLocationID;";
            SqlCommand command = new SqlCommand(query, scConnection, stTransaction);
            try
            {
                command.Parameters.AddWithValue("@fldProductCode", strProductCode);
                command.Parameters.AddWithValue("@fldPalletLocationID", lngPalletLocationID);

                // Because of ISNULL, the scalar is a number even with no matching rows; the null
                // check guards only against getting no result at all.
                res = command.ExecuteScalar();
                if (res != null)
                {
                    decResult = Convert.ToDecimal(res);
                }
            }
            finally { if (command != null) command.Dispose(); }
            return decResult;
        }

        /// <summary>
        /// Gets the current stock weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static decimal GetCurrentStockWeight(SqlConnection scConnection, string strProductCode, long lngLocationID = -1, SqlTransaction stTransaction = null)
        {
            // Sums the net weight of unsold rows of the product, at one location or, with -1,
            // everywhere, and ISNULL makes an empty set 0. For unsold rows of 2.5 and 4 kg the
            // result is 6.5. ChangeStockByWeight compares this figure with its target weight.
            decimal decCurrentStock = 0;
            object res;
            string sql = @"SELECT ISNULL(SUM(fldTransactionNetWeight), 0) AS [StockWeight] FROM [TRANSACTION] t 
                    INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID]
                    WHERE t.[fldProductCode] = @fldProductCode AND t.[fldTransactionSold] = 0";
            if(lngLocationID > -1)
            {
                sql += " AND ta.fldPalletLocationID = @fldPalletLocationID";
            }

            SqlCommand command = new SqlCommand(sql, scConnection, stTransaction);
            try
            {
                command.Parameters.AddWithValue("fldProductCode", strProductCode);
                if (lngLocationID > -1)
                {
                    command.Parameters.AddWithValue("fldPalletLocationID", lngLocationID);
                }

                res = command.ExecuteScalar();
                if (res != null)
                {
                    decCurrentStock = Convert.ToDecimal(res);
                }
            }
            finally { if (command != null) command.Dispose(); }
            return decCurrentStock;
        }

        /// <summary>
        /// Increases the product stock by weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="lngPalletLocationID">The location identifier of the pallet.</param>
        /// <param name="decWeight">The weight.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static List<Transaction> IncreaseStockByWeight(SqlConnection scConnection, string strProductCode, long lngPalletLocationID, decimal decWeight, int intOperator, string strMachine, SqlTransaction stTransaction = null)
        {
            // Wraps AddStockByWeight in a list. AddStockByWeight returns a Transaction even for an
            // unknown product, with TransactionID 0, so on normal return the list holds exactly
            // one entry.
            List<Transaction> lstTransactions = new List<Transaction>();
            
            Transaction oTransaction = AddStockByWeight(scConnection, strProductCode, decWeight, lngPalletLocationID, intOperator, strMachine, stTransaction);
            if (oTransaction != null)
            {
                lstTransactions.Add(oTransaction);
            }

            return lstTransactions;
        }

        /// <summary>
        /// Adds the stock by weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="decWeight">The weight.</param>
        /// <param name="lngPalletLocationID">The location identifier of the pallet.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static Transaction AddStockByWeight(SqlConnection scConnection, string strProductCode, decimal decWeight, long lngPalletLocationID, int intOperator, string strMachine, SqlTransaction stTransaction = null)
        {
            // Inserts one row of the product holding decWeight as its net weight and one piece,
            // with the same product-derived fields as IncreaseStockByQty, and links it to the
            // pallet location. When the product is unknown nothing is written, and the returned
            // Transaction has ID 0 but still carries decWeight. A caller that needs to know
            // whether a row exists has to check the ID.
            long lngTransactionID = 0;

            DataRow drProduct = GetProductDataRow(scConnection, strProductCode, stTransaction);
            if (drProduct != null)
            {
                long lngfldProductEAN = Convert.ToInt64(drProduct["fldProductEANBarcode"]);
                string strfldProductGrade = drProduct["fldProductGrade"].ToString();
                bool blnfldProductFresh = !Convert.ToBoolean(drProduct["fldProductFrozen"]);
                string strfldProductPackage = drProduct["fldProductPackage"].ToString();
                int intProductOffset = GetProductExpiryOffset(scConnection, strProductCode, strfldProductPackage, blnfldProductFresh, stTransaction);
                DateTime dtExpiryDate = DateTime.Now.AddDays(intProductOffset);
                float sngPrice = Convert.ToSingle(drProduct["fldProductValue"]);
                long lngTransactionStateID = GetTransactionStateID(scConnection, "stock", stTransaction);

                // The piece count is 1 whatever the weight, and StockQty is left unset. A weight
                // row therefore counts as one unit in the quantity queries, which read
                // fldTransactionPieces through ISNULL.
                lngTransactionID = InsertTransaction(scConnection, strProductCode, strfldProductGrade, blnfldProductFresh, strfldProductPackage, DateTime.Now, intProductOffset, dtExpiryDate, 1, decWeight, false, (short)intOperator, true, lngfldProductEAN, lngTransactionStateID, false, strMachine, 0, false, "", "", 0, (decimal)sngPrice, "", "", stTransaction);
                InsertTransactionAdditional(scConnection, Guid.NewGuid(), lngTransactionID, lngPalletLocationID, DateTime.Now, DateTime.Now, stTransaction);
            }

            return new Transaction(lngTransactionID, decWeight);
        }

        /// <summary>
        /// Decreases the stock by weight.
        /// </summary>
        /// <param name="strConnection">The string version of the sqlconnection database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="decWeight">The weight.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strNote">The transaction note.</param>
        /// <param name="strCustomer">The customer.</param>
        /// <param name="lngOrderID">The order identifier.</param>
        /// <param name="blnSubOp">if set to <c>true</c> [BLN sub op].</param>
        /// <returns></returns>
        public static Transaction DecreaseStockByWeight(string strConnection, string strProductCode, decimal decWeight, long lngLocationID, int intOperator, string strMachine, SqlTransaction stTransaction = null, string strNote = null, string strCustomer = null, long? lngOrderID = null, bool? blnSubOp = null)
        {
            // Opens a connection of its own from the connection string, runs the connection
            // overload, then closes it. The using block disposes the connection even if that
            // overload throws. stTransaction is passed through unchanged to the overload.
            Transaction oTransaction;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                oTransaction = DecreaseStockByWeight(scConnection, strProductCode, decWeight, lngLocationID, intOperator, strMachine, stTransaction, strNote, strCustomer, lngOrderID, blnSubOp);
                scConnection.Close();
            }
            return oTransaction;
        }

        /// <summary>
        /// Decreases the stock by weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="decDecreaseWeight">The decrease weight.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strNote">The transaction note.</param>
        /// <param name="strCustomer">The customer.</param>
        /// <param name="lngOrderID">The order identifier.</param>
        /// <param name="blnSubOp">if set to <c>true</c> [BLN sub op].</param>
        /// <returns></returns>
        public static Transaction DecreaseStockByWeight(SqlConnection scConnection, string strProductCode, decimal decDecreaseWeight, long lngLocationID, int intOperator, string strMachine, SqlTransaction stTransaction = null, string strNote = null, string strCustomer = null, long? lngOrderID = null, bool? blnSubOp = null)
        {

            // Removes decDecreaseWeight from the product's unsold stock at the location and leaves
            // one sold row of exactly that weight as the record of the removal.
            // AdjustStockByWeight first marks whole rows sold until their weights reach the
            // amount, and adds any overshoot back as a new row. AddStockByWeight then inserts a
            // row of the removed weight, which AssignTransaction marks sold with the note,
            // customer, order and sub-op flag. For unsold rows of 4 and 3 kg and a decrease of 5,
            // 2 kg is left in stock.
            AdjustStockByWeight(scConnection, strProductCode, decDecreaseWeight, lngLocationID, intOperator, strMachine, stTransaction);
            Transaction newTransaction = AddStockByWeight(scConnection, strProductCode, decDecreaseWeight, lngLocationID, intOperator, strMachine, stTransaction);
            if (newTransaction != null)
            {
                // The null check always passes, because AddStockByWeight never returns null. For
                // an unknown product, AssignTransaction updates rows with fldTransactionID 0, if
                // any.
                AssignTransaction(scConnection, newTransaction.TransactionID, stTransaction, strNote, strCustomer, lngOrderID, blnSubOp);
            }
            return newTransaction;
        }

        /// <summary>
        /// Adjusts the stock by weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="decDecreaseWeight">The decrease weight.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <returns></returns>
        public static List<Transaction> AdjustStockByWeight(SqlConnection scConnection, string strProductCode, decimal decDecreaseWeight, long lngLocationID, int intOperator, string strMachine, SqlTransaction stTransaction = null)
        {
            // Marks unsold rows sold, in query order, until their combined weight reaches
            // decDecreaseWeight. The loop stops on an exact match, or at the first row that pushes
            // the sum past the amount, recording the excess in decDecreaseOver. Each selected row
            // gets the sold state, the sold flag and an appended Stock Adjust note naming the
            // operator. A positive excess is then added back as a new unsold row. If all rows
            // together weigh less than requested, all are marked sold and nothing is added back.
            // Returns the rows marked sold.
            int intTransactionUpdated = 0;

            // Loads the unsold rows at the given location; a lngLocationID of -1 would widen this
            // to every location.
            List<Transaction> lstAvailableTransactions = AllAvailableTransactions(scConnection, strProductCode, lngLocationID, stTransaction);
            decimal decDecreaseOver = 0;
            decimal decStockToRemove = 0;
            List<Transaction> lstfldTransactionsToUpdate = new List<Transaction>();
            foreach (Transaction transaction in lstAvailableTransactions)
            {
                decStockToRemove += transaction.TransactionWeight;
                lstfldTransactionsToUpdate.Add(transaction);
                // Example: rows of 4, 3 and 6 kg with a request of 5. After the first row the sum
                // is 4, below 5; after the second it is 7, so the loop stops with an excess of 2
                // and the 6 kg row stays untouched.
                if (decStockToRemove == decDecreaseWeight)
                {
                    break;
                }
                else if (decStockToRemove > decDecreaseWeight)
                {
                    decDecreaseOver = decStockToRemove - decDecreaseWeight;
                    break;
                }
            }

            foreach (Transaction oTransaction in lstfldTransactionsToUpdate)
            {
                // The note uses DateTime.Now with the custom format, where hh is the hour on a
                // 12-hour clock. AssignTransaction appends it through CONCAT rather than replacing
                // the existing note.
                intTransactionUpdated += AssignTransaction(scConnection, oTransaction.TransactionID, stTransaction, String.Format("Stock Adjust - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}", DateTime.Now, intOperator));
            }

            // The re-added row is unsold and carries only the overshoot. In the example above, 7
            // kg is marked sold and 2 kg comes back, so unsold weight falls by exactly the 5
            // requested.
            if (decDecreaseOver > 0)
            {
                AddStockByWeight(scConnection, strProductCode, decDecreaseOver, lngLocationID, intOperator, strMachine, stTransaction);
            }

            return lstfldTransactionsToUpdate;
        }

        /// <summary>
        /// Assigns the transaction.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="lngTransactionID">The transaction identifier.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strNote">The transaction note.</param>
        /// <param name="strCustomer">The customer.</param>
        /// <param name="lngOrderID">The order identifier.</param>
        /// <param name="blnSubOp">if set to <c>true</c> [BLN sub op].</param>
        /// <returns></returns>
        public static int AssignTransaction(SqlConnection scConnection, long lngTransactionID, SqlTransaction stTransaction = null, string strNote = null, string strCustomer = null, long? lngOrderID = null, bool? blnSubOp = null)
        {
            // Marks one row sold. It resolves, or creates, the state whose description matches
            // sold, then passes UpdateTransaction a set list that always holds the sold flag and
            // that state ID, plus the customer, order ID and sub-op flag when given. A non-blank
            // note is appended to fldTrasnactionNote instead of replacing it. Parameter names
            // double as column names in UpdateTransaction, so the table has to carry
            // fldTransactionOrderID and fldTransactionSubOp columns whenever those arguments are
            // supplied. Returns the rows-affected count.
            long lngTransactionStateID = GetTransactionStateID(scConnection, "sold", stTransaction);

            List<SqlParameter> lstSetParams     = new List<SqlParameter>();
            List<SqlParameter> lstConcatParams  = new List<SqlParameter>();


            // These two set parameters are always present, which also keeps the SET list that
            // UpdateTransaction builds from being empty.
            lstSetParams.Add(new SqlParameter("@fldTransactionSold", true));
            lstSetParams.Add(new SqlParameter("@fldTransactionStateID", lngTransactionStateID));

            // Whitespace-only notes and customers are treated like null and leave those columns
            // untouched.
            if (!String.IsNullOrWhiteSpace(strNote))
            {
                lstConcatParams.Add(new SqlParameter("@fldTrasnactionNote", strNote));
            }

            if (!String.IsNullOrWhiteSpace(strCustomer))
            {
                lstSetParams.Add(new SqlParameter("@fldTransactionCustomer", strCustomer));
            }
            if (lngOrderID.HasValue)
            {
                lstSetParams.Add(new SqlParameter("@fldTransactionOrderID", lngOrderID));
            }
            if (blnSubOp.HasValue)
            {
                lstSetParams.Add(new SqlParameter("@fldTransactionSubOp", blnSubOp));

            }
            // Only this row is updated here, although the state lookup above may already have
            // inserted a TRANSACTIONSTATE row inside the same stTransaction.
            return UpdateTransaction(scConnection, lngTransactionID, stTransaction, lstSetParams.ToArray(), lstConcatParams.ToArray());
        }

        /// <summary>
        /// Changes the stock by weight.
        /// </summary>
        /// <param name="scConnection">The sqlconnection to the database.</param>
        /// <param name="strProductCode">The product code.</param>
        /// <param name="decNewStockWeight">The new stock weight.</param>
        /// <param name="lngLocationID">The location identifier.</param>
        /// <param name="intOperator">The operator code.</param>
        /// <param name="strMachine">The device name.</param>
        /// <param name="stTransaction">The SQLTransaction.</param>
        /// <param name="strAlterNote">The alter note.</param>
        /// <returns></returns>
        public static List<Transaction> ChangeStockByWeight(SqlConnection scConnection, string strProductCode, decimal decNewStockWeight, long lngLocationID, int intOperator, string strMachine, SqlTransaction stTransaction = null, string strAlterNote = "")
        {
            // Brings the product's unsold weight at the location to decNewStockWeight. It reads
            // the current weight, then either removes the difference through DecreaseStockByWeight
            // or adds it as one new row through AddStockByWeight. Current 10 kg with target 7
            // removes 3; target 12 adds 2; equal weights change nothing and return an empty list.
            // Otherwise the list holds the one transaction created for the change.
            Transaction oTransaction;
            List<Transaction> lstTransactions = new List<Transaction>();

            // The current weight is read within the same transaction, so rows written earlier in
            // that transaction are counted.
            decimal decCurrentWeight = GetCurrentStockWeight(scConnection, strProductCode, lngLocationID, stTransaction);
            decimal decDifferenceWeight;
            decimal decRemovedWeight;
            string strFinalAlterNote = String.Format("Stock Adjust - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}", DateTime.Now, intOperator);
            // A non-empty strAlterNote replaces the default Stock Adjust text entirely. It is used
            // only as the note on the sold row a decrease creates; the rows consumed inside
            // AdjustStockByWeight still get the default form, and an increase writes no note at
            // all.
            if (!strAlterNote.IsEmpty())
                strFinalAlterNote = strAlterNote;
            if (decCurrentWeight > decNewStockWeight)
            {
                decRemovedWeight = decCurrentWeight - decNewStockWeight;
                oTransaction = DecreaseStockByWeight(scConnection, strProductCode, decRemovedWeight, lngLocationID, intOperator, strMachine, stTransaction, strFinalAlterNote);
                lstTransactions.Add(oTransaction);
            }
            else if (decCurrentWeight < decNewStockWeight)
            {
                decDifferenceWeight = decNewStockWeight - decCurrentWeight;
                // Growth is added as a single row carrying the whole difference with one piece,
                // not split to match the weights of existing rows.
                oTransaction = AddStockByWeight(scConnection, strProductCode, decDifferenceWeight, lngLocationID, intOperator, strMachine, stTransaction);
                lstTransactions.Add(oTransaction);
            }
            return lstTransactions;
        }

        #endregion

        #region Nested Classes

        /// <summary>
        /// Class containing transaction information.
        /// </summary>
        public class Transaction
        {
            /// <summary>Gets or sets the transaction identifier.</summary>
            /// <value>The transaction identifier.</value>
            public long TransactionID { get; set; }

            /// <summary>Gets or sets the transaction weight.</summary>
            /// <value>The transaction weight.</value>
            public decimal TransactionWeight { get; set; }

            /// <summary>Initializes a new instance of the <see cref="Transaction"/> class.</summary>
            /// <param name="lngTransactionID">The transaction identifier.</param>
            /// <param name="decWeight">The weight.</param>
            public Transaction(long lngTransactionID, decimal decWeight)
            {
                // Only stores its arguments. The weight is whatever the creator knew at that
                // moment — for example the requested weight in AddStockByWeight, or the stored net
                // weight in AllAvailableTransactions — and is not read back from the row.
                TransactionID = lngTransactionID;
                TransactionWeight = decWeight;
            }
        }

        /// <summary>
        /// In-memory copy of one TRANSACTION row's quantity fields and JSON note. The allocation
        /// and clear methods change its properties and then call an UpdateCarton overload, which
        /// writes StockQty, StockConsumed, the serialized note and the sold flag back to the row
        /// with this TransactionID. Nothing reaches the database before that call.
        /// </summary>
        public class Carton
        {
            /// <summary>
            /// Taken from fldTransactionID and used as the key of every UPDATE. It becomes -1 when
            /// the reader returns NULL, and no row carries that key.
            /// </summary>
            public long TransactionID { get; set; }
            /// <summary>
            /// Units still available. The allocation loops keep it at 0 or more by clamping after
            /// each subtraction, and the clear methods add returned units back.
            /// </summary>
            public int  StockQty { get; set; }
            /// <summary>
            /// Units taken out of the row so far. Over-operations can push it above what the row
            /// originally held, and the clear methods floor it at 0.
            /// </summary>
            public int  StockConsumed { get; set; }
            /// <summary>
            /// Read from fldTransactionDateTime, or DateTime.MinValue when that is NULL. No
            /// UpdateCarton overload writes it back.
            /// </summary>
            public DateTime TransactionDateTime { get; set; }
            /// <summary>
            /// Deserialized from, and serialized back to, the NonTraceableNote column as JSON. It
            /// is never null after the reader constructor.
            /// </summary>
            public CartonNote TransactionNote { get; set; }
            /// <summary>
            /// Mirrors fldTransactionSold. The allocation loops set it when StockQty reaches 0, and
            /// the clear methods reset it when stock comes back.
            /// </summary>
            public bool TransactionSold { get; set; }

            /// <summary>
            /// Leaves TransactionNote null, unlike the reader constructor, so a carton built this
            /// way needs a note assigned before any allocation or update method touches it.
            /// </summary>
            public Carton()
            {
            }

            /// <summary>
            /// Maps one row of the carton queries in this class. The reader has to expose the
            /// columns and aliases those queries select, including StockQty and StockConsumed as
            /// their ISNULL results. NULL values become -1, 0, DateTime.MinValue, an empty note or
            /// false.
            /// </summary>
            public Carton(SqlDataReader sdrReader)
            {
                this.TransactionID          = Convert.IsDBNull(sdrReader["fldTransactionID"])       ? -1    : Convert.ToInt64(sdrReader["fldTransactionID"]);
                this.StockQty               = (!Convert.IsDBNull(sdrReader["StockQty"]))            ? Convert.ToInt16(sdrReader["StockQty"])    : 0;
                this.StockConsumed          = Convert.IsDBNull(sdrReader["StockConsumed"])          ? 0     : Convert.ToInt32(sdrReader["StockConsumed"]);
                this.TransactionDateTime    = Convert.IsDBNull(sdrReader["fldTransactionDateTime"]) ? DateTime.MinValue : Convert.ToDateTime(sdrReader["fldTransactionDateTime"]);
                // A NonTraceableNote holding the JSON text null deserializes to null. The check
                // below replaces that with an empty note, so callers can use TransactionNote
                // without a null check.
                this.TransactionNote        = Convert.IsDBNull(sdrReader["NonTraceableNote"])       ? new CartonNote() : JsonConvert.DeserializeObject<CartonNote>(sdrReader["NonTraceableNote"].ToString());
                this.TransactionSold        = (!Convert.IsDBNull(sdrReader["fldTransactionSold"]))  ? Convert.ToBoolean(sdrReader["fldTransactionSold"]) : false;
                if (TransactionNote == null)
                {
                    TransactionNote = new CartonNote();
                };
            }

            /// <summary>
            /// This method updates a carton with the relevant information catered to in this class.
            /// </summary>
            /// <param name="scConnection">The SQLConnection to the relevant database.</param>
            /// <returns>The amount of rows affected by the update.</returns>
            public int UpdateCarton(SqlConnection scConnection)
            {
                // Writes the four changed fields back to the row with this TransactionID outside
                // any transaction, leaving fldTrasnactionNote as it is. Returns the rows-affected
                // count: 1 when the row exists, 0 when it does not.
                int intCount = 0;

                string sql = "UPDATE [TRANSACTION] SET [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [NonTraceableNote] = @Note, [fldTransactionSold] = @TransactionSold WHERE [fldTransactionID] = @TransactionID;";
                using (SqlCommand command = new SqlCommand(sql, scConnection))
                {
                    command.Parameters.Add("@StockQty", SqlDbType.Int).Value            = this.StockQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value   = this.StockConsumed;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value           = JsonConvert.SerializeObject(this.TransactionNote);
                    command.Parameters.Add("@TransactionSold", SqlDbType.Bit).Value     = this.TransactionSold;
                    command.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value    = this.TransactionID;
                    intCount = command.ExecuteNonQuery();

                }
                return intCount;
            }

            /// <summary>
            /// This method updates a carton with the relevant information catered to in this class.
            /// </summary>
            /// <param name="scConnection">The SQLConnection to the relevant database.</param>
            /// <param name="strTransactionNote">The transaction note.</param>
            /// <returns>The amount of rows affected by the update.</returns>
            public int UpdateCarton(SqlConnection scConnection, string strTransactionNote)
            {
                // Same write as the first overload, and in addition overwrites fldTrasnactionNote
                // with strTransactionNote; the connection-only SubOp passes Subop here.
                int intCount = 0;

                string sql = "UPDATE [TRANSACTION] SET [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [NonTraceableNote] = @Note, [fldTransactionSold] = @TransactionSold, [fldTrasnactionNote] = @TransactionNote WHERE [fldTransactionID] = @TransactionID;";
                using (SqlCommand command = new SqlCommand(sql, scConnection))
                {
                    command.Parameters.Add("@StockQty", SqlDbType.Int).Value            = this.StockQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value   = this.StockConsumed;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value           = JsonConvert.SerializeObject(this.TransactionNote);
                    command.Parameters.Add("@TransactionSold", SqlDbType.Bit).Value     = this.TransactionSold;
                    command.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value    = this.TransactionID;
                    command.Parameters.Add("@TransactionNote", SqlDbType.NVarChar).Value = strTransactionNote;
                    intCount = command.ExecuteNonQuery();

                }
                return intCount;
            }

            /// <summary>
            /// This method updates a carton with the relevant information catered to in this class.
            /// </summary>
            /// <param name="scConnection">The SQLConnection to the relevant database.</param>
            /// <param name="stTransaction">The SQLTransaction.</param>
            /// <returns>The amount of rows affected by the update.</returns>
            public int UpdateCarton(SqlConnection scConnection, SqlTransaction stTransaction)
            {
                // Same write as the first overload, enlisted in stTransaction, so the change is
                // visible to later reads in that transaction and is undone by its rollback. Used
                // by the transactional Transfer.
                int intCount = 0;

                string sql = "UPDATE [TRANSACTION] SET [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [NonTraceableNote] = @Note, [fldTransactionSold] = @TransactionSold WHERE [fldTransactionID] = @TransactionID;";
                using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
                {
                    command.Parameters.Add("@StockQty", SqlDbType.Int).Value = this.StockQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value = this.StockConsumed;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(this.TransactionNote);
                    command.Parameters.Add("@TransactionSold", SqlDbType.Bit).Value = this.TransactionSold;
                    command.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = this.TransactionID;
                    intCount = command.ExecuteNonQuery();

                }
                return intCount;
            }

            /// <summary>
            /// This method updates a carton with the relevant information catered to in this class.
            /// </summary>
            /// <param name="scConnection">The SQLConnection to the relevant database.</param>
            /// <param name="stTransaction">The SQLTransaction.</param>
            /// <param name="strTransactionNote">The transaction note.</param>
            /// <returns>The amount of rows affected by the update.</returns>
            public int UpdateCarton(SqlConnection scConnection, SqlTransaction stTransaction, string strTransactionNote)
            {
                // Transactional write that also overwrites fldTrasnactionNote. The transactional
                // SubOp, ClearSubOp and ReduceStock use it with Subop, an empty string and the
                // caller's note respectively.
                int intCount = 0;

                string sql = "UPDATE [TRANSACTION] SET [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [NonTraceableNote] = @Note, [fldTransactionSold] = @TransactionSold, [fldTrasnactionNote] = @TransactionNote WHERE [fldTransactionID] = @TransactionID;";
                using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
                {
                    command.Parameters.Add("@StockQty", SqlDbType.Int).Value = this.StockQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value = this.StockConsumed;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(this.TransactionNote);
                    command.Parameters.Add("@TransactionSold", SqlDbType.Bit).Value = this.TransactionSold;
                    command.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = this.TransactionID;
                    command.Parameters.Add("@TransactionNote", SqlDbType.NVarChar).Value = strTransactionNote;
                    intCount = command.ExecuteNonQuery();

                }
                return intCount;
            }

            /// <summary>
            /// This method updates a carton with the relevant information catered to in this class.
            /// </summary>
            /// <param name="scConnection">The SQLConnection to the relevant database.</param>
            /// <param name="stTransaction">The SQLTransaction.</param>
            /// <param name="strTransactionNote">The transaction note.</param>
            /// <returns>The amount of rows affected by the update.</returns>
            public async Task<int> UpdateCartonAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strTransactionNote)
            {
                // Awaited form of the transactional write with the plain note, used by SubOpAsync.
                // Callers await each call before the next, so only one command is active on the
                // connection at a time.
                int intCount = 0;

                string sql = "UPDATE [TRANSACTION] SET [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [NonTraceableNote] = @Note, [fldTransactionSold] = @TransactionSold, [fldTrasnactionNote] = @TransactionNote WHERE [fldTransactionID] = @TransactionID;";
                using (SqlCommand command = new SqlCommand(sql, scConnection, stTransaction))
                {
                    command.Parameters.Add("@StockQty", SqlDbType.Int).Value = this.StockQty;
                    command.Parameters.Add("@StockConsumed", SqlDbType.Decimal).Value = this.StockConsumed;
                    command.Parameters.Add("@Note", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(this.TransactionNote);
                    command.Parameters.Add("@TransactionSold", SqlDbType.Bit).Value = this.TransactionSold;
                    command.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = this.TransactionID;
                    command.Parameters.Add("@TransactionNote", SqlDbType.NVarChar).Value = strTransactionNote;
                    intCount = await command.ExecuteNonQueryAsync();
                }
                return intCount;
            }
        }

        /// <summary>
        /// Structured history stored as JSON in NonTraceableNote: pick quantities per order,
        /// transfer quantities per source, sub-operation quantities per ID, and an append-only list
        /// of level changes. The lists start empty, so a note deserialized from JSON that lacks a
        /// list still has an empty one. The AddOrUpdate methods merge by key instead of adding
        /// duplicates, while ProductLevels may repeat.
        /// </summary>
        public class CartonNote
        {
            public List<Transfer> Transfers { get; set; } = new List<Transfer>();
            public List<SubOperation> SubOperations { get; set; } = new List<SubOperation>();
            public List<Order> Orders { get; set; } = new List<Order>();
            public List<ProductLevel> ProductLevels { get; set; } = new List<ProductLevel>();

            #region Methods

            /// <summary>
            /// Adds intQty to the entry for the order, creating the entry with that quantity on
            /// first use. A first pick of 3 and a later pick of 2 leave one entry of 5.
            /// </summary>
            public void AddOrUpdateOrder(long lngOrderID, int intQty)
            {
                Order existingOrder = Orders.FirstOrDefault(o => o.OrderID == lngOrderID);
                if(existingOrder == null)
                {
                    Orders.Add(new Order() { OrderID = lngOrderID, OrderQty = intQty });
                }
                else
                {
                    existingOrder.OrderQty += intQty;
                }
            }

            /// <summary>
            /// Keyed by source transaction ID. A repeat adds the quantity and overwrites the source
            /// location with the latest value given.
            /// </summary>
            public void AddOrUpdateTransfer(long lngTransactionID, int intQty, long lngFromLocationID)
            {
                Transfer existingTransfer = Transfers.FirstOrDefault(o => o.TransactionID == lngTransactionID);
                if (existingTransfer == null)
                {
                    Transfers.Add(new Transfer() { TransactionID = lngTransactionID, TransferQty = intQty, TransferFromLocationID = lngFromLocationID });
                }
                else
                {
                    existingTransfer.TransferFromLocationID = lngFromLocationID;
                    existingTransfer.TransferQty += intQty;
                }
            }

            /// <summary>
            /// Same merge rule, keyed by sub-op ID. Quantities only grow here; DecreaseSubOp and
            /// ClearSubOp are what lower them.
            /// </summary>
            public void AddOrUpdateSubOp(long lngSubOpID, int intQty)
            {
                SubOperation existingSubOp = SubOperations.FirstOrDefault(o => o.SubOpID == lngSubOpID);
                if (existingSubOp == null)
                {
                    SubOperations.Add(new SubOperation() { SubOpID = lngSubOpID, SubOperationQty = intQty});
                }
                else
                {
                    existingSubOp.SubOperationQty += intQty;
                }
            }

            /// <summary>
            /// Always appends a new entry; entries are neither merged nor totalled.
            /// </summary>
            public void AddProductLevel(bool blnIncrease, int intQty, long lngOperatorCode)
            {
                ProductLevels.Add(new ProductLevel() { Increase = blnIncrease, Qty = intQty, OperatorCode = lngOperatorCode });
            }

            /// <summary>
            /// Subtracts from the order's entry and removes the entry once it reaches 0 or below;
            /// an unknown order ID changes nothing. An entry of 5 minus 2 leaves 3, while 5 minus 5
            /// removes it.
            /// </summary>
            public void DecreaseOrder(long lngOrderID, int intQty)
            {
                Order existingOrder = Orders.FirstOrDefault(o => o.OrderID == lngOrderID);
                if (existingOrder != null)
                {
                    existingOrder.OrderQty -= intQty;
                    if (existingOrder.OrderQty <= 0)
                    {
                        Orders.Remove(existingOrder);
                    }
                }
            }

            /// <summary>
            /// Same rule for sub-ops; the over step of ClearSubOp uses it, so an entry it empties
            /// disappears from the note.
            /// </summary>
            public void DecreaseSubOp(long lngSubOpID, int intQty)
            {
                SubOperation existingSubOp = SubOperations.FirstOrDefault(o => o.SubOpID == lngSubOpID);
                if (existingSubOp != null)
                {
                    existingSubOp.SubOperationQty -= intQty;
                    if (existingSubOp.SubOperationQty <= 0)
                    {
                        SubOperations.Remove(existingSubOp);
                    }
                }
            }

            /// <summary>
            /// Returns 0 for an order with no entry; ClearPick then has nothing to return for that
            /// row.
            /// </summary>
            public int GetOrderQty(long lngOrderID)
            {
                Order existingOrder = Orders.FirstOrDefault(o => o.OrderID == lngOrderID);

                if (existingOrder == null)
                {
                    return 0;
                }
                return existingOrder.OrderQty;
            }

            /// <summary>
            /// Returns 0 for an unknown sub-op ID, and otherwise the entry's current quantity,
            /// which can be 0 or below only if the note was written that way.
            /// </summary>
            public int GetSubOpQty(long lngSubOpID)
            {
                SubOperation existingSubOp = SubOperations.FirstOrDefault(o => o.SubOpID == lngSubOpID);

                if (existingSubOp == null)
                {
                    return 0;
                }
                return existingSubOp.SubOperationQty;
            }


            #endregion
            #region Classes

            /// <summary>
            /// Serialized as {"OrderID":n,"OrderQty":m}. GetPickedCartons searches the note text
            /// for the "OrderID": part, so renaming this property changes which rows that query
            /// finds.
            /// </summary>
            public class Order
            {
                public long OrderID { get; set; }
                public int OrderQty { get; set; }
            }

            /// <summary>
            /// One source row of a transfer: how many units came from it and from which location.
            /// It lives in the new row's note, not in the source row's.
            /// </summary>
            public class Transfer
            {
                public long TransactionID { get; set; }
                public int TransferQty { get; set; }
                public long TransferFromLocationID { get; set; }

            }
            /// <summary>
            /// The SubOpID property name is the text GetSubOpCartons and GetCurrentSubOp search for
            /// with LIKE, so renaming it changes which rows those queries return.
            /// </summary>
            public class SubOperation
            {
                public long SubOpID { get; set; }
                public int SubOperationQty { get; set; }
            }

            /// <summary>
            /// Records one level change; ReduceStock writes Increase false with the units taken
            /// from the row and the operator code.
            /// </summary>
            public class ProductLevel
            {
                public long OperatorCode { get; set; }
                public int Qty { get; set; }
                public bool Increase { get; set; }
            }

            #endregion
        }
        #endregion
    }
}
