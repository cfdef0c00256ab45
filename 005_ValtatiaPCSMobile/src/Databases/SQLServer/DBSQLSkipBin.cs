/*
 * Reads the skip bin list, records which pallet went into which skip bin on a given day, and reads
 * pallets back through those links. The three table readers run one query against SkipBin and
 * differ only in connection handling, as in the SMS config class. InsertSkipBin writes a
 * SkipBinPallet row keyed by a Guid made on the client. GetPallet and GetPallets join that link
 * table to PALLET on the pallet ID and filter on the link's calendar day: GetPallet for one bin,
 * GetPallets for all bins. Each method that takes a connection string opens its own connection and
 * closes it before returning.
 */
using System;
using System.Data;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLSkipBin
    {
        /// <summary>
        /// Opens a fresh connection from strConnection for this one query and closes it inside the
        /// using block, so no connection outlives the call.
        /// </summary>
        public static DataTable GetSkipBinTable(string strConnection)
        {
            DataTable dtbl = new DataTable("SKIPBIN");
            string strQuery = "SELECT [SkipBinNo], [SkipBinDescription] FROM [SkipBin]";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand cmd = new SqlCommand(strQuery, scConnection))
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        // Fetch data into a DataTable instead of DataReader
                        daAdapter.Fill(dtbl);
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl; // Return the DataTable containing skip bin data
        }
        /// <summary>
        /// Uses cnn as given without opening or closing it, so the caller must supply a connection
        /// the command can run on, and the caller remains its owner.
        /// </summary>
        public static DataTable GetSkipBinTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("SKIPBIN");
            string strQuery = "SELECT [SkipBinNo], [SkipBinDescription] FROM [SkipBin]";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    daAdapter.Fill(dtbl);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// There is no try/catch here, so failures from the command or reader reach the awaiting
        /// caller directly. The SKIPBIN table built above is discarded and replaced by the one the
        /// reader returns.
        /// </summary>
        public static async Task<DataTable> GetSkipBinTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("SKIPBIN");
            string strQuery = "SELECT [SkipBinNo], [SkipBinDescription] FROM [SkipBin]";

            using (var cmd = new SqlCommand(strQuery, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd))
            {
                dtbl = await daAdapter.GetDataTableAsync();
            }

            return dtbl;    // Return the DataTable containing skip bin data
        }

        /// <summary>
        /// Links one pallet to one skip bin for a date and returns the ID of the new link row. The
        /// ID is made here with Guid.NewGuid, and the same batch ends by selecting that parameter,
        /// so the value read back is the one just sent rather than one generated by the server.
        /// </summary>
        public static Guid InsertSkipBin(string strConnection, string strSkipBinNo, long lngPalletID, DateTime dteSkipBinDate)
        {
            Guid guidGuid = Guid.Empty;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("INSERT INTO [SkipBinPallet] ([SkipBinPalletID],[SkipBinNo],[PalletID],[SkipBinPalletDate]) VALUES (@SkipBinPalletID,@SkipBinNo,@PalletID,@SkipBinPalletDate); SELECT @SkipBinPalletID;", scConnection))
                    {
                        scCommand.Parameters.Add("@SkipBinPalletID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid();
                        scCommand.Parameters.Add("@SkipBinNo", SqlDbType.NVarChar).Value = strSkipBinNo;
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        // The link date is sent as a Date parameter. GetPallet and GetPallets
                        // later match on this value after converting it to a date.
                        scCommand.Parameters.Add("@SkipBinPalletDate", SqlDbType.Date).Value = dteSkipBinDate;

                        // Use ExecuteScalar to retrieve the GUID directly
                        guidGuid = Guid.Parse(scCommand.ExecuteScalar().ToString());
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return guidGuid;
        }

        /// <summary>
        /// Returns the most recent pallet, by fldPalletDateTime, linked to strSkipBinNo on the day
        /// of dtDate. If no link matches, the result is a default new Pallet rather than null, so
        /// callers must inspect its fields to detect that case.
        /// </summary>
        public static Pallet GetPallet(string strConnection, string strSkipBinNo, DateTime dtDate)
        {
            Pallet objPallet = new Pallet();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // CONVERT(Date, ...) drops any time part of the stored link date, and the DESC
                    // order puts the latest pallet first, so reading one row gives the newest.
                    using (SqlCommand scCommand = new SqlCommand("SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted] FROM [PALLET] AS p INNER JOIN SkipBinPallet bp ON bp.PalletID = p.[fldPalletID] WHERE bp.SkipBinNo = @SkipBinNo AND CONVERT(Date, bp.SkipBinPalletDate) = @Date ORDER BY p.[fldPalletDateTime] DESC", scConnection))
                    {
                        scCommand.Parameters.Add("@SkipBinNo", SqlDbType.NVarChar).Value = strSkipBinNo;
                        // dtDate.Date drops the time of day. For example, 14:30 on a given day
                        // becomes midnight of that day, so every link stored for that day matches
                        // whatever time the caller passes.
                        scCommand.Parameters.Add("@Date", System.Data.SqlDbType.Date).Value = dtDate.Date;

                        using (SqlDataReader srDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (srDataReader.HasRows)
                                {
                                    // Only the first row is read. Any older pallets for the same
                                    // bin and day are left unread, and the finally block closes
                                    // the reader.
                                    if (srDataReader.Read())
                                        objPallet = new Pallet
                                        {
                                            PalletID = Converters.ConvertToInteger(srDataReader["fldPalletID"].ToString()),
                                            PalletQuantity = Convert.ToDouble(srDataReader["fldPalletQuantity"].ToString()),
                                            PalletWeight = Converters.ConvertToDecimal(srDataReader["fldPalletWeight"].ToString()),
                                            PalletState = Converters.ConvertToBoolean(srDataReader["fldPalletState"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(srDataReader["fldPalletDateTime"].ToString()),
                                            OperatorCode = Converters.ConvertToLong(srDataReader["fldOperatorCode"].ToString()),
                                            PalletNote = srDataReader["fldPalletNote"].ToString(),
                                            PalletProductCode = srDataReader["fldPalletProductCode"].ToString(),
                                            PalletProductDescription = srDataReader["fldPalletProductDescription"].ToString(),
                                            PalletCompleted = Converters.ConvertToBoolean(srDataReader["fldPalletCompleted"].ToString()),
                                        };
                                }
                            }
                            finally
                            {
                                srDataReader.Close();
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

            return objPallet;
        }

        /// <summary>
        /// Collects every pallet linked to any skip bin on the day of dtDate, newest first by
        /// fldPalletDateTime, using the same column mapping as GetPallet. The list is empty, not
        /// null, when no links match. Because the join yields one row per link, a pallet linked
        /// more than once that day appears once for each link.
        /// </summary>
        public static System.Collections.Generic.List<Pallet> GetPallets(string strConnection, DateTime dtDate)
        {
            System.Collections.Generic.List<Pallet> lstPallets = new System.Collections.Generic.List<Pallet>();
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted] FROM [PALLET] AS p INNER JOIN SkipBinPallet bp ON bp.PalletID = p.[fldPalletID] WHERE CONVERT(Date, bp.SkipBinPalletDate) = @Date ORDER BY p.[fldPalletDateTime] DESC", scConnection))
                    {
                        // As in GetPallet, the time part of dtDate is dropped, so the filter
                        // compares whole days on both sides.
                        scCommand.Parameters.Add("@Date", System.Data.SqlDbType.Date).Value = dtDate.Date;

                        using (SqlDataReader srDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (srDataReader.HasRows)
                                {
                                    while (srDataReader.Read())
                                    {
                                        Pallet objPallet = new Pallet
                                        {
                                            PalletID = Converters.ConvertToInteger(srDataReader["fldPalletID"].ToString()),
                                            PalletQuantity = Convert.ToDouble(srDataReader["fldPalletQuantity"].ToString()),
                                            PalletWeight = Converters.ConvertToDecimal(srDataReader["fldPalletWeight"].ToString()),
                                            PalletState = Converters.ConvertToBoolean(srDataReader["fldPalletState"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(srDataReader["fldPalletDateTime"].ToString()),
                                            OperatorCode = Converters.ConvertToLong(srDataReader["fldOperatorCode"].ToString()),
                                            PalletNote = srDataReader["fldPalletNote"].ToString(),
                                            PalletProductCode = srDataReader["fldPalletProductCode"].ToString(),
                                            PalletProductDescription = srDataReader["fldPalletProductDescription"].ToString(),
                                            PalletCompleted = Converters.ConvertToBoolean(srDataReader["fldPalletCompleted"].ToString()),
                                        };
                                        // Each row becomes a new Pallet, so list entries never
                                        // share an instance.
                                        lstPallets.Add(objPallet);
                                    }
                                }
                            }
                            finally
                            {
                                srDataReader.Close();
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

            return lstPallets;
        }
    }
}
