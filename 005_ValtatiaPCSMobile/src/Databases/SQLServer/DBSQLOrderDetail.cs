/*
 * Reads and writes purchase order lines in the OrderDetail table through the SqlConnection and
 * SqlCommand types of the WebService namespace. The read queries join OrderDetail to PRODUCT by
 * product code and turn each row into an OrderDetail model. Some writes take a connection string
 * and open and close their own connection. Others run on a connection the caller has already
 * opened and keeps owning, so they can sit alongside the caller's other commands. Receiving
 * updates change only the received quantity and weight, while clearing zeroes both and removes the
 * matching ReceiveOrder and xStock rows. UpdateOrCreateOrderDetail either adds quantity to an
 * existing line for the product or inserts a new line, then reads the row back.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using System;
using System.Collections.Generic;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no fields, so every static method here is independent and shares nothing but the
    /// database.
    /// </summary>
    public class DBSQLOrderDetail
    {
        /// <summary>
        /// Returns the lines of one order, oldest OrderDetailDate first, or an empty list when the
        /// order has none. The caller must pass an open connection; it is neither opened nor closed
        /// here. The query uses inner joins to PRODUCT and ProductAdditional, so a line whose
        /// product code is missing from either table is left out of the list. Column mapping
        /// happens in the OrderDetail constructor, which also receives blnHideWeight.
        /// </summary>
        public static List<OrderDetail> GetOrderDetailsByOrderID(SqlConnection scConnection, Guid guiOrderID, bool blnHideWeight = false)
        {
            var lstOrderDetail = new List<OrderDetail>();
            // ISNULL makes a line whose ProductTraceble is null read as traceable (1).
            using (var objSQLCommand = new SqlCommand("SELECT [OrderDetailID], [OrderID], [OrderDetail].[ProductCode], [PRODUCT].fldProductDescription, [OrderDetailsUnitPrice], [OrderDetailsQTY], [OrderDetailsQTYReceived], [OrderDetailsQTYWeightReceived], [OrderDetailsItemType], [OrderDetailsItemWeightBase], [OrderDetailComplete], ISNULL([ProductTraceble], 1) AS ProductTraceble, [SaleOrderID], [OrderDetailTempurature], [BatchID] FROM [OrderDetail] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [OrderDetail].ProductCode INNER JOIN [ProductAdditional] ON [ProductAdditional].ProductCode = [OrderDetail].ProductCode WHERE [OrderID] = @OrderID ORDER BY [OrderDetailDate] ASC;", scConnection))
            {
                objSQLCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guiOrderID;
                using (var dbDataReader = objSQLCommand.ExecuteReader())
                {
                    try
                    {
                        if (dbDataReader.HasRows)
                        {
                            while (dbDataReader.Read())
                            {
                                // Builds one model per row while the reader is on that row; the
                                // constructor reads the columns named in the SELECT above.
                                var objOrderDetail = new OrderDetail(dbDataReader, blnHideWeight);
                                lstOrderDetail.Add(objOrderDetail);
                            }
                        }
                    }
                    finally
                    {
                        // Closing in finally ends the reader even when building a model throws,
                        // before the using block disposes it. This leaves the caller's shared
                        // connection ready for its next command.
                        dbDataReader.Close();
                    }
                }
            }
            return lstOrderDetail;
        }

        /// <summary>
        /// Opens its own connection from strConnection and writes the model's received quantity and
        /// received weight to the one row whose OrderDetailID matches. No other column changes. The
        /// result is the count from ExecuteNonQuery, which is 0 when no row has that ID.
        /// </summary>
        public static int UpdateOrderDetail(string strConnection, OrderDetail objOrderDetail)
        {
            var intRows = 0;
            try
            {
                using (var scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (var objSQLCommand = new SqlCommand("UPDATE [OrderDetail] SET [OrderDetailsQTYReceived] = @ReceivedQty, [OrderDetailsQTYWeightReceived] = @ReceivedWeight WHERE [OrderDetailID] = @OrderDetailID;", scConnection))
                    {
                        objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = objOrderDetail.OrderDetailID;
                        objSQLCommand.Parameters.Add("@ReceivedQty", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyReceived;
                        objSQLCommand.Parameters.Add("@ReceivedWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyWeightReceived;
                        intRows = objSQLCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        /// <summary>
        /// Does the same update as the connection-string overload but on the caller's open
        /// connection. It neither opens nor closes that connection, so it can be called repeatedly
        /// inside one caller-managed session.
        /// </summary>
        public static int UpdateOrderDetail(SqlConnection scConnection, OrderDetail objOrderDetail)
        {
            var intRows = 0;
            try
            {
                using (var objSQLCommand = new SqlCommand("UPDATE [OrderDetail] SET [OrderDetailsQTYReceived] = @ReceivedQty, [OrderDetailsQTYWeightReceived] = @ReceivedWeight WHERE [OrderDetailID] = @OrderDetailID;", scConnection))
                {
                    objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = objOrderDetail.OrderDetailID;
                    objSQLCommand.Parameters.Add("@ReceivedQty", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyReceived;
                    objSQLCommand.Parameters.Add("@ReceivedWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyWeightReceived;
                    intRows = objSQLCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        /// <summary>
        /// Like UpdateOrderDetail, and also overwrites OrderDetailsQTY with the model's
        /// OrderDetailQty. It sets that value outright; it does not add to the stored amount as
        /// UpdateOrCreateOrderDetail does. For example, stored 10 and model 4 leaves 4.
        /// </summary>
        public static int UpdateOrderDetailAll(SqlConnection scConnection, OrderDetail objOrderDetail)
        {
            var intRows = 0;
            try
            {
                using (var objSQLCommand = new SqlCommand("UPDATE [OrderDetail] SET [OrderDetailsQTYReceived] = @ReceivedQty, [OrderDetailsQTYWeightReceived] = @ReceivedWeight, [OrderDetailsQTY] = @OrderDetailsQTY WHERE [OrderDetailID] = @OrderDetailID;", scConnection))
                {
                    objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = objOrderDetail.OrderDetailID;
                    objSQLCommand.Parameters.Add("@ReceivedQty", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyReceived;
                    objSQLCommand.Parameters.Add("@ReceivedWeight", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQtyWeightReceived;
                    objSQLCommand.Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = objOrderDetail.OrderDetailQty;
                    intRows = objSQLCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        /// <summary>
        /// Undoes receiving for one line in a single batch on its own connection. It resets the
        /// line's received quantity and weight to zero. It deletes the ReceiveOrder rows for that
        /// order and product, and the xStock rows whose purchase order number and product code
        /// match. The order ID comes from objOrderDetail while the purchase number comes from
        /// objOrder, so the caller must pass an Order and OrderDetail that belong together. intRows
        /// is whatever ExecuteNonQuery reports for the whole batch.
        /// </summary>
        public static int ClearOrderDetail(string strConnection, Order objOrder, OrderDetail objOrderDetail)
        {
            int intRows;
            try
            {
                using (var scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // All three statements share the @ProductCode parameter, so the deletions are
                    // limited to the same product as the cleared line.
                    using (var objSQLCommand = new SqlCommand("UPDATE [OrderDetail] SET [OrderDetailsQTYReceived] = @ReceivedQty, [OrderDetailsQTYWeightReceived] = @ReceivedWeight WHERE [OrderDetailID] = @OrderDetailID; " +
                                                              "DELETE FROM ReceiveOrder WHERE OrderID = @OrderID AND ProductCode = @ProductCode; " +
                                                              "DELETE FROM xStock WHERE StockPurchaseOrderNumber = @PurchaseNumber AND ProductCode = @ProductCode; ", scConnection))
                    {
                        objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = objOrderDetail.OrderDetailID;
                        objSQLCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = objOrderDetail.OrderID;
                        objSQLCommand.Parameters.Add("@PurchaseNumber", SqlDbType.NVarChar).Value = objOrder.OrderNumber;
                        objSQLCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objOrderDetail.ProductCode;
                        // Both received values are forced to zero here instead of being taken from
                        // the model.
                        objSQLCommand.Parameters.Add("@ReceivedQty", SqlDbType.Decimal).Value = 0d;
                        objSQLCommand.Parameters.Add("@ReceivedWeight", SqlDbType.Decimal).Value = 0d;
                        intRows = objSQLCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        /// <summary>
        /// Inserts one complete OrderDetail row on its own connection, with every column supplied
        /// by the caller, including the new row's ID. A duplicate ID or an unknown order makes the
        /// insert fail, and the rethrow passes that failure up.
        /// </summary>
        public static int InsertOrderDetail(string strConnection, Guid gOrderDetailID, Guid gOrderID, string strProductCode, decimal decUnitPrice, decimal decQtyReceived, decimal decWeightReceived,
            string strNote, decimal decOrderQty, string strType, Boolean blnWeightBase, Boolean blnPicked, Boolean blnTax, DateTime dteDate, Boolean blnComplete,
            Boolean blnCommitted, Boolean blnAveCalc, decimal decEstUnit, Boolean blnUpdatePrice)
        {
            int intRows = 0;
            try
            {
                using (var scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (var objSQLCommand = new SqlCommand("INSERT INTO [OrderDetail] ([OrderDetailID],[OrderID],[ProductCode],[OrderDetailsUnitPrice], " +
                                                              "[OrderDetailsQTYReceived],[OrderDetailsItemNote],[OrderDetailsQTYWeightReceived], " +
                                                              "[OrderDetailsQTY],[OrderDetailsItemType],[OrderDetailsItemWeightBase], " +
                                                              "[OrderDetailsItemPicked],[OrderDetailsItemTax],[OrderDetailDate],[OrderDetailComplete], " +
                                                              "[OrderDetailCommitted],[OrderDetailIsAveCalc],[OrderDetailEstUnit],[OrderDetailUpdatePrice]) " +
                                                              "VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderDetailsUnitPrice, @OrderDetailsQTYReceived, @OrderDetailsItemNote, @OrderDetailsQTYWeightReceived, " +
                                                              "@OrderDetailsQTY, @OrderDetailsItemType, @OrderDetailsItemWeightBase, " +
                                                              "@OrderDetailsItemPicked, @OrderDetailsItemTax, @OrderDetailDate, @OrderDetailComplete, " +
                                                              "@OrderDetailCommitted, @OrderDetailIsAveCalc, @OrderDetailEstUnit, @OrderDetailUpdatePrice);", scConnection))
                    {
                        objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = gOrderDetailID;
                        objSQLCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID;
                        objSQLCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        objSQLCommand.Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = decUnitPrice;
                        objSQLCommand.Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = decQtyReceived;
                        objSQLCommand.Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = strNote;
                        objSQLCommand.Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = decWeightReceived;
                        objSQLCommand.Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = decOrderQty;
                        objSQLCommand.Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = strType;
                        objSQLCommand.Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = blnWeightBase;
                        objSQLCommand.Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = blnPicked;
                        objSQLCommand.Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = blnTax;
                        // The line date is the caller's dteDate, not the server clock;
                        // UpdateOrCreateOrderDetail instead uses CURRENT_TIMESTAMP.
                        objSQLCommand.Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = dteDate;
                        objSQLCommand.Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = blnComplete;
                        objSQLCommand.Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = blnCommitted;
                        objSQLCommand.Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = blnAveCalc;
                        objSQLCommand.Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = decEstUnit;
                        objSQLCommand.Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = blnUpdatePrice;
                        intRows = objSQLCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        /// <summary>
        /// Does the same insert as the connection-string overload, but on a connection the caller
        /// has opened and still owns.
        /// </summary>
        public static int InsertOrderDetail(SqlConnection scConnection, Guid gOrderDetailID, Guid gOrderID, string strProductCode, decimal decUnitPrice, decimal decQtyReceived, decimal decWeightReceived,
            string strNote, decimal decOrderQty, string strType, Boolean blnWeightBase, Boolean blnPicked, Boolean blnTax, DateTime dteDate, Boolean blnComplete,
            Boolean blnCommitted, Boolean blnAveCalc, decimal decEstUnit, Boolean blnUpdatePrice)
        {
            int intRows = 0;
            try
            {
                using (var objSQLCommand = new SqlCommand("INSERT INTO [OrderDetail] ([OrderDetailID],[OrderID],[ProductCode],[OrderDetailsUnitPrice], " +
                                                          "[OrderDetailsQTYReceived],[OrderDetailsItemNote],[OrderDetailsQTYWeightReceived], " +
                                                          "[OrderDetailsQTY],[OrderDetailsItemType],[OrderDetailsItemWeightBase], " +
                                                          "[OrderDetailsItemPicked],[OrderDetailsItemTax],[OrderDetailDate],[OrderDetailComplete], " +
                                                          "[OrderDetailCommitted],[OrderDetailIsAveCalc],[OrderDetailEstUnit],[OrderDetailUpdatePrice]) " +
                                                          "VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderDetailsUnitPrice, @OrderDetailsQTYReceived, @OrderDetailsItemNote, @OrderDetailsQTYWeightReceived, " +
                                                          "@OrderDetailsQTY, @OrderDetailsItemType, @OrderDetailsItemWeightBase, " +
                                                          "@OrderDetailsItemPicked, @OrderDetailsItemTax, @OrderDetailDate, @OrderDetailComplete, " +
                                                          "@OrderDetailCommitted, @OrderDetailIsAveCalc, @OrderDetailEstUnit, @OrderDetailUpdatePrice);", scConnection))
                {
                    objSQLCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = gOrderDetailID;
                    objSQLCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID;
                    objSQLCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    objSQLCommand.Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = decUnitPrice;
                    objSQLCommand.Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = decQtyReceived;
                    objSQLCommand.Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = strNote;
                    objSQLCommand.Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = decWeightReceived;
                    objSQLCommand.Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = decOrderQty;
                    objSQLCommand.Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = strType;
                    objSQLCommand.Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = blnWeightBase;
                    objSQLCommand.Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = blnPicked;
                    objSQLCommand.Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = blnTax;
                    objSQLCommand.Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = dteDate;
                    objSQLCommand.Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = blnComplete;
                    objSQLCommand.Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = blnCommitted;
                    objSQLCommand.Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = blnAveCalc;
                    objSQLCommand.Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = decEstUnit;
                    objSQLCommand.Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = blnUpdatePrice;
                    intRows = objSQLCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRows;
        }

        public static OrderDetail UpdateOrCreateOrderDetail(SqlConnection scConnection, Guid gOrderID, string strProductCode, Boolean blnProductWeightBase, string strOrderDetailsItemType, decimal decQty, decimal decOrderDetailsUnitPrice, decimal decOrderDetailEstUnit = 1)
        {
            OrderDetail objOrderDetail = null;

            using (var objSQLCommand = new SqlCommand("IF EXISTS(SELECT * FROM [OrderDetail] WHERE [ProductCode] = @ProductCode AND [OrderID] = @OrderID) " +
                                                          "BEGIN " +
                                                          "UPDATE [OrderDetail] SET [OrderDetailsQTY] = [OrderDetailsQTY] + @Qty WHERE [ProductCode] = @ProductCode AND [OrderID] = @OrderID; " +
                                                          "SELECT * FROM [OrderDetail] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [OrderDetail].ProductCode WHERE [ProductCode] = @ProductCode AND [OrderID] = @OrderID; " +
                                                          "END " +
                                                          "ELSE " +
                                                          "BEGIN " +
                                                          "DECLARE @OrderDetailID AS uniqueidentifier = NEWID(); " +
                                                          "INSERT INTO [OrderDetail] ([OrderDetailID],[OrderID],[ProductCode],[OrderDetailsUnitPrice], " +
                                                          "[OrderDetailsQTYReceived],[OrderDetailsItemNote],[OrderDetailsQTYWeightReceived], " +
                                                          "[OrderDetailsQTY],[OrderDetailsItemType],[OrderDetailsItemWeightBase], " +
                                                          "[OrderDetailsItemPicked],[OrderDetailsItemTax],[OrderDetailDate],[OrderDetailComplete], " +
                                                          "[OrderDetailCommitted],[OrderDetailIsAveCalc],[OrderDetailEstUnit],[OrderDetailUpdatePrice]) " +
                                                          "VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderDetailsUnitPrice, 0, '', 0, " +
                                                          "@Qty, @OrderDetailsItemType, @ProductWeightBase, 0, @ProductTaxable, CURRENT_TIMESTAMP, 0, 0, 0, @OrderDetailEstUnit, 0); " +
                                                          "SELECT * FROM [OrderDetail] INNER JOIN [PRODUCT] ON [PRODUCT].fldProductCode = [OrderDetail].ProductCode WHERE [OrderDetailID] = @OrderDetailID; " +
                                                          "END ", scConnection))
            {
                objSQLCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID;
                objSQLCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                objSQLCommand.Parameters.Add("@Qty", SqlDbType.Decimal).Value = decQty;
                objSQLCommand.Parameters.Add("@ProductWeightBase", SqlDbType.Bit).Value = blnProductWeightBase;
                objSQLCommand.Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = strOrderDetailsItemType;
                objSQLCommand.Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = decOrderDetailsUnitPrice;
                objSQLCommand.Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = decOrderDetailEstUnit;
                // The tax flag comes from the local App.Database product lookup rather than from
                // SQL Server. A product not found locally is inserted as not taxable.
                var product = App.Database.GetProductByCode(strProductCode);
                objSQLCommand.Parameters.Add("@ProductTaxable", SqlDbType.Bit).Value = product != null && product.ProductTaxable;
                using (var dbDataReader = objSQLCommand.ExecuteReader())
                {
                    try
                    {
                        // Only the first row of whichever SELECT ran is read.
                        if (dbDataReader.HasRows && dbDataReader.Read())
                        {
                            // Only these fields are filled from the row. Other OrderDetail
                            // properties, such as the traceable flag, sale order and batch that
                            // GetOrderDetailsByOrderID reads, keep their defaults. Values go
                            // through ToString before conversion, so a null column becomes an
                            // empty string, which Convert cannot parse.
                            objOrderDetail = new OrderDetail()
                            {
                                OrderDetailID = new Guid(dbDataReader["OrderDetailID"].ToString()),
                                OrderID = new Guid(dbDataReader["OrderID"].ToString()),
                                ProductCode = dbDataReader["ProductCode"].ToString(),
                                ProductDescription = dbDataReader["fldProductDescription"].ToString(),
                                OrderDetailUnitPrice = Convert.ToDecimal(dbDataReader["OrderDetailsUnitPrice"].ToString()),
                                OrderDetailQty = Convert.ToDecimal(dbDataReader["OrderDetailsQTY"].ToString()),
                                OrderDetailQtyReceived = Convert.ToDecimal(dbDataReader["OrderDetailsQTYReceived"].ToString()),
                                OrderDetailQtyWeightReceived = Convert.ToDecimal(dbDataReader["OrderDetailsQTYWeightReceived"].ToString()),
                                OrderDetailItemType = dbDataReader["OrderDetailsItemType"].ToString(),
                                OrderDetailWeightBase = Convert.ToBoolean(dbDataReader["OrderDetailsItemWeightBase"].ToString()),
                                OrderDetailComplete = Convert.ToBoolean(dbDataReader["OrderDetailComplete"].ToString())
                            };
                        }
                    }
                    finally
                    {
                        // The reader is closed in finally so the caller's connection is not left
                        // with an open reader if mapping throws.
                        dbDataReader.Close();
                    }
                }
            }
            // Null here means the query returned no row to map.
            return objOrderDetail;
        }
    }
}
