/*
 * Records received stock against orders in the ReceiveOrder table and looks those receipts up
 * again by serial number. InsertReceiveOrder opens its own connection from a string and writes one
 * row, taking the order ID from the Order and the product code and item type from the OrderDetail.
 * GetReceivedDate and IsRecieved both query by serial on a connection the caller supplies, which
 * they do not open or close. IsRecieved also matches the order ID.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLReceiveOrder
    {
        /// <summary>
        /// Writes one receipt row and returns the count from ExecuteNonQuery. The quantity and
        /// weight are sent as decimals, and the batch and used-by values are stored as passed.
        /// </summary>
        public static int InsertReceiveOrder(string strConnection, Order objOrder, OrderDetail objOrderDetail, decimal qty, decimal weight, string strBatch, DateTime usedBy, string strSerial)
        {
            int iReturn;

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    string strQry = @"INSERT INTO [ReceiveOrder] ([OrderID], [ReceiveOrderDate], [ProductCode], [ReceiveOrderQty], [ReceiveOrderWeight], [ReceiveOrderBatchNumber], [ReceiveOrderUsedBy], [ReceiveOrderType], [ReceiveOrderNote], [ReceiveOrderSerial]) VALUES(@OrderID, @ReceiveOrderDate, @ProductCode, @ReceiveOrderQty, @ReceiveOrderWeight, @ReceiveOrderBatchNumber, @ReceiveOrderUsedBy, @ReceiveOrderType, @ReceiveOrderNote, @ReceiveOrderSerial)";

                    using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                    {
                        cmd.Parameters.Add("@OrderID", System.Data.SqlDbType.UniqueIdentifier).Value = objOrder.OrderID;
                        // The receive date is the clock of the machine running this code at the
                        // moment of the insert, not a value passed in by the caller.
                        cmd.Parameters.Add("@ReceiveOrderDate", System.Data.SqlDbType.DateTime).Value = DateTime.Now; // Get from phone
                        cmd.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = objOrderDetail.ProductCode;
                        cmd.Parameters.Add("@ReceiveOrderQty", System.Data.SqlDbType.Decimal).Value = qty;
                        cmd.Parameters.Add("@ReceiveOrderWeight", System.Data.SqlDbType.Decimal).Value = weight;
                        cmd.Parameters.Add("@ReceiveOrderBatchNumber", System.Data.SqlDbType.NVarChar).Value = strBatch;
                        cmd.Parameters.Add("@ReceiveOrderUsedBy", System.Data.SqlDbType.DateTime).Value = usedBy;
                        cmd.Parameters.Add("@ReceiveOrderType", System.Data.SqlDbType.NVarChar).Value = objOrderDetail.OrderDetailItemType;
                        // The note is the serial followed by ":Saved", so serial "A12" gives
                        // "A12:Saved". A null serial gives ":Saved", because string concatenation
                        // treats null as empty.
                        cmd.Parameters.Add("@ReceiveOrderNote", System.Data.SqlDbType.NVarChar).Value = strSerial + ":" + "Saved";
                        // A null serial is sent as DBNull, so the column receives a database NULL
                        // rather than failing parameter binding.
                        cmd.Parameters.Add("@ReceiveOrderSerial", System.Data.SqlDbType.NVarChar).Value = (object)strSerial ?? DBNull.Value;

                        iReturn = cmd.ExecuteNonQuery();
                    }

                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return iReturn;
        }

        /// <summary>
        /// Returns the receive date of the first row with this serial, or null when no row matches.
        /// This lets a caller tell when an item was received, not just whether it was.
        /// </summary>
        public static async Task<DateTime?> GetReceivedDate(SqlConnection scConnection, string strSerialNo)
        {
            const string strQry = "SELECT [ReceiveOrderDate] " +
                                  "FROM [ReceiveOrder] " +
                                  "WHERE [ReceiveOrderSerial] = @ReceiveOrderSerial;";

            DateTime? dtDate = null;

            using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
            {
                scCommand.Parameters.AddWithValue("@ReceiveOrderSerial", strSerialNo);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    // Only the first row is read. If a serial has been received more than once,
                    // which date is returned depends on the order the database returns the rows
                    // in, since the query has no ORDER BY.
                    if (await sdrReader.ReadAsync() && sdrReader.HasRows)
                    {
                        dtDate = Convert.ToDateTime(sdrReader["ReceiveOrderDate"]);
                    }
                    sdrReader.Close();
                }
            }

            return dtDate;
        }

        /// <summary>
        /// True when at least one ReceiveOrder row has both this serial and this order ID. The same
        /// serial received under a different order gives false.
        /// </summary>
        public static bool IsRecieved(SqlConnection scConnection, Guid gOrderID, string strSerialNo)
        {
            string strQry;
            bool blnResult = false;

            strQry = "SELECT [ReceiveOrderSerial] " +
                     "FROM [ReceiveOrder] " +
                     "WHERE [ReceiveOrderSerial] = @ReceiveOrderSerial " +
                     "AND [OrderID] = @OrderID;";

            using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
            {
                scCommand.Parameters.AddWithValue("@ReceiveOrderSerial", strSerialNo);
                scCommand.Parameters.AddWithValue("@OrderID", gOrderID);

                using (SqlDataReader drReader = scCommand.ExecuteReader())
                {
                    // The reader's HasRows is the whole answer; no row data is read.
                    blnResult = drReader.HasRows;
                }
            }

            return blnResult;
        }
    }
}
