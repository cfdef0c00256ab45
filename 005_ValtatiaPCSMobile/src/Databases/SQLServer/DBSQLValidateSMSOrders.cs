/*
 * Stores and reads per-product validation results for orders in a ValidateOrders table that holds
 * one row per order and product. CreateTable builds that table, and because of its foreign key the
 * OrdersDetails table must already exist with a matching (OrderID, ProductID) key.
 * UpdateValidatedOrder writes a row from a ValidateSMSOrders object, inserting or updating as
 * needed. GetValidatedOrders reads an order's rows back into the same model, joined with
 * order-line and product data. Each method opens its own connection from the given connection
 * string and rethrows any failure to the caller.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLValidateSMSOrders
    {
        /// <summary>
        /// Runs a single CREATE TABLE statement and returns whatever ExecuteNonQuery reports. If
        /// the table already exists, the server rejects the statement and the exception reaches the
        /// caller, so this is meant to run once per database.
        /// </summary>
        public static int CreateTable(string strConnection)
        {
            int intReturnValue;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The composite primary key allows at most one validation row per order line.
                    // The foreign key makes any insert fail when OrdersDetails has no row with the
                    // same OrderID and ProductID, so order lines must be stored before they are
                    // validated.
                    string sqlCreateTable = "CREATE TABLE ValidateOrders " +
                                    "( " +
                                    "OrderID int NOT NULL, " +
                                    "ProductID int NOT NULL, " +
                                    "ValidatedQty decimal(20, 4) NOT NULL, " +
                                    "ValidatedWeight decimal(20, 4) NOT NULL, " +
                                    "Validated bit NOT NULL, " +
                                    "ValidateOrdersDateTime datetime NOT NULL, " +
                                    "OperatorCode smallint NOT NULL, " +
                                    "PRIMARY KEY(OrderID, ProductID), " +
                                    "FOREIGN KEY(OrderID, ProductID) REFERENCES OrdersDetails(OrderID, ProductID) " +
                                    ");";

                    using (SqlCommand scCommand = new SqlCommand(sqlCreateTable, scConnection))
                    {
                        intReturnValue = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturnValue;
        }

        /// <summary>
        /// Upserts one validation row keyed by the object's OrderID and ProductID and returns the
        /// count ExecuteNonQuery reports for the batch. The whole decision is made on the server in
        /// one round trip.
        /// </summary>
        public static int UpdateValidatedOrder(string strConnection, ValidateSMSOrders objOrder)
        {
            int intReturnValue = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // For a new pair, all seven columns are written. For an existing pair, only
                    // ValidatedQty, ValidatedWeight and Validated change, so
                    // ValidateOrdersDateTime and OperatorCode keep the values from the first save.
                    // For example, a second save of order 10, product 5 with a new quantity leaves
                    // the first save's time and operator in place.
                    string strSql = "IF NOT EXISTS (SELECT * FROM ValidateOrders WHERE OrderID = @OrderID AND ProductID = @ProductID) " +
                                    "BEGIN " +
                                    "INSERT INTO ValidateOrders (OrderID, ProductID, ValidatedQty, ValidatedWeight, Validated, ValidateOrdersDateTime, OperatorCode) " +
                                    "VALUES (@OrderID, @ProductID, @ValidatedQty, @ValidatedWeight, @Validated, @ValidateOrdersDateTime, @OperatorCode); " +
                                    "END ELSE " +
                                    "BEGIN " +
                                    "UPDATE ValidateOrders SET ValidatedQty = @ValidatedQty, " +
                                    "ValidatedWeight = @ValidatedWeight, " +
                                    "Validated = @Validated " +
                                    "WHERE OrderID = @OrderID AND ProductID = @ProductID; END";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // All seven parameters are bound every time, because the server needs them
                        // for the INSERT branch even when the UPDATE branch runs.
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = objOrder.OrderID;
                        scCommand.Parameters.Add("@ProductID", SqlDbType.Int).Value = objOrder.ProductID;
                        scCommand.Parameters.Add("@ValidatedQty", SqlDbType.Decimal).Value = objOrder.ValidatedQty;
                        scCommand.Parameters.Add("@ValidatedWeight", SqlDbType.Decimal).Value = objOrder.ValidatedWeight;
                        scCommand.Parameters.Add("@Validated", SqlDbType.Bit).Value = objOrder.Validated;
                        scCommand.Parameters.Add("@ValidateOrdersDateTime", SqlDbType.DateTime).Value = objOrder.ValidateOrdersDateTime;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.Int).Value = objOrder.OperatorCode;

                        intReturnValue = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intReturnValue;
        }

        /// <summary>
        /// Returns every validation row for one order. Each row is filled in with the order line's
        /// item type and quantity and the product's PLU code, description and replacement codes. An
        /// order with no rows gives an empty list, not null.
        /// </summary>
        public static List<ValidateSMSOrders> GetValidatedOrders(string strConnection, int intOrderID)
        {
            List<ValidateSMSOrders> lstReturnValue = new List<ValidateSMSOrders>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The inner joins leave out any validation row whose order line or product row
                    // is missing, so such rows never appear in the list.
                    string strSql = "SELECT V.[OrderID],V.[ProductID],[ValidatedQty],[ValidatedWeight],[Validated],[ValidateOrdersDateTime], [OperatorCode]," +
                                    "OD.[OrderItemType],P.[ProductPLUCode],P.[ProductReplacementCode1],P.[ProductReplacementCode2],OD.[ItemQuantity],P.[ProductDescription] FROM [ValidateOrders] AS V " +
                                    "INNER JOIN [OrdersDetails] AS OD ON OD.[OrderID] = V.[OrderID] AND OD.[ProductID] = V.[ProductID] " +
                                    "INNER JOIN [Product] AS P ON P.[ProductID] = V.[ProductID] " +
                                    "WHERE V.[OrderID] = @OrderID; ";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;

                        using (SqlDataReader reader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Numeric and boolean columns are turned into text with
                                        // ToString and then parsed by the Converters helpers,
                                        // while the date goes through Convert.ToDateTime directly.
                                        // ProductCode is taken from the ProductPLUCode column.
                                        ValidateSMSOrders item = new ValidateSMSOrders()
                                        {
                                            OrderID = Converters.ConvertToInteger(reader["OrderID"].ToString()),
                                            ProductID = Converters.ConvertToInteger(reader["ProductID"].ToString()),
                                            ValidatedQty = Converters.ConvertToDecimal(reader["ValidatedQty"].ToString()),
                                            ValidatedWeight = Converters.ConvertToDecimal(reader["ValidatedWeight"].ToString()),
                                            Validated = Converters.ConvertToBoolean(reader["Validated"].ToString()),
                                            ValidateOrdersDateTime = Convert.ToDateTime(reader["ValidateOrdersDateTime"]),
                                            OperatorCode = Converters.ConvertToInteger(reader["OperatorCode"].ToString()),
                                            ProductCode = reader["ProductPLUCode"].ToString(),
                                            ItemType = reader["OrderItemType"].ToString(),
                                            ItemQty = Converters.ConvertToDecimal(reader["ItemQuantity"].ToString()),
                                            ProductDescription = reader["ProductDescription"].ToString()
                                        };

                                        // Replacement codes are appended in a fixed order, code 1
                                        // before code 2, each only when the reader returns a
                                        // non-null value for it. If code 1 is skipped, code 2 sits
                                        // at index 0.
                                        if (reader["ProductReplacementCode1"] != null)
                                        {
                                            item.ProductReplacementCodes.Add(reader["ProductReplacementCode1"].ToString());
                                        }
                                        if (reader["ProductReplacementCode2"] != null)
                                        {
                                            item.ProductReplacementCodes.Add(reader["ProductReplacementCode2"].ToString());
                                        }
                                        lstReturnValue.Add(item);
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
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

            return lstReturnValue;
        }
    }
}
