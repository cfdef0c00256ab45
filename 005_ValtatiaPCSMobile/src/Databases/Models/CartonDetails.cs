/*
 * Reads and updates the CartonDetails table, which links packets to the cartons that hold them,
 * along with the sale and sub-operation columns of the matching rows in the TRANSACTION table.
 * Each CartonDetails row ties a packet's transaction ID (PaketID) to a carton's transaction ID
 * (CartonID). Most queries join on cd.PaketID = t.fldTransactionID to reach the packet's own
 * transaction row. Every method takes a connection from the caller. The overloads that also accept
 * a SqlTransaction run their command inside it, so the caller can group several of these calls to
 * commit or roll back together. Some statements are inline SQL strings; others are read from
 * application resources by key, either directly or through base-class helpers.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// An instance holds one CartonDetails row, filled from a data reader by
    /// DataModel.SetProperties; every method below is static and works on the database rather than
    /// on an instance.
    /// </summary>
    public class CartonDetails : DataModel
    {
        #region "Get/Set - Members"

        public Guid CartonDetailsID { get; set; }
        public DateTime CartonDate { get; set; }
        public int Operator { get; set; }
        public string Machine { get; set; }
        public string ProductCode { get; set; }
        /// <summary>
        /// The Current values describe this packet alone. The Total values are written by
        /// UpdatePacketTotals as sums over all rows sharing the same CartonID, so one carton's
        /// total repeats on each of its rows.
        /// </summary>
        public int CartonCurrentQuantity { get; set; }
        public decimal CartonCurrentWeight { get; set; }
        public int CartonTotalQuantity { get; set; }
        public decimal CartonTotalWeight { get; set; }
        public DateTime CartonExpDate { get; set; }

        /// <summary>
        /// Both link IDs start at -1 rather than 0, so an instance not filled from a row carries -1
        /// in each. PaketID is matched against the packet's TRANSACTION.fldTransactionID, and
        /// CartonID is used as the fldTransactionID of the carton's own transaction row.
        /// </summary>
        public long CartonID { get; set; } = -1;
        public long PaketID { get; set; } = -1;

        #endregion

        #region "Functions/Subroutines - Methods"

        /// <summary>
        /// Checks for the CartonDetails table through the base-class TableExists helper, passing
        /// the table name; ExistsAsync does the same through TableExistsAsync.
        /// </summary>
        public static bool Exists(SqlConnection scConnection)
        {
            return TableExists(scConnection, "CartonDetails");
        }
        public static async Task<bool> ExistsAsync(SqlConnection scConnection)
        {
            return await TableExistsAsync(scConnection, "CartonDetails");
        }
        /// <summary>
        /// lngTransactionID is compared with CartonID, so the result is true when at least one
        /// packet row is linked to that carton. The answer comes from HasRows alone, without
        /// reading any row.
        /// </summary>
        public static async Task<bool> HasPackets(SqlConnection scConnection, long lngTransactionID)
        {
            bool blnHasRows = false;
            string strSQL = "SELECT * FROM [CartonDetails] WHERE [CartonID] = @TransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@TransactionID", lngTransactionID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        blnHasRows = sdrReader.HasRows;
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            return blnHasRows;
        }
        /// <summary>
        /// Returns the packets linked to one carton, joined to each packet's TRANSACTION row so the
        /// reader carries columns from both tables for SetProperties. With blnIncludeSold false,
        /// only packets whose fldTransactionSold is 0 are returned. The result is an empty list,
        /// not null, when nothing matches.
        /// </summary>
        public static List<CartonDetails> GetPackets(SqlConnection scConnection, long lngCartonID, bool blnIncludeSold = false)
        {
            List<CartonDetails> lstPackets = new List<CartonDetails>();
            // The base string ends with a space so the optional AND clause stays separate from the
            // parameter name; without it the text would read "@CartonIDAND".
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[CartonID] = @CartonID ";
            if (!blnIncludeSold)
            {
                strSQL += "AND t.[fldTransactionSold] = 0;";
            }

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    if (sdrReader.HasRows)
                    {
                        while (sdrReader.Read())
                        {
                            // A new instance is created per row, so each list entry holds its own
                            // copy of that row's values.
                            CartonDetails cdDetails = new CartonDetails();
                            DataModel.SetProperties(cdDetails, sdrReader);
                            lstPackets.Add(cdDetails);
                        }
                    }
                }
            }

            return lstPackets;
        }
        /// <summary>
        /// Asynchronous form of GetPackets with the same filter rule; only opening the reader is
        /// awaited, while rows are then read with the synchronous Read.
        /// </summary>
        public static async Task<List<CartonDetails>> GetPacketsAsync(SqlConnection scConnection, long lngCartonID, bool blnIncludeSold = false)
        {
            List<CartonDetails> lstPackets = new List<CartonDetails>();
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[CartonID] = @CartonID ";
            if (!blnIncludeSold)
            {
                strSQL += "AND t.[fldTransactionSold] = 0;";
            }

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (sdrReader.HasRows)
                    {
                        while (sdrReader.Read())
                        {
                            CartonDetails cdDetails = new CartonDetails();
                            DataModel.SetProperties(cdDetails, sdrReader);
                            lstPackets.Add(cdDetails);
                        }
                    }
                }
            }

            return lstPackets;
        }
        /// <summary>
        /// Returns the carton's packets whose transaction has fldTransactionSubOp = 1, whether sold
        /// or not, since no sold filter is added. SubOpPacketsByCarton sets that flag and
        /// RecallPacketsSubOpByCarton clears it.
        /// </summary>
        public static async Task<List<CartonDetails>> GetSubOpPacketsAsync(SqlConnection scConnection, long lngCartonID)
        {
            List<CartonDetails> lstPackets = new List<CartonDetails>();
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[CartonID] = @CartonID AND t.[fldTransactionSubOp] = 1;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (sdrReader.HasRows)
                    {
                        while (sdrReader.Read())
                        {
                            CartonDetails cdDetails = new CartonDetails();
                            DataModel.SetProperties(cdDetails, sdrReader);
                            lstPackets.Add(cdDetails);
                        }
                    }
                }
            }

            return lstPackets;
        }
        /// <summary>
        /// Looks up one packet by PaketID. Returns null when no row matches, and also when the
        /// packet is sold and blnIncludeSold is false. Only the first returned row is used.
        /// </summary>
        public static CartonDetails GetPacket(SqlConnection scConnection, long lngPacketID, bool blnIncludeSold = false)
        {
            CartonDetails cdDetails = null;
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[PaketID] = @PaketID ";
            if (!blnIncludeSold)
            {
                strSQL += "AND t.[fldTransactionSold] = 0;";
            }

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@PaketID", lngPacketID);

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    if (sdrReader.HasRows && sdrReader.Read())
                    {
                        cdDetails = new CartonDetails();
                        DataModel.SetProperties(cdDetails, sdrReader);
                    }
                }
            }

            return cdDetails;
        }
        /// <summary>
        /// Async form of GetPacket. Here Read is called before HasRows; because &amp;&amp; stops at
        /// the first false, an empty result returns null without consulting HasRows.
        /// </summary>
        public static async Task<CartonDetails> GetPacketAsync(SqlConnection scConnection, long lngPacketID, bool blnIncludeSold = false)
        {
            CartonDetails cdDetails = null;
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[PaketID] = @PaketID ";
            if (!blnIncludeSold)
            {
                strSQL += "AND t.[fldTransactionSold] = 0;";
            }

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@PaketID", lngPacketID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (sdrReader.Read() && sdrReader.HasRows)
                    {
                        cdDetails = new CartonDetails();
                        DataModel.SetProperties(cdDetails, sdrReader);
                    }
                }

            }

            return cdDetails;
        }
        /// <summary>
        /// Single-packet counterpart of GetSubOpPacketsAsync: returns the packet only when its
        /// transaction carries the sub-operation flag, otherwise null.
        /// </summary>
        public static async Task<CartonDetails> GetSubOpPacketAsync(SqlConnection scConnection, long lngPacketID)
        {
            CartonDetails cdDetails = null;
            string strSQL = "SELECT * FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE cd.[PaketID] = @PaketID AND t.[fldTransactionSubOp] = 1;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@PaketID", lngPacketID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (sdrReader.Read() && sdrReader.HasRows)
                    {
                        cdDetails = new CartonDetails();
                        DataModel.SetProperties(cdDetails, sdrReader);
                    }
                }

            }

            return cdDetails;
        }
        /// <summary>
        /// Reports whether the TRANSACTION row with this ID has fldTransactionCarton set, the flag
        /// that ConvertToPacket clears. Convert.ToBoolean turns a true bit or any non-zero number
        /// into true.
        /// </summary>
        public static bool IsCarton(SqlConnection scConnection, long lngCartonID)
        {
            // If no transaction row matches, the ID counts as a carton, because the default is
            // true. A DBNull value is treated as false.
            bool blnIsCarton = true;

            using (SqlCommand scCommand = new SqlCommand("SELECT fldTransactionCarton FROM [TRANSACTION] WHERE [fldTransactionID] = @CartonID", scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);
                object objResult = scCommand.ExecuteScalar();
                if (objResult != null)
                {
                    blnIsCarton = objResult != DBNull.Value && Convert.ToBoolean(objResult);
                }
            }

            return blnIsCarton;
        }
        /// <summary>
        /// Async version of IsCarton with the same defaults for an unknown ID and for DBNull.
        /// </summary>
        public static async Task<bool> IsCartonAsync(SqlConnection scConnection, long lngCartonID)
        {
            bool blnIsCarton = true;
            string strSQL = "SELECT fldTransactionCarton FROM [TRANSACTION] WHERE [fldTransactionID] = @CartonID";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                object objResult = await scCommand.ExecuteScalarAsync();
                if (objResult != null)
                {
                    blnIsCarton = objResult != DBNull.Value && Convert.ToBoolean(objResult);
                }
            }

            return blnIsCarton;
        }
        /// <summary>
        /// Same lookup as the other IsCartonAsync, but the command is bound to stTransaction, so it
        /// runs within the caller's transaction and reads the rows as that transaction sees them.
        /// </summary>
        public static async Task<bool> IsCartonAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngCartonID)
        {
            bool blnIsCarton = true;
            string strSQL = "SELECT fldTransactionCarton FROM [TRANSACTION] WHERE [fldTransactionID] = @CartonID";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                object objResult = await scCommand.ExecuteScalarAsync();
                if (objResult != null)
                {
                    blnIsCarton = objResult != DBNull.Value && Convert.ToBoolean(objResult);
                }
            }

            return blnIsCarton;
        }
        /// <summary>
        /// Makes lngPacketID the single packet of the carton. Statement order matters: the first
        /// UPDATE detaches every packet currently linked to the carton, and the second attaches the
        /// given packet. Reversed, the second step would detach the packet just attached. Example:
        /// carton 500 holds packets 11 and 12; called with packet 13, it ends holding only 13, with
        /// 11 and 12 at CartonID NULL. The count is what ExecuteNonQueryAsync reports for the whole
        /// batch.
        /// </summary>
        public static async Task<int> ResetPacketCarton(SqlConnection scConnection, long lngCartonID, long lngPacketID)
        {
            int intResult = 0;
            string strSQL = "UPDATE [CartonDetails] SET [CartonID] = NULL FROM [CartonDetails] WHERE [CartonID] = @CartonID; UPDATE [CartonDetails] SET [CartonID] = @CartonID FROM [CartonDetails] WHERE [PaketID] = @PacketID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);
                scCommand.Parameters.Add("@PacketID", lngPacketID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        /// <summary>
        /// Same detach-then-attach batch for a list of packets. The IDs are joined with commas
        /// straight into the IN list, so packets 11, 12 and 13 give "IN (11,12,13)". The list must
        /// hold at least one ID, since an empty list leaves "IN ()", which SQL Server does not
        /// accept.
        /// </summary>
        public static async Task<int> ResetPacketCartons(SqlConnection scConnection, long lngCartonID, List<long> lstPacketIDs)
        {
            int intResult = 0;
            string strSQL = "UPDATE [CartonDetails] SET [CartonID] = NULL FROM [CartonDetails] WHERE [CartonID] = @CartonID; UPDATE [CartonDetails] SET [CartonID] = @CartonID FROM [CartonDetails] WHERE [PaketID] IN (" + string.Join(",", lstPacketIDs) + ");";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        public static async Task<int> SellOrUnSellCartonByPacket(SqlConnection scConnection, long lngPacketID)
        {
            int intResult = 0;
            // The resource value is turned into text with ToString, so the stored resource has to
            // be the SQL string itself.
            string strSQL = Application.Current.Resources["SellOrUnSellCartonByPacket"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@PacketID", lngPacketID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        /// <summary>
        /// Same resource statement as the overload above, executed inside stTransaction so its
        /// effect commits or rolls back with the caller's other work.
        /// </summary>
        public static async Task<int> SellOrUnSellCartonByPacket(SqlConnection scConnection, SqlTransaction stTransaction, long lngPacketID)
        {
            int intResult = 0;
            string strSQL = Application.Current.Resources["SellOrUnSellCartonByPacket"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PacketID", lngPacketID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        /// <summary>
        /// Writes the sold flag, customer, note, state and order onto every packet of the carton
        /// whose fldTransactionSold is still 0. Packets already marked sold keep their values even
        /// when blnSold is false. The returned count is the number of rows the UPDATE affected.
        /// </summary>
        public static async Task<int> SellPacketsByCarton(SqlConnection scConnection, long lngCartonID, bool blnSold, string strCustomer, string strNote, long lngStateID, long lngOrderID)
        {
            int intResult = 0;
            string strSQL = "UPDATE t SET t.[fldTransactionSold] = @fldTransactionSold, t.[fldTransactionCustomer] = @fldTransactionCustomer, t.[fldTrasnactionNote] = @fldTrasnactionNote, t.[fldTransactionStateID] = @fldTransactionStateID, t.[fldTransactionOrderID] = @fldTransactionOrderID FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE [CartonID] = @CartonID AND t.[fldTransactionSold] = 0;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);
                scCommand.Parameters.Add("@fldTransactionSold", blnSold);
                scCommand.Parameters.Add("@fldTransactionCustomer", strCustomer);
                scCommand.Parameters.Add("@fldTrasnactionNote", strNote);
                scCommand.Parameters.Add("@fldTransactionStateID", lngStateID);
                scCommand.Parameters.Add("@fldTransactionOrderID", lngOrderID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        /// <summary>
        /// Runs the SQL resource keyed UpdateCartonByCartonID through the base-class RunSQLResource
        /// helper with one parameter. The packet-ID variant differs only in key and parameter name,
        /// and the two later overloads also pass stTransaction.
        /// </summary>
        public static async Task<int> UpdateCartonByCartonID(SqlConnection scConnection, long lngCartonID)
        {
            return await RunSQLResource(scConnection, "UpdateCartonByCartonID",
                new SqlParameter("@CartonID", lngCartonID));
        }
        public static async Task<int> UpdateCartonByPacketID(SqlConnection scConnection, long lngPacketID)
        {
            return await RunSQLResource(scConnection, "UpdateCartonByPacketID",
                new SqlParameter("@PacketID", lngPacketID));
        }
        public static async Task<int> UpdateCartonByCartonID(SqlConnection scConnection, SqlTransaction stTransaction, long lngCartonID)
        {
            return await RunSQLResource(scConnection, stTransaction, "UpdateCartonByCartonID",
                new SqlParameter("@CartonID", lngCartonID));
        }
        public static async Task<int> UpdateCartonByPacketID(SqlConnection scConnection, SqlTransaction stTransaction, long lngPacketID)
        {
            return await RunSQLResource(scConnection, stTransaction, "UpdateCartonByPacketID",
                new SqlParameter("@PacketID", lngPacketID));
        }
        /// <summary>
        /// Returns packets of several cartons to stock, but only those whose order ID equals
        /// intOrderID; packets of the same cartons on other orders are left unchanged. The sold
        /// flag is cleared, customer and note are emptied, and the order ID is set to NULL.
        /// </summary>
        public static int UnSellPacketsByCarton(SqlConnection scConnection, List<long> lstCartonIDs, int intOrderID)
        {
            int intResult = 0;
            // One numbered placeholder per carton ID: the list [100, 200] gives "@t0, @t1". The
            // loop below binds each one as BigInt in the same order.
            string[] strPlaceholders = lstCartonIDs.Select((s, i) => "@t" + i.ToString()).ToArray();
            // The new state ID comes from a subquery taking the top TRANSACTIONSTATE row whose
            // description contains "stock", the same rule used by UnSellCartonsByPacket,
            // UnSellPacketsByCartonID and UnSellSerialNo.
            string strSQL = "UPDATE t SET t.[fldTransactionSold] = 0, t.[fldTransactionCustomer] = '', t.[fldTrasnactionNote] = '', t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), t.[fldTransactionOrderID] = NULL FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE [CartonID] IN (" + string.Join(", ", strPlaceholders) + ") AND t.[fldTransactionOrderID] = @fldTransactionOrderID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                for (int i = 0; i < lstCartonIDs.Count; i++)
                {
                    scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstCartonIDs[i];
                }
                scCommand.Parameters.Add("@fldTransactionOrderID", intOrderID);

                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }
        /// <summary>
        /// The join here is on cd.CartonID, not cd.PaketID. For the given packet IDs, it resets the
        /// TRANSACTION rows of the cartons holding them, not the packets' own rows. Several packets
        /// in one carton all point at the same carton row. Placeholders are built as in
        /// UnSellPacketsByCarton, with no order filter.
        /// </summary>
        public static int UnSellCartonsByPacket(SqlConnection scConnection, List<long> lstPacketIDs)
        {
            int intResult = 0;
            string[] strPlaceholders = lstPacketIDs.Select((s, i) => "@t" + i.ToString()).ToArray();
            string strSQL = "UPDATE t SET t.[fldTransactionSold] = 0, t.[fldTransactionCustomer] = '', t.[fldTrasnactionNote] = '', t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), t.[fldTransactionOrderID] = NULL FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[CartonID] WHERE [PaketID] IN (" + string.Join(", ", strPlaceholders) + ");";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                for (int i = 0; i < lstPacketIDs.Count; i++)
                {
                    scCommand.Parameters.Add(strPlaceholders[i], SqlDbType.BigInt).Value = lstPacketIDs[i];
                }

                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }
        /// <summary>
        /// Resets all packets of one carton to stock, whatever order they are on, with the same
        /// column values as UnSellPacketsByCarton.
        /// </summary>
        public static int UnSellPacketsByCartonID(SqlConnection scConnection, long lngCartonID)
        {
            int intResult = 0;
            string strSQL = "UPDATE t SET t.[fldTransactionSold] = 0, t.[fldTransactionCustomer] = '', t.[fldTrasnactionNote] = '', t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), t.[fldTransactionOrderID] = NULL FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE [CartonID] = @CartonID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", SqlDbType.BigInt).Value = lngCartonID;

                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }
        /// <summary>
        /// Resets one TRANSACTION row by its ID with no join to CartonDetails. It applies to a
        /// packet row or a carton row alike and leaves the carton's other packets as they are.
        /// </summary>
        public static int UnSellSerialNo(SqlConnection scConnection, long lngSerialNo)
        {
            int intResult = 0;
            string strSQL = "UPDATE t SET t.[fldTransactionSold] = 0, t.[fldTransactionCustomer] = '', t.[fldTrasnactionNote] = '', t.[fldTransactionStateID] = (SELECT TOP (1) [fldTransactionStateID] FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateDescription] LIKE '%stock%'), t.[fldTransactionOrderID] = NULL FROM [TRANSACTION] t WHERE t.[fldTransactionID] = @fldTransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngSerialNo;

                intResult = scCommand.ExecuteNonQuery();
            }

            return intResult;
        }
        /// <summary>
        /// Marks the carton's unsold packets as sold through a sub-operation. It sets
        /// fldTransactionSubOp and fldTransactionSold to 1 and stores the customer. The state ID is
        /// the one DBSQLTransactionState.GetIDAsync returns for "sold", looked up within the same
        /// transaction. The order ID is not touched.
        /// </summary>
        public static async Task<int> SubOpPacketsByCarton(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID, long lngSubOpID, string strCustomer)
        {
            int intState = await DBSQLTransactionState.GetIDAsync(scConnection, stTransaction, "sold");
            string strSQL;

            strSQL = "UPDATE t SET t.[fldTransactionSubOp] = 1, t.[fldTransactionSold] = 1, t.[fldTransactionCustomer] = @fldTransactionCustomer, t.[fldTrasnactionNote] = @fldTrasnactionNote, t.[fldTransactionStateID] = @fldTransactionStateID FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE [CartonID] = @CartonID AND t.[fldTransactionSold] = 0;";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                // The note records the sub-operation ID when one is given: 42 gives "Subop (42)"
                // and 0 gives "Subop (0)". Any negative value, such as -1, gives plain "Subop".
                if (lngSubOpID > -1)
                {
                    scCommand.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = "Subop (" + lngSubOpID.ToString() + ")";
                }
                else
                {
                    scCommand.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = "Subop";
                }
                scCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = intState;
                // lngTransactionID is the carton's ID and is matched against
                // CartonDetails.CartonID.
                scCommand.Parameters.Add("@CartonID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = strCustomer;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }
        /// <summary>
        /// Undoes SubOpPacketsByCarton for the carton. Packets with fldTransactionSubOp = 1 get
        /// both flags cleared, customer and note emptied, and order ID set to NULL. Their state
        /// becomes the ID looked up for "stock" within stTransaction. Packets never sub-operated
        /// are left as they are.
        /// </summary>
        public static async Task<int> RecallPacketsSubOpByCarton(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID)
        {
            int intState = await DBSQLTransactionState.GetIDAsync(scConnection, stTransaction, "stock");
            string strSQL;

            strSQL = "UPDATE t SET t.[fldTransactionSubOp] = 0, t.[fldTransactionSold] = 0, t.[fldTransactionCustomer] = '', t.[fldTrasnactionNote] = '', t.[fldTransactionStateID] = @fldTransactionStateID, t.[fldTransactionOrderID] = NULL FROM [CartonDetails] cd INNER JOIN [TRANSACTION] t ON t.[fldTransactionID] = cd.[PaketID] WHERE [CartonID] = @CartonID AND t.[fldTransactionSubOp] = 1;";
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = intState;
                scCommand.Parameters.Add("@CartonID", SqlDbType.BigInt).Value = lngTransactionID;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }
        /// <summary>
        /// Runs the SQL resource stored under RecallSubOpLogByCarton inside stTransaction. Its
        /// effect is defined by that resource text.
        /// </summary>
        public static async Task<int> DeleteSubOpsByCarton(SqlConnection scConnection, SqlTransaction stTransaction, long lngTransactionID)
        {
            string strSQL = Application.Current.Resources["RecallSubOpLogByCarton"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@CartonID", SqlDbType.BigInt).Value = lngTransactionID;
                // The operator code is read straight from AppSettings.Instance.Operator, so an
                // operator has to be set before this runs. The deletion date is the device's local
                // time, not server time.
                scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@fldSubOperationDeletedDate", SqlDbType.DateTime).Value = DateTime.Now;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }
        /// <summary>
        /// Turns a carton-flagged transaction into a plain packet in one batch. It clears
        /// fldTransactionCarton, then inserts a CartonDetails row only if none yet names this
        /// packet as PaketID. The new row copies product code, pieces, net weight and expiry date
        /// from the TRANSACTION row. It is stamped with server GETDATE, the operator code and the
        /// device name. Totals and CartonID stay NULL, so the packet belongs to no carton; if a row
        /// already exists, only the flag changes.
        /// </summary>
        public static async Task<int> ConvertToPacket(SqlConnection scConnection, long lngPacketID)
        {
            int intResult = 0;
            string strSQL = "UPDATE [TRANSACTION] SET [fldTransactionCarton] = 0 WHERE [fldTransactionID] = @PacketID; IF NOT EXISTS (SELECT * FROM [CartonDetails] WHERE [PaketID] = @PacketID) BEGIN INSERT INTO [CartonDetails] ([CartonDate],[Operator],[Machine],[ProductCode],[CartonCurrentQuantity],[CartonCurrentWeight], [CartonTotalQuantity],[CartonTotalWeight],[CartonExpDate],[CartonID],[PaketID]) SELECT GETDATE(), @OperatorCode, @Machine, t.[fldProductCode], t.[fldTransactionPieces], t.[fldTransactionNetWeight], NULL, NULL, t.[fldTransactionExpiryDate], NULL, @PacketID FROM [TRANSACTION] t WHERE t.[fldTransactionID] = @PacketID; END ";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@PacketID", lngPacketID);
                scCommand.Parameters.Add("@OperatorCode", AppSettings.Instance.Operator.OperatorCode);
                scCommand.Parameters.Add("@Machine", AppSettings.Instance.DeviceName);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }
        /// <summary>
        /// Stores carton totals on every row of the carton: CartonTotalQuantity and
        /// CartonTotalWeight become the sums of CartonCurrentQuantity and CartonCurrentWeight over
        /// rows sharing that CartonID. Example: packets of 10, 12 and 8 pieces weighing 1.5, 1.8
        /// and 1.2 give each row 30 and 4.5. ISNULL turns a sum over only NULL values into 0.
        /// ResetPacketCarton and ResetPacketCartons change membership without touching totals, so
        /// stored totals reflect the last run of this method.
        /// </summary>
        public static async Task<int> UpdatePacketTotals(SqlConnection scConnection, long lngCartonID)
        {
            int intResult = 0;
            string strSQL = "UPDATE [CartonDetails] SET [CartonTotalQuantity] = (SELECT ISNULL(SUM([CartonCurrentQuantity]), 0) FROM [CartonDetails] WHERE [CartonID] = @CartonID), [CartonTotalWeight] = (SELECT ISNULL(SUM(CartonCurrentWeight), 0) FROM [CartonDetails] WHERE [CartonID] = @CartonID) WHERE [CartonID] = @CartonID;";

            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.Parameters.Add("@CartonID", lngCartonID);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }

        #endregion
    }
}
