/*
 * Reads and checks the PalletRemote rows of one pallet against a SQL Server database, each row
 * being one carton with its serial, product code, dates, pieces and weight. Every method is a
 * static, self-contained query. The overloads that take a connection string open and close their
 * own connection; the others run on a connection the caller has already opened, and enlist in it
 * where a SqlTransaction is passed. Most queries come in pairs that differ only by a supplier
 * filter: a NULL or empty PalletRemoteSupplierCode marks cartons with no supplier, and a given
 * code matches that supplier exactly. Each reader is closed before its method returns, so several
 * of these calls can follow one another on one connection.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no fields or state, so every helper is called on the class and depends only on its
    /// arguments and the connection it is given.
    /// </summary>
    public class DBSQLPalletRemote
    {
        /// <summary>
        /// Loads every carton of the pallet whatever its supplier code, joined to PRODUCT for the
        /// EAN barcode and weight-base flag. A carton whose product code has no PRODUCT row is
        /// dropped by the inner join. It opens its own connection from the string, so it runs
        /// outside any transaction the caller holds.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotes(string strConnection, long lngPalletID)
        {
            List<PalletRemote> aPallets = new List<PalletRemote>();
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                // The connection lives only for this call; the using block disposes it even if the
                // query or a row constructor throws before the explicit Close below is reached.
                scConnection.Open();
                // The select list, including the two PRODUCT columns, is what the PalletRemote
                // constructor receives from the reader for each row.
                using (SqlCommand scCommand = new SqlCommand(@"SELECT PalletRemoteID, PalletRemotePalletID, PalletRemoteSerial, PalletRemoteProductCode, PalletRemoteDate, PalletRemoteExpDate, PalletRemotePieces, PalletRemoteWeight, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductWeightBase, PalletRemoteExternalSerial FROM PalletRemote INNER JOIN PRODUCT ON PalletRemote.PalletRemoteProductCode = PRODUCT.fldProductCode WHERE (PalletRemotePalletID = @PalletID);", scConnection))
                {
                    // The pallet ID is bound as Decimal here and in Exists, but as BigInt in the
                    // check methods further down; either way the long value is passed in full.
                    scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;

                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // When the query returns no rows the loop is skipped and an empty
                            // list, never null, is returned.
                            if (drReader.HasRows == true)
                            {
                                while (drReader.Read() == true)
                                {
                                    // One PalletRemote is built from the reader's current row, so
                                    // the reader must stay on that row until the constructor
                                    // returns; the order of the list is whatever order the server
                                    // returns the rows in.
                                    aPallets.Add(new PalletRemote(drReader));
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
            return aPallets;
        }

        /// <summary>
        /// Uses a connection the caller has opened and leaves it open. Unlike the connection-string
        /// overload, it returns only cartons with a NULL or empty supplier code.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotes(SqlConnection scConnection, long lngPalletID)
        {
            List<PalletRemote> aPallets = new List<PalletRemote>();
            using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteID, PalletRemotePalletID, PalletRemoteSerial, PalletRemoteProductCode, PalletRemoteDate, PalletRemoteExpDate, PalletRemotePieces, PalletRemoteWeight, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductWeightBase, PalletRemoteExternalSerial, PalletRemoteExternalSerial FROM PalletRemote INNER JOIN PRODUCT ON PalletRemote.PalletRemoteProductCode = PRODUCT.fldProductCode WHERE PalletRemotePalletID = @PalletID AND (PalletRemoteSupplierCode IS NULL OR PalletRemoteSupplierCode = '');", scConnection))
            {
                // Only the pallet ID is parameterised; the supplier condition is fixed in the SQL
                // text.
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drReader.HasRows == true)
                        {
                            while (drReader.Read() == true)
                            {
                                aPallets.Add(new PalletRemote(drReader));
                            }
                        }
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return aPallets;
        }

        /// <summary>
        /// Transaction form of the no-supplier query. ADO.NET requires a command on a connection
        /// with a pending local transaction to carry that transaction, so callers inside a
        /// transaction must use this overload rather than the one above.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotes(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            List<PalletRemote> aPallets = new List<PalletRemote>();
            using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteID, PalletRemotePalletID, PalletRemoteSerial, PalletRemoteProductCode, PalletRemoteDate, PalletRemoteExpDate, PalletRemotePieces, PalletRemoteWeight, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductWeightBase, PalletRemoteExternalSerial FROM PalletRemote INNER JOIN PRODUCT ON PalletRemote.PalletRemoteProductCode = PRODUCT.fldProductCode WHERE PalletRemotePalletID = @PalletID AND (PalletRemoteSupplierCode IS NULL OR PalletRemoteSupplierCode = '');", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drReader.HasRows == true)
                        {
                            while (drReader.Read() == true)
                            {
                                aPallets.Add(new PalletRemote(drReader));
                            }
                        }
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return aPallets;
        }

        /// <summary>
        /// Returns only cartons whose supplier code equals strSupplierCode. A carton with a NULL
        /// code never matches, and an empty string matches cartons stored with an empty code but
        /// not those stored as NULL.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotesBySupplier(SqlConnection scConnection, long lngPalletID, string strSupplierCode)
        {
            List<PalletRemote> aPallets = new List<PalletRemote>();
            using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteID, PalletRemotePalletID, PalletRemoteSerial, PalletRemoteProductCode, PalletRemoteDate, PalletRemoteExpDate, PalletRemotePieces, PalletRemoteWeight, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductWeightBase, PalletRemoteExternalSerial FROM PalletRemote INNER JOIN PRODUCT ON PalletRemote.PalletRemoteProductCode = PRODUCT.fldProductCode WHERE PalletRemotePalletID = @PalletID AND PalletRemoteSupplierCode = @SupplierCode;", scConnection))
            {
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;
                // Bound as NVarChar, so whether the comparison ignores case or trailing spaces
                // depends on the column's collation on the server.
                scCommand.Parameters.Add("@SupplierCode", System.Data.SqlDbType.NVarChar).Value = strSupplierCode;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drReader.HasRows == true)
                        {
                            while (drReader.Read() == true)
                            {
                                aPallets.Add(new PalletRemote(drReader));
                            }
                        }
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return aPallets;
        }

        /// <summary>
        /// Same supplier filter and result as the overload above, but the command is enlisted in
        /// stTransaction, so it can run while that transaction is open.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotesBySupplier(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, string strSupplierCode)
        {
            List<PalletRemote> aPallets = new List<PalletRemote>();
            using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteID, PalletRemotePalletID, PalletRemoteSerial, PalletRemoteProductCode, PalletRemoteDate, PalletRemoteExpDate, PalletRemotePieces, PalletRemoteWeight, PRODUCT.fldProductEANBarcode, PRODUCT.fldProductWeightBase, PalletRemoteExternalSerial FROM PalletRemote INNER JOIN PRODUCT ON PalletRemote.PalletRemoteProductCode = PRODUCT.fldProductCode WHERE PalletRemotePalletID = @PalletID AND PalletRemoteSupplierCode = @SupplierCode;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;
                scCommand.Parameters.Add("@SupplierCode", System.Data.SqlDbType.NVarChar).Value = strSupplierCode;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (drReader.HasRows == true)
                        {
                            while (drReader.Read() == true)
                            {
                                aPallets.Add(new PalletRemote(drReader));
                            }
                        }
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return aPallets;
        }

        /// <summary>
        /// Picks the query from the supplier code. Only the exact empty string selects the
        /// no-supplier query; any other value, null included, goes to the supplier query. For
        /// example, "" returns cartons with a NULL or empty code, while "S01" returns cartons whose
        /// code is S01.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotes(SqlConnection scConnection, long lngPalletID, string strSupplierCode)
        {
            if (strSupplierCode != "")
            {
                return GetPalletRemotesBySupplier(scConnection, lngPalletID, strSupplierCode);
            }

            return GetPalletRemotes(scConnection, lngPalletID);
        }

        /// <summary>
        /// Same dispatch as the overload above, with both branches enlisted in stTransaction.
        /// </summary>
        public static List<PalletRemote> GetPalletRemotes(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, string strSupplierCode)
        {
            if (strSupplierCode != "")
            {
                return GetPalletRemotesBySupplier(scConnection, stTransaction, lngPalletID, strSupplierCode);
            }

            return GetPalletRemotes(scConnection, stTransaction, lngPalletID);
        }

        #region Insert
        /// <summary>
        /// Runs the insert statement stored as the application resource InsertRemotePallet on its
        /// own connection. It returns the long found in the first column of the first row the
        /// statement yields, or -1 when the statement yields no row. The operator code and device
        /// name are read from AppSettings.Instance, so AppSettings.Instance.Operator must be
        /// non-null before this is called.
        /// </summary>
        public static long InsertPallet(string strConnection, long lngPalletID, long lngBatchID, string strSupplier)
        {
            // -1 is returned unchanged when the statement produces no result row.
            long lngResult = -1;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The SQL text comes from the app's resource dictionary, so the parameter
                    // names added below must match the ones that statement uses.
                    using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["InsertRemotePallet"].ToString(), scConnection))
                    {
                        // The same pallet ID is passed as @PalletRemoteID, bound as BigInt.
                        scCommand.Parameters.Add("@PalletRemoteID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                        scCommand.Parameters.Add("@OperatorCode", System.Data.SqlDbType.Int).Value = AppSettings.Instance.Operator.OperatorCode;
                        scCommand.Parameters.Add("@TransactionPC", System.Data.SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName;
                        scCommand.Parameters.Add("@BatchID", System.Data.SqlDbType.BigInt).Value = lngBatchID;
                        scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;

                        using (SqlDataReader drReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row is read; any further rows or result sets the
                                // statement returns are ignored.
                                if (drReader.HasRows == true && drReader.Read() == true)
                                {
                                    // The value is converted through its string form by
                                    // Converters.ConvertToLong, which defines the result for NULL
                                    // or non-numeric text.
                                    lngResult = Converters.ConvertToLong(drReader[0].ToString());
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
            catch (Exception e)
            {
                throw e;
            }
            return lngResult;
        }


        /// <summary>
        /// Returns true when at least one carton of the pallet matches a TRANSACTION row on all
        /// four of external serial, product code, transaction date-time and expiry date. A match on
        /// fewer columns does not count. This overload does not filter on supplier code, so cartons
        /// of every supplier are checked.
        /// </summary>
        public static bool CheckPalletRemoteExists(SqlConnection scConnection, long lngPalletID)
        {
            bool blnResult = false;
            try
            {
                // TRANSACTION is bracketed because it is a reserved word in T-SQL.
                using (SqlCommand scCommand = new SqlCommand($@"SELECT t.fldTransactionID FROM PalletRemote pr INNER JOIN [TRANSACTION] t ON t.fldExternalSerial = pr.PalletRemoteSerial AND t.fldProductCode = pr.PalletRemoteProductCode AND t.fldTransactionDateTime = pr.PalletRemoteDate AND t.fldTransactionExpiryDate = pr.PalletRemoteExpDate WHERE PalletRemotePalletID = @RemotePalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;

                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // HasRows alone decides the result and no row is read, so a single
                            // matching carton is enough to return true.
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }


        /// <summary>
        /// Transaction form that checks only cartons whose supplier code is NULL or empty, which
        /// differs from the overload above that checks all cartons.
        /// </summary>
        public static bool CheckPalletRemoteExists(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT t.fldTransactionID FROM PalletRemote pr INNER JOIN [TRANSACTION] t ON t.fldExternalSerial = pr.PalletRemoteSerial AND t.fldProductCode = pr.PalletRemoteProductCode AND t.fldTransactionDateTime = pr.PalletRemoteDate AND t.fldTransactionExpiryDate = pr.PalletRemoteExpDate WHERE PalletRemotePalletID = @RemotePalletID AND (PalletRemoteSupplierCode IS NULL OR PalletRemoteSupplierCode = '')", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;

                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Checks only cartons whose supplier code equals strSupplier, inside stTransaction;
        /// cartons with a NULL code are never considered.
        /// </summary>
        public static bool CheckPalletRemoteExists(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, string strSupplier)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT t.fldTransactionID FROM PalletRemote pr INNER JOIN [TRANSACTION] t ON t.fldExternalSerial = pr.PalletRemoteSerial AND t.fldProductCode = pr.PalletRemoteProductCode AND t.fldTransactionDateTime = pr.PalletRemoteDate AND t.fldTransactionExpiryDate = pr.PalletRemoteExpDate WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Same supplier-filtered check as above, on the caller's open connection without a
        /// transaction.
        /// </summary>
        public static bool CheckPalletRemoteExists(SqlConnection scConnection, long lngPalletID, string strSupplier)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT t.fldTransactionID FROM PalletRemote pr INNER JOIN [TRANSACTION] t ON t.fldExternalSerial = pr.PalletRemoteSerial AND t.fldProductCode = pr.PalletRemoteProductCode AND t.fldTransactionDateTime = pr.PalletRemoteDate AND t.fldTransactionExpiryDate = pr.PalletRemoteExpDate WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier;", scConnection))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Returns true when any carton of the pallet has a product code that appears on any
        /// OrderDetail line of gOrderID. Supplier codes, dates, serials and quantities play no
        /// part, and a pallet with no cartons or an order with no lines gives false.
        /// </summary>
        public static bool CheckProductExists(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, Guid gOrderID)
        {
            bool blnResult = false;
            try
            {
                // The inner join keeps only cartons whose product is on the order, so any row
                // returned means at least one product is shared.
                using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote pr INNER JOIN [OrderDetail] od ON od.ProductCode = pr.PalletRemoteProductCode WHERE od.OrderID = @OrderID AND pr.PalletRemotePalletID = @RemotePalletID;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = gOrderID;

                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Returns each distinct product code among the pallet's no-supplier cartons that has no
        /// line in lstOrderDetail. For example, cartons with codes A, A, B and C and order lines
        /// for A and C give ["B"]. An empty lstOrderDetail returns every code, and a pallet with no
        /// such cartons gives an empty list.
        /// </summary>
        public static List<string> CheckCodeNonExist(SqlConnection scConnection, SqlTransaction stTransaction, List<OrderDetail> lstOrderDetail, long lngPalletID)
        {
            List<string> lstResult = new List<string>();
            try
            {
                // GROUP BY lists each product code once, so a code is added to the result at most
                // once however many cartons carry it.
                using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteProductCode FROM [PalletRemote] WHERE PalletRemotePalletID = @RemotePalletID AND (PalletRemoteSupplierCode IS NULL OR PalletRemoteSupplierCode = '') GROUP BY PalletRemoteProductCode;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows == true)
                            {
                                while (drReader.Read() == true)
                                {
                                    // The match uses C# string equality, which is exact and
                                    // case-sensitive, while the SQL grouping follows the column's
                                    // collation. The lambda reads the reader's current row on each
                                    // evaluation, so it must run before Read moves on.
                                    if (lstOrderDetail.FirstOrDefault(o => o.ProductCode == drReader["PalletRemoteProductCode"].ToString()) == null)
                                    {
                                        lstResult.Add(drReader["PalletRemoteProductCode"].ToString());
                                    }
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return lstResult;
        }

        /// <summary>
        /// Same comparison against lstOrderDetail, restricted to cartons whose supplier code equals
        /// strSupplierName.
        /// </summary>
        public static List<string> CheckCodeNonExist(SqlConnection scConnection, SqlTransaction stTransaction, List<OrderDetail> lstOrderDetail, long lngPalletID, string strSupplierName)
        {
            List<string> lstResult = new List<string>();
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT PalletRemoteProductCode FROM [PalletRemote] WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier GROUP BY PalletRemoteProductCode;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplierName;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows == true)
                            {
                                while (drReader.Read() == true)
                                {
                                    if (lstOrderDetail.FirstOrDefault(o => o.ProductCode == drReader["PalletRemoteProductCode"].ToString()) == null)
                                    {
                                        lstResult.Add(drReader["PalletRemoteProductCode"].ToString());
                                    }
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return lstResult;
        }

        /// <summary>
        /// For each product on both the order and the pallet, the query computes the ordered
        /// quantity together with the quantity after adding what the pallet holds.
        /// </summary>
        public static String CheckPalletOverRecieved(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, Guid gOrderID)
        {
            String strProdCode = "";
            try
            {
                // NewQTy is OrderDetailsQTY plus the summed carton weights when
                // OrderDetailsItemWeightBase is 1, or plus the number of cartons otherwise. For
                // example, ordered 10 with weight base 1 and cartons of 2.5 and 3 gives 15.5,
                // while ordered 10 with three cartons and weight base 0 gives 13. Pallet products
                // not on the order are dropped by the inner join, and grouping by quantity and
                // weight base gives one row per distinct order line shape of a product.
                using (SqlCommand scCommand = new SqlCommand($@"SELECT od.ProductCode, od.OrderDetailsQTY, (od.OrderDetailsQTY + IIF(od.OrderDetailsItemWeightBase = 1, SUM(pr.PalletRemoteWeight), COUNT(pr.PalletRemoteProductCode))) AS NewQTy FROM PalletRemote pr INNER JOIN OrderDetail od ON od.ProductCode = pr.PalletRemoteProductCode AND od.OrderID = @OrderID WHERE pr.PalletRemotePalletID = @RemotePalletID GROUP BY od.ProductCode, od.OrderDetailsQTY, od.OrderDetailsItemWeightBase;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = gOrderID;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (drReader.HasRows == true)
                            {
                                while (drReader.Read() == true)
                                {
                                    // Both quantities are parsed from their string forms by
                                    // Converters.ConvertToDecimal.
                                    decimal dOrderQty = Converters.ConvertToDecimal(drReader["OrderDetailsQTY"].ToString());
                                    decimal dNewOrderQty = Converters.ConvertToDecimal(drReader["NewQTy"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return strProdCode;
        }

        /// <summary>
        /// Returns true when the pallet holds at least one carton whose supplier code equals
        /// strSupplier. Unlike CheckPalletRemoteExists, it does not compare against TRANSACTION, so
        /// it reports presence on the pallet only.
        /// </summary>
        public static bool CheckPalletRemote(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, string strSupplier)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier;", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // No row is read; an empty result gives false.
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Same supplier presence check on the caller's connection without a transaction; calling
        /// it while a local transaction is pending on that connection makes ADO.NET throw.
        /// </summary>
        public static bool CheckPalletRemote(SqlConnection scConnection, long lngPalletID, string strSupplier)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier;", scConnection))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        /// <summary>
        /// Has no supplier filter, so any carton on the pallet makes it true.
        /// </summary>
        public static bool CheckPalletRemote(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            bool blnResult = false;
            try
            {
                using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE PalletRemotePalletID = @RemotePalletID", scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                    using (SqlDataReader drReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = drReader.HasRows;

                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return blnResult;
        }

        #endregion
        #region Exist
        /// <summary>
        /// Returns true when the pallet has any carton, whatever its supplier code. This is the
        /// same answer as the supplier-less CheckPalletRemote, but here the ID is bound as Decimal.
        /// </summary>
        public static bool Exists(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            bool blnExists = false;
            using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE (PalletRemotePalletID = @PalletID);", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        blnExists = drReader.HasRows;
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return blnExists;
        }

        /// <summary>
        /// Non-transaction form of Exists, for a connection with no pending local transaction.
        /// </summary>
        public static bool Exists(SqlConnection scConnection, long lngPalletID)
        {
            bool blnExists = false;
            using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE (PalletRemotePalletID = @PalletID);", scConnection))
            {
                scCommand.Parameters.Add("@PalletID", System.Data.SqlDbType.Decimal).Value = lngPalletID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        blnExists = drReader.HasRows;
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return blnExists;
        }
        /// <summary>
        /// Returns true when the pallet still has cartons with a NULL or empty supplier code. It
        /// uses the same filter as the connection-based GetPalletRemotes, so true means that query
        /// finds cartons, which are returned only if their product code has a PRODUCT row.
        /// </summary>
        public static bool IsAvailableCartons(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            bool blnExists = false;
            // The supplier condition treats NULL and empty as the same, so both kinds of
            // no-supplier carton are counted.
            using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE PalletRemotePalletID = @RemotePalletID AND (PalletRemoteSupplierCode IS NULL OR PalletRemoteSupplierCode = '')", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        blnExists = drReader.HasRows;
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return blnExists;
        }

        /// <summary>
        /// Returns true when the pallet has cartons of exactly strSupplier. It matches the rows
        /// that GetPalletRemotesBySupplier would load, before that query's join to PRODUCT.
        /// </summary>
        public static bool IsAvailableCartonsBySupplier(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID, string strSupplier)
        {
            bool blnExists = false;
            using (SqlCommand scCommand = new SqlCommand($@"SELECT * FROM PalletRemote WHERE PalletRemotePalletID = @RemotePalletID AND PalletRemoteSupplierCode = @Supplier;", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@RemotePalletID", System.Data.SqlDbType.BigInt).Value = lngPalletID;
                // An empty strSupplier matches cartons stored with an empty code but not those
                // stored as NULL, so it does not reproduce the no-supplier check above.
                scCommand.Parameters.Add("@Supplier", System.Data.SqlDbType.NVarChar).Value = strSupplier;

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        blnExists = drReader.HasRows;
                    }
                    finally
                    {
                        drReader.Close();
                    }
                }
            }
            return blnExists;
        }
        #endregion
    }
}
