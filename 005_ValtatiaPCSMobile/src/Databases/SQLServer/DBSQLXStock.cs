/*
 * Reads and writes rows of the xStock table, which holds stock received against purchase orders
 * together with batch, quantities and the scanned code. Unlike the scan-log helpers, the insert,
 * check and list methods take a connection string and open and close their own connection on each
 * call. UpdateAsync instead takes a connection and hands the work to the inherited
 * DBSQLGeneral.UpdateAsync. The two list methods run the same query and differ only in whether
 * they return the raw scanned code or a serial number extracted from it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers.Barcode;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Inherits from DBSQLGeneral, whose UpdateAsync is the only base member this class uses.
    /// </summary>
    public class DBSQLXStock : DBSQLGeneral
    {
        /// <summary>
        /// Updates the xStock row with the given StockID by passing three things to the base
        /// UpdateAsync: the table name, a WHERE text with the Guid written into it in quotes, and
        /// the caller's parameters. The result is whatever that method returns.
        /// </summary>
        public static async Task<int> UpdateAsync(SqlConnection scConnaction, Guid gStockID, params SqlParameter[] arrParams)
        {
            return await UpdateAsync(scConnaction, "xStock", string.Format("[StockID] = '{0}'", gStockID), arrParams);
        }

        /// <summary>
        /// Inserts one xStock row for a product of the given order on a connection of its own and
        /// returns the affected-row count.
        /// </summary>
        public static int InsertXStock(string strConnection, Order objOrder, OrderDetail objOrderDetail, string strBatchNo, decimal qty, decimal wgt, string strScannedCode)
        {
            int intRes;

            try
            {
                using (SqlConnection sqlCon = new SqlConnection(strConnection))
                {
                    // Open SQL Connection
                    sqlCon.Open();

                    // StockDate is set from the server clock through CURRENT_TIMESTAMP, and
                    // StockQtyUsed and StockWeightUsed start at 0.0 for a new row.
                    string strSql = "INSERT INTO [xStock] ([StockDate], [StockReceivedDate], [StockPurchaseOrderNumber], [StockBatch], [ProductCode], [StockQty], [StockWeight], [StockQtyUsed], [StockWeightUsed], [StockScannedCode])" +
                        " VALUES(CURRENT_TIMESTAMP, @ReceivedDate, @PurchaseNo, @StockBatch, @ProductCode, @StockQty, @StockWeight, 0.0, 0.0, @ScannedCode)";

                    using (SqlCommand sqlCmd = new SqlCommand(strSql, sqlCon))
                    {
                        // StockReceivedDate takes this device's local clock, so it can differ from
                        // the StockDate that the server sets.
                        sqlCmd.Parameters.Add("@ReceivedDate", SqlDbType.DateTime).Value = DateTime.Now;
                        // The order number goes into StockPurchaseOrderNumber, the column that
                        // CheckXStock and both list methods filter on.
                        sqlCmd.Parameters.Add("@PurchaseNo", SqlDbType.NVarChar).Value = objOrder.OrderNumber;
                        sqlCmd.Parameters.Add("@StockBatch", SqlDbType.NVarChar).Value = strBatchNo;
                        sqlCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = objOrderDetail.ProductCode;
                        sqlCmd.Parameters.Add("@StockQty", SqlDbType.Decimal).Value = qty;
                        sqlCmd.Parameters.Add("@StockWeight", SqlDbType.Decimal).Value = wgt;
                        sqlCmd.Parameters.Add("@ScannedCode", SqlDbType.NVarChar).Value = strScannedCode;

                        intRes = sqlCmd.ExecuteNonQuery();
                    }                    
                    sqlCon.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }

            return intRes;
        }
        /// <summary>
        /// Reports whether any xStock row already holds this scanned code under this purchase order
        /// number. Only the existence of a row is checked; the selected column is never read.
        /// </summary>
        public static bool CheckXStock(string strConnection, string strScannedCode, string strPurchaseOrderNumber)
        {
            bool bRes = false;
            try
            {
                using (SqlConnection sqlCon = new SqlConnection(strConnection))
                {
                    // Open SQL Connection
                    sqlCon.Open();

                    string strSql = "SELECT [StockScannedCode] FROM [xStock] WHERE [StockScannedCode] = @ScannedCode AND [StockPurchaseOrderNumber] = @PurchaseOrderNumber";

                    using (SqlCommand sqlCmd = new SqlCommand(strSql, sqlCon))
                    {
                        sqlCmd.Parameters.Add("@ScannedCode", SqlDbType.NVarChar).Value = strScannedCode;
                        sqlCmd.Parameters.Add("@PurchaseOrderNumber", SqlDbType.NVarChar).Value = strPurchaseOrderNumber;

                        using (SqlDataReader sqlReader = sqlCmd.ExecuteReader())
                        {
                            try
                            {
                                bRes = sqlReader.HasRows;
                            }
                            finally { sqlReader.Close(); }
                        }
                    }
                    sqlCon.Close();
                }
            }
            catch (Exception ex) {
                throw ex;
            }
            return bRes;
        }

        /// <summary>
        /// Returns serial numbers for stock of one product under a purchase order, one for each row
        /// whose trimmed scanned code gives a non-blank result from BarcodeHelper.GetSerialNo;
        /// duplicates are kept.
        /// </summary>
        public static List<string> GetXStock(string strConnection, string strPurchaseOrderNumber, string strProductCode)
        {
            List<string> lstSerialNos = new List<string>();
            try
            {
                using (SqlConnection sqlCon = new SqlConnection(strConnection))
                {
                    // Open SQL Connection                
                    sqlCon.Open();

                    // ISNULL replaces a null scanned code with empty text, so ToString never sees
                    // a database null, and the blank check below then drops that row.
                    string strSql = "SELECT ISNULL([StockScannedCode], '') AS StockScannedCode FROM [xStock] WHERE [ProductCode] = @ProductCode AND [StockPurchaseOrderNumber] = @PurchaseOrderNumber";

                    using (SqlCommand sqlCmd = new SqlCommand(strSql, sqlCon))
                    {
                        sqlCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        sqlCmd.Parameters.Add("@PurchaseOrderNumber", SqlDbType.NVarChar).Value = strPurchaseOrderNumber;

                        using (SqlDataReader sqlReader = sqlCmd.ExecuteReader())
                        {
                            try
                            {
                                if (sqlReader.HasRows)
                                {
                                    while (sqlReader.Read())
                                    {
                                        // The code is trimmed before extraction, and a blank
                                        // result is not added to the list.
                                        string strSerialNo = BarcodeHelper.GetSerialNo(sqlReader["StockScannedCode"].ToString().Trim());
                                        if (!string.IsNullOrWhiteSpace(strSerialNo))
                                        {
                                            lstSerialNos.Add(strSerialNo);
                                        }
                                    }
                                }
                            }
                            finally { sqlReader.Close(); }
                        }
                    }
                    sqlCon.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lstSerialNos;
        }
        /// <summary>
        /// Runs the same query as GetXStock but returns each trimmed scanned code unchanged,
        /// skipping blank ones and keeping duplicates.
        /// </summary>
        public static List<string> GetXStockBarcodes(string strConnection, string strPurchaseOrderNumber, string strProductCode)
        {
            List<string> lstBarcodes = new List<string>();
            try
            {
                using (SqlConnection sqlCon = new SqlConnection(strConnection))
                {
                    // Open SQL Connection                
                    sqlCon.Open();

                    string strSql = "SELECT ISNULL([StockScannedCode], '') AS StockScannedCode FROM [xStock] WHERE [ProductCode] = @ProductCode AND [StockPurchaseOrderNumber] = @PurchaseOrderNumber";

                    using (SqlCommand sqlCmd = new SqlCommand(strSql, sqlCon))
                    {
                        sqlCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        sqlCmd.Parameters.Add("@PurchaseOrderNumber", SqlDbType.NVarChar).Value = strPurchaseOrderNumber;

                        using (SqlDataReader sqlReader = sqlCmd.ExecuteReader())
                        {
                            try
                            {
                                if (sqlReader.HasRows)
                                {
                                    while (sqlReader.Read())
                                    {
                                        string strBarcode = sqlReader["StockScannedCode"].ToString().Trim();
                                        if (!string.IsNullOrWhiteSpace(strBarcode))
                                        {
                                            lstBarcodes.Add(strBarcode);
                                        }
                                    }
                                }
                            }
                            finally { sqlReader.Close(); }
                        }
                    }
                    sqlCon.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lstBarcodes;
        }
    }
}
