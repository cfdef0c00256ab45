/*
 * Reads and writes rows of the xScanLog table, and reads orders grouped by freight company, over a
 * connection the caller supplies; no method here opens or closes it. Lookups come in two shapes:
 * single-row fetches that return null when nothing matches, and list fetches that return an empty
 * list, with every carton query adding the filter fldTransactionID < 0. Each scan-log row is
 * mapped by xScanLog.FromReader, so any change to the selected columns must also be handled there.
 * Writes are an Update that builds its SET list from parameter names, plus three inserts that
 * differ in whether the row is tied to an order or a sub-operation and whether a transaction is
 * enlisted.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// A stateless holder of static data-access methods; each call creates its own command and
    /// reader and disposes them before it returns.
    /// </summary>
    public class DBSQLXScanLog
    {
        /// <summary>
        /// Returns every scan-log row for the order whose fldTransactionID is negative, in the
        /// order the server returns them; an order with no such rows yields an empty list, never
        /// null.
        /// </summary>
        public static List<xScanLog> GetCartonLogs(SqlConnection scConnection, long lngOrderID)
        {
            string strQry = "SELECT * FROM [xScanLog] WHERE [OrderID] = @OrderID AND [fldTransactionID] < 0;";

            List<xScanLog> lstLogs = new List<xScanLog>();

            try
            {
                using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
                {
                    // The order ID is bound as a BigInt parameter rather than written into the SQL
                    // text, so the statement text stays the same for every order.
                    cmdQry.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                    using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                    {
                        try
                        {
                            // Rows are read only when the reader reports some; each Read advances
                            // one row and FromReader maps the current one, so the list keeps the
                            // server's row order.
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    lstLogs.Add(xScanLog.FromReader(sdrReader));
                                }
                            }
                        }
                        finally { sdrReader.Close(); }
                    }
                }
            }
            catch (Exception ex) { throw ex; }

            // The list is returned even when empty, so callers can iterate it without a null
            // check.
            return lstLogs;
        }
        /// <summary>
        /// Fetches one scan-log row by its ID, or null if none exists; TOP(1) caps the result at a
        /// single row.
        /// </summary>
        public static xScanLog GetScanLog(SqlConnection scConnection, Guid gScanLogID)
        {
            string strQry = "SELECT TOP(1) * FROM [xScanLog] WHERE [ScanLogID] = @ScanLogID;";
            xScanLog objScanLog = null;

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        // When there are no rows, objScanLog stays null; otherwise only the first
                        // row is read and mapped.
                        if (sdrReader.HasRows && sdrReader.Read())
                            objScanLog = xScanLog.FromReader(sdrReader);
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return objScanLog;
        }
        /// <summary>
        /// Overload of the order-based carton lookup that is keyed by ScanLogID instead; the list
        /// holds only rows with that ID whose fldTransactionID is negative, or is empty.
        /// </summary>
        public static List<xScanLog> GetCartonLogs(SqlConnection scConnection, Guid gScanLogID)
        {
            string strQry = "SELECT * FROM [xScanLog] WHERE [ScanLogID] = @ScanLogID AND [fldTransactionID] < 0;";

            List<xScanLog> lstLogs = new List<xScanLog>();

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows)
                        {
                            while (sdrReader.Read())
                            {
                                lstLogs.Add(xScanLog.FromReader(sdrReader));
                            }
                        }
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return lstLogs;
        }
        /// <summary>
        /// Finds the first scan-log row for an order, calendar day, machine name and product code,
        /// where strType is matched against the ProductCode column; returns null when nothing
        /// matches.
        /// </summary>
        public static xScanLog GetScanLog(SqlConnection scConnection, long lngOrderID, DateTime dtScanLogDate, string strMatchineName, string strType)
        {
            // CONVERT(date, ...) drops the time of day from the stored timestamp, so the match is
            // by calendar day: a row logged at 08:05 matches a call made with 17:40 on the same
            // day.
            string strQry = "SELECT TOP(1) * FROM [xScanLog] WHERE [OrderID] = @OrderID AND CONVERT(date, [ScanLogDate]) = @ScanLogDate AND [ScanLogMachine] = @MatchineName AND [ProductCode] = @Type;";
            xScanLog objScanLog = null;

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;
                // .Date zeroes the time part on the client side as well, in line with the
                // Date-typed parameter.
                cmdQry.Parameters.Add("@ScanLogDate", SqlDbType.Date).Value = dtScanLogDate.Date;
                cmdQry.Parameters.Add("@MatchineName", SqlDbType.NVarChar).Value = strMatchineName;
                cmdQry.Parameters.Add("@Type", SqlDbType.NVarChar).Value = strType;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows && sdrReader.Read())
                            objScanLog = xScanLog.FromReader(sdrReader);
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return objScanLog;
        }
        /// <summary>
        /// List form of the four-key lookup above that keeps only rows whose fldTransactionID is
        /// negative; the list is empty when none match.
        /// </summary>
        public static List<xScanLog> GetCartonLogs(SqlConnection scConnection, long lngOrderID, DateTime dtScanLogDate, string strMatchineName, string strType)
        {
            string strQry = "SELECT * FROM [xScanLog] WHERE [OrderID] = @OrderID AND CONVERT(date, [ScanLogDate]) = @ScanLogDate AND [ScanLogMachine] = @MatchineName AND [ProductCode] = @Type AND [fldTransactionID] < 0;";
            List<xScanLog> lstLogs = new List<xScanLog>();

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;
                cmdQry.Parameters.Add("@ScanLogDate", SqlDbType.Date).Value = dtScanLogDate.Date;
                cmdQry.Parameters.Add("@MatchineName", SqlDbType.NVarChar).Value = strMatchineName;
                cmdQry.Parameters.Add("@Type", SqlDbType.NVarChar).Value = strType;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows)
                        {
                            while (sdrReader.Read())
                            {
                                lstLogs.Add(xScanLog.FromReader(sdrReader));
                            }
                        }
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return lstLogs;
        }
        /// <summary>
        /// Updates columns of one scan-log row and returns the number of rows affected, which is 0
        /// when no row has that ID. Each SqlParameter names its own target column: the parameter
        /// name without its '@' becomes the column name.
        /// </summary>
        public static int Update(SqlConnection scConnection, Guid gScanLogID, params SqlParameter[] aspParams)
        {
            // Holds one 'column = parameter' fragment for each parameter passed in.
            List<string> lstCols = new List<string>();
            int intRes = 0;

            try
            {
                foreach (SqlParameter spParam in aspParams)
                {
                    // A name without '@' would not match a placeholder in the SQL text, so it is
                    // rejected with an AlertException before any SQL is sent.
                    if (!spParam.ParameterName.StartsWith("@"))
                        throw new AlertException("Parameter name missing leading '@'. Parameter: " + spParam.ParameterName);

                    // Example: a parameter named @ProductQty yields the fragment [ProductQty] =
                    // @ProductQty.
                    lstCols.Add("[" + spParam.ParameterName.TrimStart('@') + "] = " + spParam.ParameterName);
                }

                // With @ProductQty and @ProductWgt the statement reads UPDATE [xScanLog] SET
                // [ProductQty] = @ProductQty, [ProductWgt] = @ProductWgt WHERE [ScanLogID] =
                // @ScanLogID. At least one parameter is required, because the SET list is built
                // only from them.
                string strQry = "UPDATE [xScanLog] SET " + string.Join(", ", lstCols.ToArray()) + " WHERE [ScanLogID] = @ScanLogID;";

                using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
                {
                    // A thirty-second timeout, set on this command only.
                    cmdQry.CommandTimeout = 30;
                    cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;
                    // The caller's parameters are attached as given, so their types and values are
                    // exactly what gets written; the name @ScanLogID is already taken by the row
                    // key added above.
                    cmdQry.Parameters.AddRange(aspParams);
                    intRes = cmdQry.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRes;
        }

        /// <summary>
        /// Lists the orders checked out on the given day, grouped by freight company description,
        /// where each FrieghtOrders holds one description and the IDs of its orders. The inner join
        /// leaves out any order whose FreightCompanyID matches no FreightCompany row.
        /// </summary>
        public static List<FrieghtOrders> GetFreightOrders(SqlConnection scConnection, DateTime dtDate)
        {
            // The ORDER BY makes the groups come out in description order and brings the rows of
            // one company together.
            string strQry = "SELECT FreightCompany.FreightCompanyDescription, Orders.OrderID, Orders.OrderCheckoutDate FROM Orders INNER JOIN FreightCompany ON FreightCompany.FreightCompanyID = Orders.FreightCompanyID " +
                " WHERE (Orders.OrderCheckoutDate = @Date) ORDER BY FreightCompany.FreightCompanyDescription;";

            List<FrieghtOrders> lstOrders = new List<FrieghtOrders>();
            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@Date", SqlDbType.Date).Value = dtDate.Date;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows)
                        {
                            while (sdrReader.Read())
                            {
                                // A linear search for an existing group with the same description;
                                // FirstOrDefault yields null when there is none, and IndexOf(null)
                                // then gives -1. Example: rows (A,1), (A,2), (B,3) give group A
                                // with orders 1 and 2, then group B with order 3.
                                var intGroupIndex = lstOrders.IndexOf(lstOrders.FirstOrDefault(o => o.FreightCompanyDescription == sdrReader["FreightCompanyDescription"].ToString()));
                                if (intGroupIndex > -1)
                                {
                                    // OrderID is read as text and converted through
                                    // Converters.ConvertToLong before it is added to the existing
                                    // group.
                                    lstOrders[intGroupIndex].Orders.Add(Helpers.Converters.ConvertToLong(sdrReader["OrderID"].ToString()));
                                }
                                else {
                                    // The first row for a description starts a new group; this
                                    // relies on a new FrieghtOrders already having an Orders list
                                    // that can be added to.
                                    var foFreightOrders = new FrieghtOrders();
                                    foFreightOrders.FreightCompanyDescription = sdrReader["FreightCompanyDescription"].ToString();
                                    foFreightOrders.Orders.Add(Helpers.Converters.ConvertToLong(sdrReader["OrderID"].ToString()));

                                    lstOrders.Add(foFreightOrders);
                                }
                            }
                        }
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return lstOrders;
        }
        /// <summary>
        /// Returns the freight company description for one order, or an empty string when the order
        /// is missing or has no matching FreightCompany row.
        /// </summary>
        public static string GetFreightOrder(SqlConnection scConnection, long lngOrderID)
        {
            string strQry = "SELECT FreightCompany.FreightCompanyDescription FROM Orders INNER JOIN FreightCompany ON FreightCompany.FreightCompanyID = Orders.FreightCompanyID " +
                " WHERE (Orders.OrderID = @OrderID)";

            string strFreightCompanyDescription = "";
            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;

                using (SqlDataReader sdrReader = cmdQry.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows && sdrReader.Read())
                            strFreightCompanyDescription = sdrReader["FreightCompanyDescription"].ToString();
                    }
                    finally { sdrReader.Close(); }
                }
            }

            return strFreightCompanyDescription;
        }

        /// <summary>
        /// Inserts one scan-log row tied to an order through OrderID. It returns gScanLogID when
        /// the insert affected a row and Guid.Empty otherwise; the ID comes from the caller and is
        /// not generated here.
        /// </summary>
        public static Guid Insert(SqlConnection scConnection, Guid gScanLogID, DateTime dtScanLogDate, string strProductCode, decimal decProductQty, decimal decProductWgt, string strScanLogMachine, Guid gScanLogGroup, decimal decScanLogGroupID, DateTime dtScanLogExpDate, long lngOrderID, long lngTransactionID)
        {
            string strQry = "INSERT INTO [xScanLog] ([ScanLogID],[ScanLogDate],[ProductCode],[ProductQty],[ProductWgt], [ScanLogMachine],[ScanLogGroup],[ScanLogGroupID],[ScanLogExpDate],[OrderID],[fldTransactionID])" +
                " VALUES(@ScanLogID, @ScanLogDate, @ProductCode, @ProductQty, @ProductWgt, @ScanLogMachine, @ScanLogGroup, @ScanLogGroupID, @ScanLogExpDate, @OrderID, @fldTransactionID);";

            Guid gRes = Guid.Empty;

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;
                // The scan date and expiry date are sent as full DateTime values, time of day
                // included, unlike the date-only lookups above.
                cmdQry.Parameters.Add("@ScanLogDate", SqlDbType.DateTime).Value = dtScanLogDate;
                cmdQry.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                cmdQry.Parameters.Add("@ProductQty", SqlDbType.Decimal).Value = decProductQty;
                cmdQry.Parameters.Add("@ProductWgt", SqlDbType.Decimal).Value = decProductWgt;
                cmdQry.Parameters.Add("@ScanLogMachine", SqlDbType.NVarChar).Value = strScanLogMachine;
                cmdQry.Parameters.Add("@ScanLogGroup", SqlDbType.UniqueIdentifier).Value = gScanLogGroup;
                cmdQry.Parameters.Add("@ScanLogGroupID", SqlDbType.Decimal).Value = decScanLogGroupID;
                cmdQry.Parameters.Add("@ScanLogExpDate", SqlDbType.DateTime).Value = dtScanLogExpDate;
                cmdQry.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID;
                cmdQry.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                if (cmdQry.ExecuteNonQuery() > 0)
                    gRes = gScanLogID;
            }

            return gRes;
        }
        /// <summary>
        /// The same insert as Insert, except that the row is tied to a sub-operation through
        /// fldSubOperationID and OrderID is not written.
        /// </summary>
        public static Guid InsertSubOp(SqlConnection scConnection, Guid gScanLogID, DateTime dtScanLogDate, string strProductCode, decimal decProductQty, decimal decProductWgt, string strScanLogMachine, Guid gScanLogGroup, decimal decScanLogGroupID, DateTime dtScanLogExpDate, long lngfldSubOperationID, long lngTransactionID)
        {
            string strQry = "INSERT INTO [xScanLog] ([ScanLogID],[ScanLogDate],[ProductCode],[ProductQty],[ProductWgt], [ScanLogMachine],[ScanLogGroup],[ScanLogGroupID],[ScanLogExpDate],[fldSubOperationID],[fldTransactionID])" +
                " VALUES(@ScanLogID, @ScanLogDate, @ProductCode, @ProductQty, @ProductWgt, @ScanLogMachine, @ScanLogGroup, @ScanLogGroupID, @ScanLogExpDate, @fldSubOperationID, @fldTransactionID);";

            Guid gRes = Guid.Empty;

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection))
            {
                cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;
                cmdQry.Parameters.Add("@ScanLogDate", SqlDbType.DateTime).Value = dtScanLogDate;
                cmdQry.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                cmdQry.Parameters.Add("@ProductQty", SqlDbType.Decimal).Value = decProductQty;
                cmdQry.Parameters.Add("@ProductWgt", SqlDbType.Decimal).Value = decProductWgt;
                cmdQry.Parameters.Add("@ScanLogMachine", SqlDbType.NVarChar).Value = strScanLogMachine;
                cmdQry.Parameters.Add("@ScanLogGroup", SqlDbType.UniqueIdentifier).Value = gScanLogGroup;
                cmdQry.Parameters.Add("@ScanLogGroupID", SqlDbType.Decimal).Value = decScanLogGroupID;
                cmdQry.Parameters.Add("@ScanLogExpDate", SqlDbType.DateTime).Value = dtScanLogExpDate;
                cmdQry.Parameters.Add("@fldSubOperationID", SqlDbType.BigInt).Value = lngfldSubOperationID;
                cmdQry.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                if (cmdQry.ExecuteNonQuery() > 0)
                    gRes = gScanLogID;
            }

            return gRes;
        }
        /// <summary>
        /// Transactional form of InsertSubOp: the command is created on scConnection within
        /// stTransaction, so the new row commits or rolls back together with the rest of that
        /// transaction.
        /// </summary>
        public static Guid InsertSubOp(SqlConnection scConnection, SqlTransaction stTransaction, Guid gScanLogID, DateTime dtScanLogDate, string strProductCode, decimal decProductQty, decimal decProductWgt, string strScanLogMachine, Guid gScanLogGroup, decimal decScanLogGroupID, DateTime dtScanLogExpDate, long lngfldSubOperationID, long lngTransactionID)
        {
            string strQry = "INSERT INTO [xScanLog] ([ScanLogID],[ScanLogDate],[ProductCode],[ProductQty],[ProductWgt], [ScanLogMachine],[ScanLogGroup],[ScanLogGroupID],[ScanLogExpDate],[fldSubOperationID],[fldTransactionID])" +
                " VALUES(@ScanLogID, @ScanLogDate, @ProductCode, @ProductQty, @ProductWgt, @ScanLogMachine, @ScanLogGroup, @ScanLogGroupID, @ScanLogExpDate, @fldSubOperationID, @fldTransactionID);";

            Guid gRes = Guid.Empty;

            using (SqlCommand cmdQry = new SqlCommand(strQry, scConnection, stTransaction))
            {
                cmdQry.Parameters.Add("@ScanLogID", SqlDbType.UniqueIdentifier).Value = gScanLogID;
                cmdQry.Parameters.Add("@ScanLogDate", SqlDbType.DateTime).Value = dtScanLogDate;
                cmdQry.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                cmdQry.Parameters.Add("@ProductQty", SqlDbType.Decimal).Value = decProductQty;
                cmdQry.Parameters.Add("@ProductWgt", SqlDbType.Decimal).Value = decProductWgt;
                cmdQry.Parameters.Add("@ScanLogMachine", SqlDbType.NVarChar).Value = strScanLogMachine;
                cmdQry.Parameters.Add("@ScanLogGroup", SqlDbType.UniqueIdentifier).Value = gScanLogGroup;
                cmdQry.Parameters.Add("@ScanLogGroupID", SqlDbType.Decimal).Value = decScanLogGroupID;
                cmdQry.Parameters.Add("@ScanLogExpDate", SqlDbType.DateTime).Value = dtScanLogExpDate;
                cmdQry.Parameters.Add("@fldSubOperationID", SqlDbType.BigInt).Value = lngfldSubOperationID;
                cmdQry.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                if (cmdQry.ExecuteNonQuery() > 0)
                    gRes = gScanLogID;
            }

            return gRes;
        }
    }
}
