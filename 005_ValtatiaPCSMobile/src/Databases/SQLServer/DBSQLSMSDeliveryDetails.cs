/*
 * Reads and creates delivery detail rows, and matches the items ordered for a delivery against
 * transaction and pallet records held in a second database. One connection serves the delivery,
 * order, company and product tables, and the other serves the TRANSACTION and PalletDetails
 * tables. GetDeliveryOrders joins the two: it reads each order line for a delivery, pulls serial
 * and pallet numbers out of the line's free-text note with ReturnSerialNumbers, and keeps only
 * those still lacking a validated date. The remaining methods return raw rows or DataTables for
 * one side or across both, or insert a new DeliveryDetails row. Methods that take a SqlConnection
 * use it as given and never open it, so callers pass connections that are already open.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using static Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLGeneral;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Every member except the parameterless constructor is static, so the class is used without an
    /// instance; it derives from DBSQLGeneral, whose GetInt, GetString, GetBoolean and InsertAsync
    /// helpers it calls.
    /// </summary>
    public class DBSQLSMSDeliveryDetails : DBSQLGeneral
    {
        #region Methods

        #region Private Methods

        /// <summary>
        /// Extracts the comma-separated numbers that follow strKey (for example "SERIAL NO") in an
        /// order item note, returning an empty list when the key is absent. Matching is
        /// case-sensitive, so a note with lower-case labels yields nothing. Trace for key "SERIAL
        /// NO" and note "SERIAL NOS: 123, 456 PALLET NO: 9": the text is cut before "PALLET NO",
        /// the labels, S, E and colons are stripped to leave "123, 456", and the result is [123,
        /// 456].
        /// </summary>
        private static List<long> ReturnSerialNumbers(string strKey, string strNote)
        {
            List<long> lstSerialNumbers = new List<long>();
            string strWorkingString = strNote.Trim();
            // Accepts both the singular label "KEY:" and, failing that, the plural "KEYS:";
            // intSerials is where the label starts.
            int intSerials = strWorkingString.IndexOf(strKey + ":");
            if (intSerials < 0)
            {
                intSerials = strWorkingString.IndexOf(strKey + "S:");
            }
            if (intSerials < 0) return lstSerialNumbers;
            // A note can hold both a serial section and a pallet section; the other label is cut
            // off only when it comes after this one, so the other section's numbers do not leak
            // into this list. When the other label comes first, everything from this label to the
            // end is kept.
            if (strKey == "SERIAL NO")
            {
                int intPallets = strWorkingString.IndexOf("PALLET NO");
                if (intPallets > intSerials)
                {
                    // Removing text after intSerials leaves everything before it unchanged, so
                    // intSerials stays valid for the Substring below.
                    strWorkingString = strWorkingString.Remove(intPallets);
                }
            }
            else
            {
                int intSerialNO = strWorkingString.IndexOf("SERIAL NO");
                if (intSerialNO > intSerials)
                {
                    strWorkingString = strWorkingString.Remove(intSerialNO);
                }
            }
            // Drops everything before the label so the text starts at "SERIAL NO:" or "PALLET
            // NOS:" and so on.
            strWorkingString = strWorkingString.Substring(intSerials);
            // After removing the key, a trailing S from the plural label remains; the next
            // replacements remove every S, E and colon anywhere in the remaining text, not only in
            // the label, leaving just the list of values.
            strWorkingString = strWorkingString.Trim().Replace(strKey, "");
            strWorkingString = strWorkingString.Trim().Replace("S", "");
            strWorkingString = strWorkingString.Trim().Replace("E", "");
            strWorkingString = strWorkingString.Trim().Replace(":", "");
            strWorkingString = strWorkingString.Trim();
            // Each comma-separated item is converted on its own; the code treats a negative result
            // from ConvertToLong as a failed conversion.
            string[] strSerialNumbers = strWorkingString.Split(',');
            foreach (string strSerial in strSerialNumbers)
            {
                long lngSerialNumber = strSerial.Trim().ConvertToLong();
                if (lngSerialNumber < 0)
                {
                    // When a whole item doesn't convert, only its first space-separated token is
                    // retried, so an item such as "123 BOX" can still give 123; items whose first
                    // token fails too are skipped silently.
                    string[] strResults = strSerial.Trim().Split(' ');
                    if (strResults.Length > 0)
                    {
                        lngSerialNumber = strResults[0].ConvertToLong();
                        if (lngSerialNumber > -1)
                        {
                            lstSerialNumbers.Add(lngSerialNumber);
                        }
                    }
                }
                else
                {
                    lstSerialNumbers.Add(lngSerialNumber);
                }
            }

            return lstSerialNumbers;
        }

        #endregion Private Methods

        #region Public Methods

        public DBSQLSMSDeliveryDetails()
        {
            #region Description

            /*
            Initializes a new instance of the DBSQLSMSDeliveryDetails class.
            */

            #endregion Description
        }

        /// <summary>
        /// Builds one SMSDeliveryDetails from the row the reader is currently on; the caller must
        /// already have called Read and got true. Columns are looked up by name, so the query must
        /// return every named column.
        /// </summary>
        public static SMSDeliveryDetails FromReader(SqlDataReader dr)
        {
            return new SMSDeliveryDetails
            {
                DeliveryID = GetInt(dr, "DeliveryID"),
                OrderID = GetInt(dr, "OrderID"),
                DeliveryPriority = GetInt(dr, "DeliveryPriority"),
                DeliveryInstructions = GetString(dr, "DeliveryInstructions"),
                Uploaded = GetBoolean(dr, "Uploaded"),
                DeliveryDetailsID = GetInt(dr, "DeliveryDetailsID"),
                Updated = GetBoolean(dr, "Updated"),
                DeliveryDetailsNote = GetString(dr, "DeliveryDetailsNote")
            };
        }

        /// <summary>
        /// Returns every DeliveryDetails row for the delivery, one object per row, or an empty list
        /// when there are none.
        /// </summary>
        public static List<SMSDeliveryDetails> GetDeliveries(SqlConnection scConnection, int intDeliveryID)
        {
            List<SMSDeliveryDetails> list = new List<SMSDeliveryDetails>();
            string strQuery = "SELECT * FROM [DeliveryDetails] WHERE [DeliveryID] = @DeliveryID;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@DeliveryID", intDeliveryID));

                    // The reader is closed in the finally block and disposed again by the using
                    // block; both happen before the list is returned.
                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    list.Add(FromReader(dr));
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return list;
        }

        /// <summary>
        /// Returns the single DeliveryDetails row for a delivery and order pair, or null when none
        /// exists. When several rows match, only the first one read is used. There is no catch
        /// block, so database errors reach the caller unchanged.
        /// </summary>
        public static async Task<SMSDeliveryDetails> GetDeliveryDetailAsync(SqlConnection scConnection, int intDeliveryID, int intOrderID)
        {
            SMSDeliveryDetails sdDelivery = null;
            string strQuery = "SELECT * FROM [DeliveryDetails] WHERE [DeliveryID] = @DeliveryID AND [OrderID] = @OrderID;";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add(new SqlParameter("@DeliveryID", intDeliveryID));
                scCommand.Parameters.Add(new SqlParameter("@OrderID", intOrderID));

                using (SqlDataReader dr = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (dr.Read())
                        {
                            sdDelivery = FromReader(dr);
                        }
                    }
                    finally
                    {
                        dr.Close();
                    }
                }
            }

            return sdDelivery;
        }

        /// <summary>
        /// Returns those IDs from lstTransactions whose TRANSACTION row has no delivery validated
        /// date yet; IDs that are already validated or have no row at all are left out. The IN list
        /// is built by joining the values, so the list must be non-empty: an empty list yields "IN
        /// ()", which SQL Server rejects, and GetDeliveryOrders checks Count before calling.
        /// </summary>
        public static List<long> GetUnvalidatedTransactions(SqlConnection scConnection, List<long> lstTransactions)
        {
            List<long> ltnValidated = new List<long>();
            string strQuery = "SELECT [fldTransactionID] FROM [TRANSACTION] WHERE [fldTransactionDeliveryValidatedDate] IS NULL AND [fldTransactionID] IN (" + string.Join(",", lstTransactions) + ");";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    // The ID is read through its string form and converted back to
                                    // long rather than cast from the column type.
                                    ltnValidated.Add(dr["fldTransactionID"].ToString().ConvertToLong());
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return ltnValidated;
        }

        /// <summary>
        /// Returns those pallet IDs from lstPallets that have at least one linked transaction with
        /// no delivery validated date. A pallet with several such transactions appears once because
        /// of the GROUP BY; a pallet whose transactions are all validated, or that has no
        /// PalletDetails row, is left out. As with transactions, lstPallets must be non-empty.
        /// </summary>
        public static List<long> GetUnvalidatedPallets(SqlConnection scConnection, List<long> lstPallets)
        {
            List<long> lstValidated = new List<long>();
            string strQuery = "SELECT pd.[fldPalletID] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE t.[fldTransactionDeliveryValidatedDate] IS NULL AND pd.[fldPalletID] IN (" + string.Join(",", lstPallets) + ") GROUP BY pd.[fldPalletID];";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstValidated.Add(dr["fldPalletID"].ToString().ConvertToLong());
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstValidated;
        }

        /// <summary>
        /// Gathers, per order in a delivery, the picked quantity and the serial and pallet numbers
        /// from the order line notes that are still unvalidated. Rows come from scConnectionSMS,
        /// while the lookups against transactions and pallets run on scConnectionPCS during the
        /// read; they need that second connection because the reader still holds the first one
        /// open. Orders appear in the order their first line was read.
        /// </summary>
        public static List<OrderSerials> GetDeliveryOrders(SqlConnection scConnectionSMS, SqlConnection scConnectionPCS, int intDeliveryID)
        {
            List<OrderSerials> lstOrders = new List<OrderSerials>();
            List<DeliveryValidated> lstDelivered = new List<DeliveryValidated>();
            string strQuery = "SELECT o.[OrderID], p.[ProductPLUCode], p.[ProductDescription], od.[OrderItemNote], od.[OrderItemQuantity] FROM [DeliveryDetails] dd INNER JOIN [Orders] o ON o.[OrderID] = dd.[OrderID] INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE dd.[DeliveryID] = @DeliveryID;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnectionSMS))
                {
                    scCommand.Parameters.Add(new SqlParameter("@DeliveryID", intDeliveryID));

                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    // One reader row is one order line, so an order with several
                                    // lines is read several times and merged below.
                                    int intOrderID = dr["OrderID"].ToString().ConvertToInteger();
                                    // The quantity is converted as a decimal and cast to int,
                                    // which truncates toward zero: 2.9 becomes 2.
                                    int intQuantity = (int)dr["OrderItemQuantity"].ToString().ConvertToDecimal();
                                    string strProductCode = dr["ProductPLUCode"].ToString();
                                    string strDescription = dr["ProductDescription"].ToString();
                                    // The same note is parsed twice, once per label; see
                                    // ReturnSerialNumbers for how each section is isolated.
                                    List<long> lstSerials = ReturnSerialNumbers("SERIAL NO", dr["OrderItemNote"].ToString());
                                    List<long> lstPallets = ReturnSerialNumbers("PALLET NO", dr["OrderItemNote"].ToString());

                                    // Skipping the lookup for an empty list avoids building an
                                    // empty IN clause; serial numbers here are compared with
                                    // transaction IDs.
                                    if (lstSerials.Count > 0)
                                    {
                                        lstSerials = GetUnvalidatedTransactions(scConnectionPCS, lstSerials);
                                    }

                                    if (lstPallets.Count > 0)
                                    {
                                        lstPallets = GetUnvalidatedPallets(scConnectionPCS, lstPallets);
                                    }

                                    GetValidatedTransactions(scConnectionPCS, intOrderID);

                                    // Merging by OrderID: for an order with lines of quantity 5
                                    // and 3, the first line creates the entry with 5 and its
                                    // lists, and the second raises OrderPickedQty to 8 and appends
                                    // its serials and pallets. Appending keeps duplicates when two
                                    // lines name the same number.
                                    OrderSerials osOrder = lstOrders.FirstOrDefault(o => o.OrderID == intOrderID);
                                    if (osOrder == null)
                                    {
                                        osOrder = new OrderSerials
                                        {
                                            OrderID = intOrderID,
                                            OrderPickedQty = intQuantity,
                                            SerialNos = lstSerials,
                                            PalletIDs = lstPallets
                                        };

                                        lstOrders.Add(osOrder);
                                    }
                                    else
                                    {
                                        osOrder.OrderPickedQty += intQuantity;
                                        osOrder.SerialNos.AddRange(lstSerials);
                                        osOrder.PalletIDs.AddRange(lstPallets);
                                    }

                                    DeliveryValidated dlvDelivery = lstDelivered.FirstOrDefault(d => d.OrderID == intOrderID && d.ProductCode == strProductCode);
                                    if (dlvDelivery == null)
                                    {
                                        dlvDelivery = new DeliveryValidated
                                        {
                                            OrderID = intOrderID,
                                            ProductCode = strProductCode,
                                            ProductDescription = strDescription,
                                            PickedQty = intQuantity
                                        };

                                        lstDelivered.Add(dlvDelivery);
                                    }
                                    else
                                    {
                                        dlvDelivery.PickedQty += intQuantity;
                                    }
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstOrders;
        }

        /// <summary>
        /// Counts, per product code, the transactions recorded as validated against this order,
        /// giving one DeliveryValidated per product code with ValidatedQty set. The INNER JOIN on
        /// Product drops transactions whose product code has no product row, so they are not
        /// counted.
        /// </summary>
        public static List<DeliveryValidated> GetValidatedTransactions(SqlConnection scConnection, int intOrderID)
        {
            List<DeliveryValidated> lstTransactions = new List<DeliveryValidated>();
            string strQuery = "SELECT t.[fldProductCode], COUNT(t.[fldTransactionID]) AS [ValidatedQty] FROM [TRANSACTION] t INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode] WHERE t.[fldTransactionDeliveryValidatedOrderID] = @OrderID AND t.[fldTransactionDeliveryValidatedDate] IS NOT NULL GROUP BY t.[fldProductCode];";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@OrderID", intOrderID));

                    using (SqlDataReader dr = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    lstTransactions.Add(new DeliveryValidated
                                    {
                                        OrderID = intOrderID,
                                        ProductCode = dr["fldProductCode"].ToString(),
                                        ValidatedQty = dr["ValidatedQty"].ToString().ConvertToInteger()
                                    });
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstTransactions;
        }

        /// <summary>
        /// Returns the same per-order-line rows that GetDeliveryOrders reads, unparsed, as a
        /// DataTable: order ID, product code and description, note and quantity for every order in
        /// the delivery.
        /// </summary>
        public static async Task<DataTable> GetOrdersAsync(SqlConnection scConnectionSMS, int intDeliveryID)
        {
            DataTable dtbReturn = new DataTable();
            string strQuery = "SELECT o.[OrderID], p.[ProductPLUCode], p.[ProductDescription], od.[OrderItemNote], od.[OrderItemQuantity] FROM [DeliveryDetails] dd INNER JOIN [Orders] o ON o.[OrderID] = dd.[OrderID] INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] WHERE dd.[DeliveryID] = @DeliveryID;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnectionSMS))
                {
                    scCommand.Parameters.Add(new SqlParameter("@DeliveryID", intDeliveryID));

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Lists each order line of the delivery together with any matching sold transactions from
        /// the second database, as a DataTable. Because of the LEFT JOIN an order line with no
        /// matching transaction still appears once with null transaction columns, while a line with
        /// three matching transactions appears three times. Lines whose product code equals
        /// strExclude, compared case-insensitively through UPPER, are left out; by default that is
        /// "FREIGHT".
        /// </summary>
        public static async Task<DataTable> GetOrderCartonsAsync(SqlConnection scConnectionSMS, SqlConnection scConnectionPCS, int intDeliveryID, string strExclude = "FREIGHT")
        {
            DataTable dtbReturn = new DataTable();
            // The second database is addressed by name through a three-part name, taken from
            // scConnectionPCS.Database with any "]" doubled so the name stays inside its brackets;
            // both databases must therefore be reachable from the first connection's server. A
            // transaction matches on product code, order ID and being sold, and must be either
            // unvalidated or validated against this same delivery, so transactions validated for
            // another delivery are excluded.
            string strQuery = "SELECT o.[OrderID], o.[OrderNo], p.[ProductPLUCode], p.[ProductDescription], od.[OrderItemQuantity], [fldTransactionID], [fldTransactionDeliveryValidatedOrderID] AS [ValidatedOrderID], [fldTransactionDeliveryValidatedDeliveryID] AS [DeliveryID], [fldTransactionDeliveryValidatedDate] AS [ValidatedDate], c.CompanyName, [fldTransactionPieces] FROM [DeliveryDetails] dd INNER JOIN [Orders] o ON o.[OrderID] = dd.[OrderID] INNER JOIN [Company] c ON c.[CompanyID] = o.[CompanyID] INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] LEFT JOIN [" + scConnectionPCS.Database.Replace("]", "]]") + "].dbo.[TRANSACTION] t ON t.[fldTransactionSold] = 1 AND p.[ProductPLUCode] = t.[fldProductCode] AND t.[fldTransactionOrderID] = o.[OrderID] AND (t.[fldTransactionDeliveryValidatedDeliveryID] = @DeliveryID OR t.[fldTransactionDeliveryValidatedDeliveryID] IS NULL) WHERE dd.[DeliveryID] = @DeliveryID AND UPPER(p.[ProductPLUCode]) <> UPPER(@ExcludeCode);";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnectionSMS))
                {
                    scCommand.Parameters.Add(new SqlParameter("@DeliveryID", intDeliveryID));
                    scCommand.Parameters.Add(new SqlParameter("@ExcludeCode", strExclude));

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Returns the sold transactions from lstTransactions whose note contains the order ID,
        /// with their product code and validation details. lstTransactions must be non-empty, since
        /// it is joined into an IN clause.
        /// </summary>
        public static async Task<DataTable> GetTransactionsAsync(SqlConnection scConnection, List<long> lstTransactions, int intOrderID)
        {
            DataTable dtbReturn = new DataTable();
            string strQuery = "SELECT [fldTransactionID], [fldProductCode], [fldTransactionDeliveryValidatedOrderID] AS [OrderID], [fldTransactionDeliveryValidatedDate] AS [ValidatedDate] FROM [TRANSACTION] WHERE [fldTransactionID] IN (" + string.Join(",", lstTransactions) + ") AND [fldTrasnactionNote] LIKE @OrderID AND [fldTransactionSold] = 1;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // The parameter is a LIKE pattern; order 42 becomes "%42%", which matches
                    // wherever those digits appear anywhere in the note.
                    scCommand.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value = "%" + intOrderID.ToString() + "%";

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Same as the overload above but without an ID list, so it returns every sold transaction
        /// whose note contains the order ID, and it also returns the delivery the transaction was
        /// validated against.
        /// </summary>
        public static async Task<DataTable> GetTransactionsAsync(SqlConnection scConnection, int intOrderID)
        {
            DataTable dtbReturn = new DataTable();
            string strQuery = "SELECT [fldTransactionID], [fldProductCode], [fldTransactionDeliveryValidatedOrderID] AS [OrderID], [fldTransactionDeliveryValidatedDeliveryID] AS [DeliveryID], [fldTransactionDeliveryValidatedDate] AS [ValidatedDate] FROM [TRANSACTION] WHERE [fldTrasnactionNote] LIKE @OrderID AND [fldTransactionSold] = 1;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value = "%" + intOrderID.ToString() + "%";

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Returns one row per pallet and transaction for the pallets in lstPallets whose sold
        /// transactions have notes containing the order ID, with product description and validation
        /// details. The GROUP BY over every selected column collapses duplicate rows from the
        /// joins. lstPallets must be non-empty.
        /// </summary>
        public static async Task<DataTable> GetPalletsAsync(SqlConnection scConnection, List<long> lstPallets, int intOrderID)
        {
            DataTable dtbReturn = new DataTable();
            string strQuery = "SELECT pd.[fldPalletID], t.[fldTransactionID], t.[fldProductCode], p.[fldProductDescription], t.[fldTransactionDeliveryValidatedDate] AS [ValidatedDate], t.[fldTransactionDeliveryValidatedOrderID] AS [OrderID] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode] WHERE pd.[fldPalletID] IN (" + string.Join(",", lstPallets) + ") AND t.[fldTrasnactionNote] LIKE @OrderID AND t.[fldTransactionSold] = 1 GROUP BY pd.[fldPalletID], t.[fldTransactionID], t.[fldProductCode], p.[fldProductDescription], t.[fldTransactionDeliveryValidatedDate], t.[fldTransactionDeliveryValidatedOrderID], t.[fldTrasnactionNote];";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value = "%" + intOrderID.ToString() + "%";

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Same as the overload above but without a pallet list: every pallet holding a sold
        /// transaction whose note contains the order ID, matched with the same "%id%" substring
        /// pattern.
        /// </summary>
        public static async Task<DataTable> GetPalletsAsync(SqlConnection scConnection, int intOrderID)
        {
            DataTable dtbReturn = new DataTable();
            string strQuery = "SELECT pd.[fldPalletID], t.[fldTransactionID], t.[fldProductCode], p.[fldProductDescription], t.[fldTransactionDeliveryValidatedDate] AS [ValidatedDate], t.[fldTransactionDeliveryValidatedOrderID] AS [OrderID] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] INNER JOIN [Product] p ON p.[fldProductCode] = t.[fldProductCode] WHERE t.[fldTrasnactionNote] LIKE @OrderID AND t.[fldTransactionSold] = 1 GROUP BY pd.[fldPalletID], t.[fldTransactionID], t.[fldProductCode], p.[fldProductDescription], t.[fldTransactionDeliveryValidatedDate], t.[fldTransactionDeliveryValidatedOrderID], t.[fldTrasnactionNote];";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value = "%" + intOrderID.ToString() + "%";

                    using (SqlDataTableReader dtrReader = new SqlDataTableReader(scCommand))
                    {
                        dtbReturn = await dtrReader.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbReturn;
        }

        /// <summary>
        /// Inserts a DeliveryDetails row for the delivery and order through a connection string,
        /// with priority 1, empty instructions and the Uploaded, Updated and DeliveryComplete flags
        /// false, and returns whatever InsertAsync returns.
        /// </summary>
        public static async Task<object> NewAsync(string strConnection, int intDeliveryID, int intOrderID)
        {
            return await DBSQLGeneral.InsertAsync(strConnection, "DeliveryDetails",
                new SqlParameter("@DeliveryID", intDeliveryID),
                new SqlParameter("@OrderID", intOrderID),
                new SqlParameter("@DeliveryPriority", 1),
                new SqlParameter("@DeliveryInstructions", ""),
                new SqlParameter("@Uploaded", false),
                new SqlParameter("@Updated", false),
                new SqlParameter("@DeliveryComplete", false)
                );
        }

        /// <summary>
        /// Same insert and defaults as the overload above, but run on a connection the caller
        /// already holds, for example one shared with other statements.
        /// </summary>
        public static async Task<object> NewAsync(SqlConnection scConnection, int intDeliveryID, int intOrderID)
        {
            return await DBSQLGeneral.InsertAsync(scConnection, "DeliveryDetails",
                new SqlParameter("@DeliveryID", intDeliveryID),
                new SqlParameter("@OrderID", intOrderID),
                new SqlParameter("@DeliveryPriority", 1),
                new SqlParameter("@DeliveryInstructions", ""),
                new SqlParameter("@Uploaded", false),
                new SqlParameter("@Updated", false),
                new SqlParameter("@DeliveryComplete", false)
                );
        }

        #endregion Public Methods

        #endregion Methods
    }
}
