/*
 * Reads, adds and removes rows of the DELIVERYITEMS table; each item is tied to a kill number and
 * a delivery. Items are read joined through KILL and LOT, so each one also carries its body number
 * and lot number. The delivered weight can be summed per kill number. A new item gets its ID
 * inside the INSERT itself, as one above the current maximum. Most operations come in two
 * overloads: one opens and closes its own connection from a connection string, and the other runs
 * on a SqlConnection that the caller has opened and keeps owning, so several calls can share one
 * connection. Every method rethrows exceptions to its caller.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLDeliveryItem
    {
        /// <summary>
        /// Builds one DeliveryItems per row for the given delivery, highest ID first because of
        /// ORDER BY ID DESC. An unknown delivery gives an empty list, never null. The INNER JOINs
        /// drop any item whose kill number has no KILL row, or whose kill has no matching LOT row,
        /// so such items are not returned even though they are in DELIVERYITEMS.
        /// </summary>
        public static List<DeliveryItems> GetDeliveryItems(string strConnection, long lngDeliveryID)
        {
            List<DeliveryItems> result = new List<DeliveryItems>();

            try
            {
                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    // KILL is bracketed because KILL is a reserved word in T-SQL. fldKillNumber
                    // and fldBodyNo are taken from KILL. Each unqualified column must exist in
                    // only one of the three tables, or the server rejects the query as ambiguous.
                    using (SqlCommand _Command = new SqlCommand("SELECT fldDeliveryID, ID, [KILL].fldKillNumber, fldTransactionID, fldProductDeliveryQty," +
                        " fldDeliveryWeight, fldSide, fldDeliveryPrice, [KILL].fldBodyNo, LOT.fldLotNumber FROM DELIVERYITEMS" +
                        " INNER JOIN [KILL] ON DELIVERYITEMS.fldKillNumber = [KILL].fldKillNumber INNER JOIN LOT ON [KILL].fldLotID = LOT.fldLotID" +
                        " WHERE (fldDeliveryID = @DeliveryID) ORDER BY ID DESC ", _con))
                    {
                        _Command.Parameters.Add("@DeliveryID", System.Data.SqlDbType.BigInt).Value = lngDeliveryID;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            if (dr.HasRows == true)
                            {
                                while (dr.Read())
                                {
                                    // Each column value goes through ToString and then a
                                    // Converters helper, so the parse rules of those helpers
                                    // decide how NULL or unexpected values end up in the object.
                                    // Side is kept as the column's raw text.
                                    DeliveryItems obj = new DeliveryItems()
                                    {
                                        DeliveryID = Converters.ConvertToLong(dr["fldDeliveryID"].ToString()),
                                        ID = Converters.ConvertToInteger(dr["ID"].ToString()),
                                        KillNumber = Converters.ConvertToLong(dr["fldKillNumber"].ToString()),
                                        TransactionID = Converters.ConvertToLong(dr["fldTransactionID"].ToString()),
                                        ProductDeliveryQty = Converters.ConvertToDecimal(dr["fldProductDeliveryQty"].ToString()),
                                        DeliveryWeight = Converters.ConvertToDecimal(dr["fldDeliveryWeight"].ToString()),
                                        Side = dr["fldSide"].ToString(),
                                        DeliveryPrice = Converters.ConvertToDecimal(dr["fldDeliveryPrice"].ToString()),
                                        BodyNo = Converters.ConvertToInteger(dr["fldBodyNo"].ToString()),
                                        LotNumber = Converters.ConvertToInteger(dr["fldLotNumber"].ToString())
                                    };

                                    result.Add(obj);
                                }
                            }

                            dr.Close();
                        }
                    }

                    _con.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Runs the same query and mapping as the connection-string overload, but on scConnection.
        /// That connection must already be open; this method neither opens nor closes it, and the
        /// caller stays its owner.
        /// </summary>
        public static List<DeliveryItems> GetDeliveryItems(SqlConnection scConnection, long lngDeliveryID)
        {
            List<DeliveryItems> result = new List<DeliveryItems>();

            try
            {
                using (SqlCommand _Command = new SqlCommand("SELECT fldDeliveryID, ID, [KILL].fldKillNumber, fldTransactionID, fldProductDeliveryQty," +
                    " fldDeliveryWeight, fldSide, fldDeliveryPrice, [KILL].fldBodyNo, LOT.fldLotNumber FROM DELIVERYITEMS" +
                    " INNER JOIN [KILL] ON DELIVERYITEMS.fldKillNumber = [KILL].fldKillNumber INNER JOIN LOT ON [KILL].fldLotID = LOT.fldLotID" +
                    " WHERE (fldDeliveryID = @DeliveryID) ORDER BY ID DESC ", scConnection))
                {
                    _Command.Parameters.Add("@DeliveryID", System.Data.SqlDbType.BigInt).Value = lngDeliveryID;

                    using (SqlDataReader dr = _Command.ExecuteReader())
                    {
                        if (dr.HasRows == true)
                        {
                            while (dr.Read())
                            {
                                DeliveryItems obj = new DeliveryItems()
                                {
                                    DeliveryID = Converters.ConvertToLong(dr["fldDeliveryID"].ToString()),
                                    ID = Converters.ConvertToInteger(dr["ID"].ToString()),
                                    KillNumber = Converters.ConvertToLong(dr["fldKillNumber"].ToString()),
                                    TransactionID = Converters.ConvertToLong(dr["fldTransactionID"].ToString()),
                                    ProductDeliveryQty = Converters.ConvertToDecimal(dr["fldProductDeliveryQty"].ToString()),
                                    DeliveryWeight = Converters.ConvertToDecimal(dr["fldDeliveryWeight"].ToString()),
                                    Side = dr["fldSide"].ToString(),
                                    DeliveryPrice = Converters.ConvertToDecimal(dr["fldDeliveryPrice"].ToString()),
                                    BodyNo = Converters.ConvertToInteger(dr["fldBodyNo"].ToString()),
                                    LotNumber = Converters.ConvertToInteger(dr["fldLotNumber"].ToString())
                                };

                                result.Add(obj);
                            }
                        }

                        dr.Close();
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Sums fldDeliveryWeight over all delivery items for one kill; for example, items of 12.5
        /// and 7.25 give 19.75. The LEFT JOIN keeps the KILL row when the kill has no items, so a
        /// known kill without items still yields one row whose sum is NULL, and that value is
        /// passed to ConvertToDecimal as text. An unknown kill yields no row, and result stays 0.
        /// </summary>
        public static decimal GetDeliveryWeightByKill(string strConnection, long lngKillNumber)
        {
            decimal result = 0;

            try
            {
                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    // The GROUP BY makes an unknown kill number return no row at all. Without it,
                    // SUM over zero rows would still return one row holding NULL.
                    using (SqlCommand _Command = new SqlCommand("SELECT SUM(DELIVERYITEMS.fldDeliveryWeight) AS DeliveryWeight FROM [KILL]" +
                        " LEFT JOIN DELIVERYITEMS ON [KILL].fldKillNumber = DELIVERYITEMS.fldKillNumber" +
                        " WHERE ([KILL].fldKillNumber = @KillNumber) GROUP BY [KILL].fldKillNumber;", _con))
                    {
                        _Command.Parameters.Add("@KillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader dr = _Command.ExecuteReader())
                        {
                            if (dr.HasRows==true && dr.Read())
                            {
                                result = Converters.ConvertToDecimal(dr["DeliveryWeight"].ToString());
                            }

                            dr.Close();
                        }
                    }

                    _con.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Computes the same sum as the overload above, but runs on a connection that the caller
        /// has opened and still owns.
        /// </summary>
        public static decimal GetDeliveryWeightByKill(SqlConnection scConnection, long lngKillNumber)
        {
            decimal result = 0;

            try
            {
                using (SqlCommand _Command = new SqlCommand("SELECT SUM(DELIVERYITEMS.fldDeliveryWeight) AS DeliveryWeight FROM [KILL]" +
                    " LEFT JOIN DELIVERYITEMS ON [KILL].fldKillNumber = DELIVERYITEMS.fldKillNumber" +
                    " WHERE ([KILL].fldKillNumber = @KillNumber) GROUP BY [KILL].fldKillNumber;", scConnection))
                {
                    _Command.Parameters.Add("@KillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                    using (SqlDataReader dr = _Command.ExecuteReader())
                    {
                        if (dr.HasRows == true && dr.Read())
                        {
                            result = Converters.ConvertToDecimal(dr["DeliveryWeight"].ToString());
                        }

                        dr.Close();
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Inserts one item and returns the ID value written to the new row (OUTPUT INSERTED.[ID]).
        /// result keeps -1 only if no exception is raised before it is set.
        /// </summary>
        public static long InsertDeliveryItem(string strConnection, DeliveryItems objDeliveryItem)
        {
            string SQL;
            long result = -1;

            try
            {
                // The new ID is computed inside the same INSERT as MAX(ID)+1, or as 1 when the
                // table is empty because of ISNULL; with IDs 1 to 41 present, the new row gets 42.
                // UPDLOCK with HOLDLOCK keeps update and range locks on what the subquery read
                // until the transaction ends. A second insert running at the same time therefore
                // waits instead of reading the same maximum.
                SQL = "INSERT INTO [DELIVERYITEMS]([fldDeliveryID],[ID],[fldKillNumber],[fldTransactionID],[fldProductDeliveryQty],[fldDeliveryWeight],[fldSide],[fldDeliveryPrice]) OUTPUT INSERTED.[ID]" +
                    " VALUES(@fldDeliveryID, (SELECT ISNULL(MAX(ID), 0) + 1 FROM DeliveryItems WITH (UPDLOCK, HOLDLOCK)), @fldKillNumber, @fldTransactionID, @fldProductDeliveryQty, @fldDeliveryWeight, @fldSide, @fldDeliveryPrice);";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        // The 30-second command timeout bounds the whole statement, including any
                        // time spent blocked on the locks taken by the ID subquery.
                        _Command.CommandTimeout = 30;

                        _Command.Parameters.Add("@fldDeliveryID", System.Data.SqlDbType.BigInt).Value = objDeliveryItem.DeliveryID;
                        _Command.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = objDeliveryItem.KillNumber;
                        // The parameter is set to DBNull, not to objDeliveryItem.TransactionID, so
                        // the row is always stored with a NULL transaction ID whatever the object
                        // holds.
                        _Command.Parameters.Add("@fldTransactionID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                        // The quantity is sent as SmallMoney, which only holds -214748.3648 to
                        // 214748.3647. The weight and the price go as Money, which has a far
                        // larger range.
                        _Command.Parameters.Add("@fldProductDeliveryQty", System.Data.SqlDbType.SmallMoney).Value = objDeliveryItem.ProductDeliveryQty;
                        _Command.Parameters.Add("@fldDeliveryWeight", System.Data.SqlDbType.Money).Value = objDeliveryItem.DeliveryWeight;
                        _Command.Parameters.Add("@fldSide", System.Data.SqlDbType.NVarChar).Value = objDeliveryItem.Side;
                        _Command.Parameters.Add("@fldDeliveryPrice", System.Data.SqlDbType.Money).Value = objDeliveryItem.DeliveryPrice;

                        // ExecuteScalar returns the first column of the first result row, here the
                        // ID value returned by the OUTPUT clause of the INSERT.
                        result = Converters.ConvertToLong(_Command.ExecuteScalar().ToString());
                    }

                    _con.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Runs the same INSERT and ID rule as the connection-string overload, on the caller's open
        /// connection, and leaves that connection open.
        /// </summary>
        public static long InsertDeliveryItem(SqlConnection scConnection, DeliveryItems objDeliveryItem)
        {
            long result = -1;

            try
            {
                using (SqlCommand _Command = new SqlCommand("INSERT INTO [DELIVERYITEMS]([fldDeliveryID],[ID],[fldKillNumber],[fldTransactionID],[fldProductDeliveryQty],[fldDeliveryWeight],[fldSide],[fldDeliveryPrice]) OUTPUT INSERTED.[ID]" +
                    " VALUES(@fldDeliveryID, (SELECT ISNULL(MAX(ID), 0) + 1 FROM DeliveryItems WITH (UPDLOCK, HOLDLOCK)), @fldKillNumber, @fldTransactionID, @fldProductDeliveryQty, @fldDeliveryWeight, @fldSide, @fldDeliveryPrice);", scConnection))
                {
                    _Command.CommandTimeout = 30;

                    _Command.Parameters.Add("@fldDeliveryID", System.Data.SqlDbType.BigInt).Value = objDeliveryItem.DeliveryID;
                    _Command.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = objDeliveryItem.KillNumber;
                    _Command.Parameters.Add("@fldTransactionID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                    _Command.Parameters.Add("@fldProductDeliveryQty", System.Data.SqlDbType.SmallMoney).Value = objDeliveryItem.ProductDeliveryQty;
                    _Command.Parameters.Add("@fldDeliveryWeight", System.Data.SqlDbType.Money).Value = objDeliveryItem.DeliveryWeight;
                    _Command.Parameters.Add("@fldSide", System.Data.SqlDbType.NVarChar).Value = objDeliveryItem.Side;
                    _Command.Parameters.Add("@fldDeliveryPrice", System.Data.SqlDbType.Money).Value = objDeliveryItem.DeliveryPrice;

                    result = Converters.ConvertToLong(_Command.ExecuteScalar().ToString());
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Deletes by the item's own ID column, not by delivery. It returns the count that
        /// ExecuteNonQuery reports, which is 0 when no row has that ID.
        /// </summary>
        public static int DeleteDeliveryItem(string strConnection, long lngDeliveryItemID)
        {
            string SQL;
            int result = 0;

            try
            {
                SQL = "DELETE FROM [DELIVERYITEMS] WHERE [ID] = @DeliveryItemID;";

                using (SqlConnection _con = new SqlConnection(strConnection))
                {
                    _con.Open();

                    using (SqlCommand _Command = new SqlCommand(SQL, _con))
                    {
                        _Command.CommandTimeout = 30;
                        _Command.Parameters.Add("@DeliveryItemID", System.Data.SqlDbType.BigInt).Value = lngDeliveryItemID;

                        result = _Command.ExecuteNonQuery();
                    }

                    _con.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            return result;
        }
    }
}
