/*
 * Reads and writes pallet rows in a SQL Server database. Several methods also pass the pallet to
 * App.Database, so that store follows inserts, edits, completion and deletes. Most operations come
 * in several forms: one opens and closes its own connection from a connection string, one runs on
 * a connection the caller has already opened, and some also take a SqlTransaction so that several
 * calls commit or roll back together. Queries that join PalletLocation fall back to the locally
 * stored "Stock" location when a pallet has no location. Several statements are read by key from
 * Application.Current.Resources, so their SQL and parameter names must match the parameters these
 * methods add.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Pallet database class.
    /// </summary>
    class DBSQLPallet
    {
        /// <summary>
        /// Loads every pallet, newest first, into a DataTable named "Pallet", with each row joined
        /// to its location. The location ID and description columns are never NULL in the result,
        /// because a missing location is filled with the Stock fallback.
        /// </summary>
        public static async Task<DataTable> GetPalletTableAsync(string strConnection)
        {
            DataTable dtTable = new DataTable("Pallet");
            string strQuery;
            // The Stock location is looked up by its description in App.Database before any SQL
            // runs; the server query does not look it up itself.
            PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
            // Example: if the Stock lookup returns a location with ID 3, then 3 is the fallback;
            // if it returns null, the fallback ID is 0 while the description is still 'Stock'.
            long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // The fallback ID is written into the SQL text as a number. The LEFT JOIN keeps
                // pallets whose fldPalletLocationID is NULL or matches no PalletLocation row, and
                // ISNULL then gives those pallets the Stock ID and the text 'Stock'.
                strQuery = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, p.[fldPalletState] " +
                        "FROM [PALLET] AS p " +
                        "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                        "ORDER BY p.[fldPalletDateTime] DESC";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand))
                    {
                        // The adapter fills dtTable from the command's result; with no pallets on
                        // the server the method returns a table with no rows rather than null.
                        await daAdapter.FillAsync(dtTable);
                    }
                }
                // On the normal path the connection is closed here; if FillAsync throws, leaving
                // the using block still calls Dispose on it.
                scConnection.Close();
            }
            return dtTable;
        }

        /// <summary>
        /// Returns the pallets created on one calendar day whose note contains the given text,
        /// newest first, without location data. Each matching row becomes a Pallet with ten
        /// properties set, and the others keep their defaults. No match gives an empty list, never
        /// null.
        /// </summary>
        [SuppressMessage("ReSharper", "PossibleInvalidOperationException")]
        public static List<Pallet> GetPallets(string strConnection, DateTime dtDate, string strNote)
        {
            List<Pallet> lstPallets = new List<Pallet>();
            
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // CONVERT(Date, ...) drops the time of day on the server side, so a pallet
                    // stamped at any time on that day matches. LIKE never matches a row whose note
                    // is NULL.
                    using (SqlCommand scCommand = new SqlCommand("SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted] FROM [PALLET] AS p WHERE CONVERT(Date, p.fldPalletDateTime) = @Date AND p.[fldPalletNote] LIKE @Note ORDER BY p.[fldPalletDateTime] DESC", scConnection))
                    {
                        // dtDate.Date clears the time on the client side too; for example 14:35 on
                        // a given day becomes midnight of that day, which equals every row of that
                        // day after CONVERT.
                        scCommand.Parameters.Add("@Date", SqlDbType.Date).Value = dtDate.Date;
                        // The note is wrapped in % on both sides, so "A12" matches "PO-A12-3", and
                        // an empty strNote matches every non-NULL note. Any % or _ inside strNote
                        // still acts as a wildcard.
                        scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = "%" + strNote + "%";

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // HasRows guards the loop; with no match the list stays empty.
                                if (sdrReader.HasRows)
                                {
                                    while (sdrReader.Read())
                                    {
                                        // Each column is read as text and then converted. ID,
                                        // weight, state, operator and completion go through
                                        // Converters; quantity and date go through Convert.
                                        // Location, used-by date, batch and bay are not selected
                                        // by this query, so they keep the Pallet defaults.
                                        Pallet pallet = new Pallet
                                        {
                                            PalletID = Converters.ConvertToInteger(sdrReader["fldPalletID"].ToString()),
                                            PalletQuantity = Convert.ToDouble(sdrReader["fldPalletQuantity"].ToString()),
                                            PalletWeight = Converters.ConvertToDecimal(sdrReader["fldPalletWeight"].ToString()),
                                            PalletState = Converters.ConvertToBoolean(sdrReader["fldPalletState"].ToString()),
                                            PalletDateTime = Convert.ToDateTime(sdrReader["fldPalletDateTime"].ToString()),
                                            OperatorCode = Converters.ConvertToLong(sdrReader["fldOperatorCode"].ToString()),
                                            PalletNote = sdrReader["fldPalletNote"].ToString(),
                                            PalletProductCode = sdrReader["fldPalletProductCode"].ToString(),
                                            PalletProductDescription = sdrReader["fldPalletProductDescription"].ToString(),
                                            PalletCompleted = Converters.ConvertToBoolean(sdrReader["fldPalletCompleted"].ToString())
                                        };

                                        lstPallets.Add(pallet);
                                    }
                                }
                            }
                            finally
                            {
                                // Closing the reader in finally releases it even when a conversion
                                // throws midway; in that case the pallets already added are lost,
                                // because the exception leaves the method.
                                sdrReader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // The exception is thrown again to the caller as it is; nothing is logged or
                // wrapped here.
                throw ex;
            }
            
            return lstPallets;
        }

        /// <summary>
        /// Same shape as GetPalletTableAsync, but limited to pallets not yet marked completed, and
        /// to the 200 newest of those by fldPalletDateTime.
        /// </summary>
        public static async Task<DataTable> GetIncompletePalletTableAsync(string strConnection)
        {
            DataTable dtTable = new DataTable("Pallet");
            string strQuery;
            PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
            // Same Stock fallback as in GetPalletTableAsync: the local Stock ID, or 0 when
            // App.Database has no Stock location.
            long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // TOP (200) is applied after WHERE and ORDER BY, so the cut keeps the newest
                // incomplete pallets. For example, with 250 incomplete pallets the 50 oldest are
                // left out.
                strQuery = "SELECT TOP (200) p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, p.[fldPalletState] " +
                        "FROM [PALLET] AS p " +
                        "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                        "WHERE [fldPalletCompleted] = 0 " +
                        "ORDER BY p.[fldPalletDateTime] DESC";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand))
                    {
                        await daAdapter.FillAsync(dtTable);
                    }
                }
                scConnection.Close();
            }
            return dtTable;
        }

        /// <summary>
        /// Runs the same 200-newest incomplete query on a connection the caller owns. This overload
        /// never opens or closes it, so the caller must pass an open connection and close it
        /// afterwards.
        /// </summary>
        public static async Task<DataTable> GetIncompletePalletTableAsync(SqlConnection scConnection)
        {
            DataTable dtTable = new DataTable("Pallet");
            try
            {
                // The Stock lookup sits inside the try, so a failure there also reaches the catch
                // and is rethrown.
                PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
                long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
                string strQuery;
                strQuery = "SELECT TOP (200) p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, p.[fldPalletState] " +
                            "FROM [PALLET] AS p " +
                            "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                            "WHERE [fldPalletCompleted] = 0 " +
                            "ORDER BY p.[fldPalletDateTime] DESC";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // Here the rows come from SqlDataTableReader.GetDataTableAsync, whose returned
                    // table replaces the empty one created at the start of the method.
                    using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand))
                    {
                        dtTable = await daAdapter.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dtTable;
        }

        /// <summary>
        /// Fetches one pallet by ID only while it is still incomplete. It returns null both when
        /// the ID does not exist and when the pallet is completed, so callers cannot tell those two
        /// cases apart from the result.
        /// </summary>
        public static async Task<Pallet> GetIncompletePalletAsync(string strConnection, long palletNo)
        {
            string strQuery;
            PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
            long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // The WHERE combines the ID with fldPalletCompleted = 0; the LEFT JOIN and ISNULL
                // give the same Stock fallback as the table queries.
                strQuery = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, p.[fldPalletState] " +
                        "FROM [PALLET] AS p " +
                        "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                        "WHERE [fldPalletID] = @PalletID AND [fldPalletCompleted] = 0";
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    // The pallet number is sent as a BigInt parameter, matching the long the
                    // caller passes.
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // HasRows plus a single Read takes only the first row; a pallet ID is
                            // expected to match at most one pallet.
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                // Unlike GetPallets, this mapping calls long.Parse, double.Parse,
                                // decimal.Parse and DateTime.Parse on the text of each column. A
                                // NULL or non-numeric quantity, weight, date or operator code
                                // therefore throws instead of becoming a default. ToString and
                                // Parse both use the current culture. Location ID and description
                                // are filled here; the used-by date is not.
                                return new Pallet
                                {
                                    PalletID = long.Parse(sdrReader["fldPalletID"].ToString()),
                                    PalletQuantity = double.Parse(sdrReader["fldPalletQuantity"].ToString()),
                                    PalletWeight = decimal.Parse(sdrReader["fldPalletWeight"].ToString()),
                                    PalletDateTime = DateTime.Parse(sdrReader["fldPalletDateTime"].ToString()),
                                    OperatorCode = long.Parse((sdrReader["fldOperatorCode"].ToString())),
                                    PalletProductCode = sdrReader["fldPalletProductCode"].ToString(),
                                    PalletProductDescription = sdrReader["fldPalletProductDescription"].ToString(),
                                    PalletLocationID = long.Parse(sdrReader["fldPalletLocationID"].ToString()),
                                    PalletCompleted = Convert.ToBoolean(sdrReader["fldPalletCompleted"]),
                                    PalletLocationDescription = sdrReader["fldPalletLocationDescription"].ToString(),
                                    PalletNote = sdrReader["fldPalletNote"].ToString(),
                                    PalletState = Convert.ToBoolean(sdrReader["fldPalletState"])
                                };
                            }
                        }
                        finally
                        {
                            // The reader is closed whether or not a row was returned. Returning
                            // from inside the using blocks still calls Dispose on reader, command
                            // and connection, so the Close after the command block only runs when
                            // no row was found.
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }
            // Reached when no incomplete pallet has that ID.
            return null;
        }

        /// <summary>
        /// Fetches one pallet by ID whatever its completion state, including its location and its
        /// optional used-by date. It returns null when no row has that ID, and it opens and closes
        /// its own connection.
        /// </summary>
        public static async Task<Pallet> GetPalletAsync(string strConnection, long palletNo)
        {
            string strQuery;
            PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
            long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // This query adds fldPalletUsedBy, which may be NULL, so that column is read
                // separately after the object is built.
                strQuery = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, [fldPalletUsedBy], p.[fldPalletState] " +
                        "FROM [PALLET] AS p " +
                        "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                        "WHERE [fldPalletID] = @PalletID";
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                // Same strict Parse-based mapping as GetIncompletePalletAsync. The
                                // location ID cannot be NULL thanks to ISNULL, but a NULL
                                // quantity, weight, date or operator code throws.
                                Pallet objPallet = new Pallet
                                {
                                    PalletID = long.Parse(sdrReader["fldPalletID"].ToString()),
                                    PalletQuantity = double.Parse(sdrReader["fldPalletQuantity"].ToString()),
                                    PalletWeight = decimal.Parse(sdrReader["fldPalletWeight"].ToString()),
                                    PalletDateTime = DateTime.Parse(sdrReader["fldPalletDateTime"].ToString()),
                                    OperatorCode = long.Parse((sdrReader["fldOperatorCode"].ToString())),
                                    PalletProductCode = sdrReader["fldPalletProductCode"].ToString(),
                                    PalletProductDescription = sdrReader["fldPalletProductDescription"].ToString(),
                                    PalletLocationID = long.Parse(sdrReader["fldPalletLocationID"].ToString()),
                                    PalletCompleted = Convert.ToBoolean(sdrReader["fldPalletCompleted"]),
                                    PalletLocationDescription = sdrReader["fldPalletLocationDescription"].ToString(),
                                    PalletNote = sdrReader["fldPalletNote"].ToString(),
                                    PalletState = Convert.ToBoolean(sdrReader["fldPalletState"])
                                };

                                // fldPalletUsedBy is compared with DBNull.Value first; when it is
                                // NULL, PalletUsedBy keeps whatever default the Pallet object
                                // starts with.
                                if (sdrReader["fldPalletUsedBy"] != DBNull.Value)
                                {
                                    objPallet.PalletUsedBy = Convert.ToDateTime(sdrReader["fldPalletUsedBy"]);
                                }

                                // Returning here leaves the using blocks, which call Dispose on
                                // the reader, command and connection; the explicit Close further
                                // down is then skipped.
                                return objPallet;
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
                scConnection.Close();
            }
            // No row with that ID.
            return null;
        }

        /// <summary>
        /// Same read as the connection-string overload, but on a connection the caller opened; the
        /// connection is left open for further calls.
        /// </summary>
        public static async Task<Pallet> GetPalletAsync(SqlConnection scConnection, long palletNo)
        {
            try
            {
                // The local Stock lookup runs on every call, even when the pallet has a location
                // of its own.
                PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
                long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
                string strQuery;
                strQuery = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, [fldPalletUsedBy], p.[fldPalletState] " +
                            "FROM [PALLET] AS p " +
                            "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                            "WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                Pallet objPallet = new Pallet
                                {
                                    PalletID = long.Parse(sdrReader["fldPalletID"].ToString()),
                                    PalletQuantity = double.Parse(sdrReader["fldPalletQuantity"].ToString()),
                                    PalletWeight = decimal.Parse(sdrReader["fldPalletWeight"].ToString()),
                                    PalletDateTime = DateTime.Parse(sdrReader["fldPalletDateTime"].ToString()),
                                    OperatorCode = long.Parse((sdrReader["fldOperatorCode"].ToString())),
                                    PalletProductCode = sdrReader["fldPalletProductCode"].ToString(),
                                    PalletProductDescription = sdrReader["fldPalletProductDescription"].ToString(),
                                    PalletLocationID = long.Parse(sdrReader["fldPalletLocationID"].ToString()),
                                    PalletCompleted = Convert.ToBoolean(sdrReader["fldPalletCompleted"]),
                                    PalletLocationDescription = sdrReader["fldPalletLocationDescription"].ToString(),
                                    PalletNote = sdrReader["fldPalletNote"].ToString(),
                                    PalletState = Convert.ToBoolean(sdrReader["fldPalletState"])
                                };

                                if (sdrReader["fldPalletUsedBy"] != DBNull.Value)
                                {
                                    objPallet.PalletUsedBy = Convert.ToDateTime(sdrReader["fldPalletUsedBy"]);
                                }

                                return objPallet;
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Null when no pallet matches; failures leave through the catch instead.
            return null;
        }

        /// <summary>
        /// Transaction-aware version of GetPalletAsync. The command is built with the caller's
        /// SqlTransaction so that the read runs in the same unit of work as the caller's other
        /// statements, for example right after InsertPalletAsync with the same transaction. There
        /// is no try/catch here, so exceptions pass straight through.
        /// </summary>
        public static async Task<Pallet> GetPalletAsync(SqlConnection scConnection, SqlTransaction stTransaction, long palletNo)
        {
            string strQuery;
            PalletLocation objPalletLocation = App.Database.GetPalletLocation("Stock");
            long palletLocationID = (objPalletLocation == null) ? 0 : objPalletLocation.PalletLocationID;
            strQuery = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], ISNULL(pl.[fldPalletLocationID], " + palletLocationID + ") AS fldPalletLocationID, ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, [fldPalletUsedBy], p.[fldPalletState] " +
                    "FROM [PALLET] AS p " +
                    "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] " +
                    "WHERE [fldPalletID] = @PalletID";

            // The third constructor argument attaches stTransaction to the command; the other
            // GetPalletAsync overloads leave it out.
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (sdrReader.HasRows && sdrReader.Read())
                        {
                            Pallet objPallet = new Pallet
                            {
                                PalletID = long.Parse(sdrReader["fldPalletID"].ToString()),
                                PalletQuantity = double.Parse(sdrReader["fldPalletQuantity"].ToString()),
                                PalletWeight = decimal.Parse(sdrReader["fldPalletWeight"].ToString()),
                                PalletDateTime = DateTime.Parse(sdrReader["fldPalletDateTime"].ToString()),
                                OperatorCode = long.Parse((sdrReader["fldOperatorCode"].ToString())),
                                PalletProductCode = sdrReader["fldPalletProductCode"].ToString(),
                                PalletProductDescription = sdrReader["fldPalletProductDescription"].ToString(),
                                PalletLocationID = long.Parse(sdrReader["fldPalletLocationID"].ToString()),
                                PalletCompleted = Convert.ToBoolean(sdrReader["fldPalletCompleted"]),
                                PalletLocationDescription = sdrReader["fldPalletLocationDescription"].ToString(),
                                PalletNote = sdrReader["fldPalletNote"].ToString(),
                                PalletState = Convert.ToBoolean(sdrReader["fldPalletState"])
                            };

                            if (sdrReader["fldPalletUsedBy"] != DBNull.Value)
                            {
                                objPallet.PalletUsedBy = Convert.ToDateTime(sdrReader["fldPalletUsedBy"]);
                            }

                            return objPallet;
                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }
            return null;
        }
        
        /// <summary>
        /// Inserts a new pallet row, lets the server assign its ID, writes that ID back onto
        /// objPallet and then adds the pallet to App.Database. The order matters: the local copy is
        /// saved only after PalletID holds the server value, so both stores carry the same ID.
        /// </summary>
        public static async Task<long> InsertPalletAsync(string strConnection, Pallet objPallet)
        {
            // -1 is only the starting value; a failure before the ID is read is rethrown from the
            // catch, not returned.
            long lngPalletID = -1;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the scalar is
                    // the identity generated by this INSERT in this scope, not one produced
                    // elsewhere, such as by a trigger.
                    string strQuery = "INSERT INTO [Pallet] ([fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletNote], [fldPalletProductCode], [fldPalletProductDescription], [fldPalletCompleted], [fldPalletLocationID], [fldPalletBatchNo], [fldPalletBayCode]) VALUES (@PalletQuantity, @PalletWeight, @PalletState, @PalletDateTime, @OperatorCode, @PalletNote, @PalletProductCode, @PalletProductDescription, @PalletCompleted, @PalletLocationID, @PalletBatchNo, @PalletBayCode); SELECT SCOPE_IDENTITY();";
                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        // Quantity and weight are sent as SmallMoney, which keeps at most four
                        // decimal places and a range of about plus or minus 214,748.
                        scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                        scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                        scCommand.Parameters.Add("@PalletState", SqlDbType.Bit).Value = objPallet.PalletState;
                        scCommand.Parameters.Add("@PalletDateTime", SqlDbType.DateTime).Value = objPallet.PalletDateTime;
                        // OperatorCode is a long on the Pallet but is sent as SmallInt, so only
                        // codes from -32768 to 32767 fit.
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = objPallet.OperatorCode;
                        // A null note is sent as an empty string; the other text values are passed
                        // as they are.
                        scCommand.Parameters.Add("@PalletNote", SqlDbType.NVarChar).Value = objPallet.PalletNote ?? "";
                        scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                        scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                        scCommand.Parameters.Add("@PalletCompleted", SqlDbType.Bit).Value = objPallet.PalletCompleted;
                        // The location ID comes from the Pallet itself; this insert does not apply
                        // the Stock fallback used by the queries.
                        scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = objPallet.PalletLocationID;
                        scCommand.Parameters.Add("@PalletBatchNo", SqlDbType.NVarChar).Value = objPallet.BatchID;
                        scCommand.Parameters.Add("@PalletBayCode", SqlDbType.NVarChar).Value = objPallet.BayCode;

                        // SCOPE_IDENTITY yields a numeric value, so the scalar goes through
                        // ToString and Converters.ConvertToLong rather than a direct cast.
                        lngPalletID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                        // The caller's object is updated in place, so the caller sees the new ID
                        // through objPallet as well as through the return value.
                        objPallet.PalletID = lngPalletID;

                        // The pallet is added to App.Database only after the server insert; if
                        // this local insert fails, the server row already exists and the exception
                        // is rethrown.
                        await App.Database.InsertPallet(objPallet);
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngPalletID;
        }

        /// <summary>
        /// Same insert and local save as the connection-string overload, on an open connection that
        /// the caller owns and that this method does not close.
        /// </summary>
        public static async Task<long> InsertPalletAsync(SqlConnection scConnection, Pallet objPallet)
        {
            long lngPalletID = -1;
            try
            {
                string strQuery = "INSERT INTO [Pallet] ([fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletNote], [fldPalletProductCode], [fldPalletProductDescription], [fldPalletCompleted], [fldPalletLocationID], [fldPalletBatchNo], [fldPalletBayCode]) VALUES (@PalletQuantity, @PalletWeight, @PalletState, @PalletDateTime, @OperatorCode, @PalletNote, @PalletProductCode, @PalletProductDescription, @PalletCompleted, @PalletLocationID, @PalletBatchNo, @PalletBayCode); SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                    scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                    scCommand.Parameters.Add("@PalletState", SqlDbType.Bit).Value = objPallet.PalletState;
                    scCommand.Parameters.Add("@PalletDateTime", SqlDbType.DateTime).Value = objPallet.PalletDateTime;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = objPallet.OperatorCode;
                    scCommand.Parameters.Add("@PalletNote", SqlDbType.NVarChar).Value = objPallet.PalletNote ?? "";
                    scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                    scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                    scCommand.Parameters.Add("@PalletCompleted", SqlDbType.Bit).Value = objPallet.PalletCompleted;
                    scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = objPallet.PalletLocationID;
                    scCommand.Parameters.Add("@PalletBatchNo", SqlDbType.NVarChar).Value = objPallet.BatchID;
                    scCommand.Parameters.Add("@PalletBayCode", SqlDbType.NVarChar).Value = objPallet.BayCode;

                    lngPalletID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                    objPallet.PalletID = lngPalletID;

                    await App.Database.InsertPallet(objPallet);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngPalletID;
        }

        /// <summary>
        /// Same insert on the caller's connection and transaction. App.Database.InsertPallet runs
        /// as soon as the server returns the ID, before the caller commits or rolls back
        /// stTransaction; a rollback undoes only the server row.
        /// </summary>
        public static async Task<long> InsertPalletAsync(SqlConnection scConnection, SqlTransaction stTransaction, Pallet objPallet)
        {
            long lngPalletID = -1;
            try
            {
                string strQuery = "INSERT INTO [Pallet] ([fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletNote], [fldPalletProductCode], [fldPalletProductDescription], [fldPalletCompleted], [fldPalletLocationID], [fldPalletBatchNo], [fldPalletBayCode]) VALUES (@PalletQuantity, @PalletWeight, @PalletState, @PalletDateTime, @OperatorCode, @PalletNote, @PalletProductCode, @PalletProductDescription, @PalletCompleted, @PalletLocationID, @PalletBatchNo, @PalletBayCode); SELECT SCOPE_IDENTITY();";
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                    scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                    scCommand.Parameters.Add("@PalletState", SqlDbType.Bit).Value = objPallet.PalletState;
                    scCommand.Parameters.Add("@PalletDateTime", SqlDbType.DateTime).Value = objPallet.PalletDateTime;
                    scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = objPallet.OperatorCode;
                    scCommand.Parameters.Add("@PalletNote", SqlDbType.NVarChar).Value = objPallet.PalletNote ?? "";
                    scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                    scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                    scCommand.Parameters.Add("@PalletCompleted", SqlDbType.Bit).Value = objPallet.PalletCompleted;
                    scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = objPallet.PalletLocationID;
                    scCommand.Parameters.Add("@PalletBatchNo", SqlDbType.NVarChar).Value = objPallet.BatchID;
                    scCommand.Parameters.Add("@PalletBayCode", SqlDbType.NVarChar).Value = objPallet.BayCode;

                    lngPalletID = Converters.ConvertToLong(scCommand.ExecuteScalar().ToString());
                    objPallet.PalletID = lngPalletID;

                    await App.Database.InsertPallet(objPallet);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngPalletID;
        }

        /// <summary>
        /// Inserts a pallet row under the ID given in lngID instead of letting the identity column
        /// choose one, then stores the pallet in App.Database with that ID.
        /// </summary>
        public static async Task<long> InsertPalletAsync(string strConnection, Pallet objPallet, long lngID)
        {
            long lngPalletID;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // SET IDENTITY_INSERT [Pallet] ON allows an explicit value in the identity
                    // column for this session. The batch turns it OFF right after the INSERT,
                    // because a session can have it ON for only one table at a time.
                    String strQuery = "SET IDENTITY_INSERT [Pallet] ON; INSERT INTO [Pallet] ([fldPalletID], [fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletNote], [fldPalletProductCode], [fldPalletProductDescription], [fldPalletCompleted], [fldPalletLocationID], [fldPalletBatchNo], [fldPalletBayCode]) VALUES (@PalletID, @PalletQuantity, @PalletWeight, @PalletState, @PalletDateTime, @OperatorCode, @PalletNote, @PalletProductCode, @PalletProductDescription, @PalletCompleted, @PalletLocationID, @PalletBatchNo, @PalletBayCode); SET IDENTITY_INSERT [Pallet] OFF; SELECT SCOPE_IDENTITY();";
                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        // lngID, not objPallet.PalletID, supplies the explicit ID;
                        // objPallet.PalletID is overwritten afterwards with the value read back.
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngID;
                        scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                        scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                        scCommand.Parameters.Add("@PalletState", SqlDbType.Bit).Value = objPallet.PalletState;
                        scCommand.Parameters.Add("@PalletDateTime", SqlDbType.DateTime).Value = objPallet.PalletDateTime;
                        scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = objPallet.OperatorCode;
                        scCommand.Parameters.Add("@PalletNote", SqlDbType.NVarChar).Value = objPallet.PalletNote ?? "";
                        scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                        scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                        scCommand.Parameters.Add("@PalletCompleted", SqlDbType.Bit).Value = objPallet.PalletCompleted;
                        scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = objPallet.PalletLocationID;
                        scCommand.Parameters.Add("@PalletBatchNo", SqlDbType.NVarChar).Value = objPallet.BatchID;
                        scCommand.Parameters.Add("@PalletBayCode", SqlDbType.NVarChar).Value = objPallet.BayCode;

                        // Unlike the generated-ID overloads, the scalar is cast directly. It must
                        // arrive as a boxed decimal, otherwise the unboxing throws
                        // InvalidCastException; the decimal is then narrowed to long, so 5000
                        // becomes 5000L.
                        lngPalletID = (long)((decimal)scCommand.ExecuteScalar());
                        objPallet.PalletID = lngPalletID;

                        await App.Database.InsertPallet(objPallet);
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lngPalletID;
        }

        /// <summary>
        /// Explicit-ID insert on the caller's open connection, with no try/catch, so any failure
        /// propagates directly.
        /// </summary>
        public static async Task<long> InsertPalletAsync(SqlConnection scConnection, Pallet objPallet, long lngID)
        {
            String strQuery = "SET IDENTITY_INSERT [Pallet] ON; INSERT INTO [Pallet] ([fldPalletID], [fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletNote], [fldPalletProductCode], [fldPalletProductDescription], [fldPalletCompleted], [fldPalletLocationID], [fldPalletBatchNo], [fldPalletBayCode]) VALUES (@PalletID, @PalletQuantity, @PalletWeight, @PalletState, @PalletDateTime, @OperatorCode, @PalletNote, @PalletProductCode, @PalletProductDescription, @PalletCompleted, @PalletLocationID, @PalletBatchNo, @PalletBayCode); SET IDENTITY_INSERT [Pallet] OFF; SELECT SCOPE_IDENTITY();";
            long lngPalletID;
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngID;
                scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                scCommand.Parameters.Add("@PalletState", SqlDbType.Bit).Value = objPallet.PalletState;
                scCommand.Parameters.Add("@PalletDateTime", SqlDbType.DateTime).Value = objPallet.PalletDateTime;
                scCommand.Parameters.Add("@OperatorCode", SqlDbType.SmallInt).Value = objPallet.OperatorCode;
                scCommand.Parameters.Add("@PalletNote", SqlDbType.NVarChar).Value = objPallet.PalletNote ?? "";
                scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                scCommand.Parameters.Add("@PalletCompleted", SqlDbType.Bit).Value = objPallet.PalletCompleted;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = objPallet.PalletLocationID;
                scCommand.Parameters.Add("@PalletBatchNo", SqlDbType.NVarChar).Value = objPallet.BatchID;
                scCommand.Parameters.Add("@PalletBayCode", SqlDbType.NVarChar).Value = objPallet.BayCode;

                lngPalletID = (long)((decimal)scCommand.ExecuteScalar());
                objPallet.PalletID = lngPalletID;

                await App.Database.InsertPallet(objPallet);
            }
            return lngPalletID;
        }

        /// <summary>
        /// Writes the pallet's quantity, weight, product code and description to the row with its
        /// PalletID, then saves the pallet to App.Database. State, note, location and completion
        /// are left as they are on the server.
        /// </summary>
        public static async Task<int> UpdatePalletAsync(string strConnection, Pallet objPallet)
        {
            int intRowAffected = 0;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    string strQuery = "UPDATE [Pallet] SET [fldPalletQuantity] = @PalletQuantity, [fldPalletWeight] = @PalletWeight, [fldPalletProductCode] = @PalletProductCode, [fldPalletProductDescription] = @PalletDescription WHERE [fldPalletID] = @PalletID";
                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                        scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                        scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                        scCommand.Parameters.Add("@PalletDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                        scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;

                        // The row count is kept for the caller; 0 means no pallet has that ID.
                        intRowAffected = scCommand.ExecuteNonQuery();

                        // SavePallet runs whatever the row count, so a pallet missing on the
                        // server is still saved locally.
                        await App.Database.SavePallet(objPallet);
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// Same update on the caller's connection, awaited through ExecuteNonQueryAsync; the local
        /// SavePallet follows the server update.
        /// </summary>
        public static async Task<int> UpdatePalletAsync(SqlConnection scConnection, Pallet objPallet)
        {
            int intRowAffected = 0;
            try
            {
                string strQuery = "UPDATE [Pallet] SET [fldPalletQuantity] = @PalletQuantity, [fldPalletWeight] = @PalletWeight, [fldPalletProductCode] = @PalletProductCode, [fldPalletProductDescription] = @PalletDescription WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                    scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                    scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                    scCommand.Parameters.Add("@PalletDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                    scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;

                    intRowAffected = await scCommand.ExecuteNonQueryAsync();

                    await App.Database.SavePallet(objPallet);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// Opens a connection, delegates to the SqlConnection overload and closes the connection
        /// again; the returned count is the one that overload reports.
        /// </summary>
        public static async Task<int> MarkPalletAsCompleteAsync(string strConnection, Pallet objPallet, bool blPalletUseByCartonExp)
        {
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                int intRowAffected = await MarkPalletAsCompleteAsync(scConnection, objPallet, blPalletUseByCartonExp);
                scConnection.Close();

                return intRowAffected;
            }
        }

        /// <summary>
        /// Marks the pallet completed and, in the same UPDATE, recomputes its totals from its
        /// cartons: quantity and weight from unsold cartons, used-by date from the earliest carton
        /// date, and pack-on date from the earliest transaction. A statement read from the
        /// "UpdatePalletDescription" resource runs after it in the same batch. When a positive
        /// count comes back, the pallet is removed from App.Database.
        /// </summary>
        public static async Task<int> MarkPalletAsCompleteAsync(SqlConnection scConnection, Pallet objPallet, bool blPalletUseByCartonExp)
        {
            // blPalletUseByCartonExp chooses which transaction column sets fldPalletUsedBy: true
            // uses the cartons' expiry dates, false uses their transaction dates. Only these two
            // fixed column names can reach the SQL text.
            string strOrderColumn = "fldTransactionExpiryDate";
            // Whichever column is chosen, fldPalletUsedBy takes its first value in ascending order
            // across all the pallet's cartons, sold or not. SQL Server sorts NULL first, so one
            // carton without that date makes the result NULL, and a pallet with no cartons also
            // gets NULL. PalletPackOnDate is the earliest transaction date, found the same way.
            if (!blPalletUseByCartonExp) strOrderColumn = "fldTransactionDateTime";

            // Each total joins PalletDetails to [TRANSACTION] for this pallet and counts only rows
            // with fldPalletCartonSold = 0. Because of GROUP BY, a pallet with no unsold cartons
            // makes the subquery return no row, and ISNULL turns that into 0. Example: three
            // unsold cartons of 10.5 each plus one sold carton give quantity 3 and weight 31.5.
            // The same values go to the fld columns and to PalletTotalQty and PalletTotalWgt.
            string strQuery = "UPDATE [PALLET] SET [fldPalletCompleted] = 1, " +
                              "fldPalletQuantity = ISNULL((SELECT TOP(1) COUNT(pd.fldTransactionID) as PalletTotalQty FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "fldPalletWeight = ISNULL((SELECT TOP(1) COALESCE(SUM(t.fldTransactionNetWeight), 0) as PalletTotalWeight FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "PalletTotalQty = ISNULL((SELECT TOP(1) COUNT(pd.fldTransactionID) as PalletTotalQty FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "PalletTotalWgt = ISNULL((SELECT TOP(1) COALESCE(SUM(t.fldTransactionNetWeight), 0) as PalletTotalWeight FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "fldPalletUsedBy = (SELECT TOP (1) [TRANSACTION]." + strOrderColumn + " FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE PalletDetails.fldPalletID = @PalletID ORDER BY [TRANSACTION]." + strOrderColumn + " ASC), " +
                              "PalletPackOnDate = (SELECT TOP (1) [TRANSACTION].fldTransactionDateTime FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE PalletDetails.fldPalletID = @PalletID ORDER BY [TRANSACTION].fldTransactionDateTime ASC) " +
                              "WHERE [fldPalletID] = @PalletID; " + Application.Current.Resources["UpdatePalletDescription"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                // Only @PalletID is referenced by the UPDATE built here, so the quantity, weight,
                // description and product code parameters can be read only by the appended
                // resource statement. They carry the values objPallet held before the totals were
                // recomputed.
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                scCommand.Parameters.Add("@PalletDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;

                // The count is whatever ExecuteNonQuery reports for the whole batch, including the
                // appended statement.
                int intRowAffected = scCommand.ExecuteNonQuery();
                if (intRowAffected > 0)
                {
                    // A completed pallet is deleted from App.Database rather than saved, so after
                    // completion it has no local copy through this path.
                    await App.Database.DeletePallet(objPallet);
                }

                return intRowAffected;
            }
        }

        /// <summary>
        /// Same completion update inside the caller's transaction. App.Database.DeletePallet runs
        /// before the caller commits or rolls back; a rollback restores only the server row.
        /// </summary>
        public static async Task<int> MarkPalletAsCompleteAsync(SqlConnection scConnection, SqlTransaction stTransaction, Pallet objPallet, bool blPalletUseByCartonExp)
        {
            string strOrderColumn = "fldTransactionExpiryDate";
            if (!blPalletUseByCartonExp) strOrderColumn = "fldTransactionDateTime";

            string strQuery = "UPDATE [PALLET] SET [fldPalletCompleted] = 1, " +
                              "fldPalletQuantity = ISNULL((SELECT TOP(1) COUNT(pd.fldTransactionID) as PalletTotalQty FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "fldPalletWeight = ISNULL((SELECT TOP(1) COALESCE(SUM(t.fldTransactionNetWeight), 0) as PalletTotalWeight FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "PalletTotalQty = ISNULL((SELECT TOP(1) COUNT(pd.fldTransactionID) as PalletTotalQty FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "PalletTotalWgt = ISNULL((SELECT TOP(1) COALESCE(SUM(t.fldTransactionNetWeight), 0) as PalletTotalWeight FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0 GROUP BY pd.fldPalletID), 0), " +
                              "fldPalletUsedBy = (SELECT TOP (1) [TRANSACTION]." + strOrderColumn + " FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE PalletDetails.fldPalletID = @PalletID ORDER BY [TRANSACTION]." + strOrderColumn + " ASC), " +
                              "PalletPackOnDate = (SELECT TOP (1) [TRANSACTION].fldTransactionDateTime FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE PalletDetails.fldPalletID = @PalletID ORDER BY [TRANSACTION].fldTransactionDateTime ASC) " +
                              "WHERE [fldPalletID] = @PalletID; " + Application.Current.Resources["UpdatePalletDescription"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                scCommand.Parameters.Add("@PalletQuantity", SqlDbType.SmallMoney).Value = objPallet.PalletQuantity;
                scCommand.Parameters.Add("@PalletWeight", SqlDbType.SmallMoney).Value = objPallet.PalletWeight;
                scCommand.Parameters.Add("@PalletDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;
                scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;

                int intRowAffected = scCommand.ExecuteNonQuery();
                if (intRowAffected > 0)
                {
                    await App.Database.DeletePallet(objPallet);
                }

                return intRowAffected;
            }
        }

        /// <summary>
        /// Counts the detail rows linked to a pallet, sold cartons included, on its own connection.
        /// COUNT without GROUP BY always yields one row, so a pallet with no details, or an unknown
        /// ID, gives 0 from the query itself.
        /// </summary>
        public static int GetPalletAmount(string strConnection, long palletNo)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT COUNT([fldTransactionID]) AS TransactionCount FROM [PalletDetails] WHERE [fldPalletID] = @PalletID", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows && sdrReader.Read())
                                {
                                    // The count is read as text and converted. This return leaves
                                    // the using blocks, so Dispose runs and the Close below is
                                    // skipped.
                                    return Converters.ConvertToInteger(sdrReader["TransactionCount"].ToString());
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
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

            // Reached only if the reader reports no row.
            return 0;
        }

        /// <summary>
        /// Same count on the caller's open connection.
        /// </summary>
        public static int GetPalletAmount(SqlConnection scConnection, long palletNo)
        {
            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT COUNT([fldTransactionID]) AS TransactionCount FROM [PalletDetails] WHERE [fldPalletID] = @PalletID", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    
                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                return Converters.ConvertToInteger(sdrReader["TransactionCount"].ToString());
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return 0;
        }

        /// <summary>
        /// Sets objPallet's product code and description from the products of the cartons on it,
        /// without writing anything to the database. One distinct product gives that product's code
        /// and description; more than one gives strPalletMix for both; no cartons leaves objPallet
        /// unchanged.
        /// </summary>
        public static void GetPalletDescription(string strConnection, Pallet objPallet, string strPalletMix)
        {
            int rowCount = 0;
            string strProductCode = "";
            string strProductDescription = "";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // Grouping by product code, description and pallet ID, filtered by HAVING on
                    // the pallet, yields one row per distinct product on the pallet. Cartons reach
                    // PRODUCT through their transaction's product code, so a carton whose code has
                    // no PRODUCT row is not counted.
                    using (SqlCommand scCommand = new SqlCommand("SELECT PRODUCT.fldProductCode, PRODUCT.fldProductDescription FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PRODUCT ON [TRANSACTION].fldProductCode = PRODUCT.fldProductCode GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductDescription, fldPalletID HAVING fldPalletID = @PalletID", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows)
                                {
                                    while (sdrReader.Read())
                                    {
                                        // Each row overwrites the code and description, so after
                                        // the loop they hold the last product read; they are used
                                        // only when exactly one row was counted.
                                        rowCount += 1;
                                        strProductCode = sdrReader["fldProductCode"].ToString();
                                        strProductDescription = sdrReader["fldProductDescription"].ToString();
                                    }

                                    // Example: cartons of products A, A and B give two rows, so
                                    // both fields become strPalletMix; cartons of A only give one
                                    // row, and the pallet takes A's code and description.
                                    if (rowCount > 1) //Pallet Mix
                                    {
                                        objPallet.PalletProductCode = strPalletMix;
                                        objPallet.PalletProductDescription = strPalletMix;
                                    }
                                    else if (rowCount == 1)
                                    {
                                        objPallet.PalletProductCode = strProductCode;
                                        objPallet.PalletProductDescription = strProductDescription;
                                    }
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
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
        }

        /// <summary>
        /// Same product lookup on the caller's open connection. The result stays on objPallet until
        /// the caller writes it, for example with SetPalletDescriptionAsync.
        /// </summary>
        public static void GetPalletDescription(SqlConnection scConnection, Pallet objPallet, string strPalletMix)
        {
            int rowCount = 0;
            string strProductCode = "";
            string strProductDescription = "";
            
            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT PRODUCT.fldProductCode, PRODUCT.fldProductDescription FROM PalletDetails INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PRODUCT ON [TRANSACTION].fldProductCode = PRODUCT.fldProductCode GROUP BY PRODUCT.fldProductCode, PRODUCT.fldProductDescription, fldPalletID HAVING fldPalletID = @PalletID", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;

                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    rowCount += 1;
                                    strProductCode = sdrReader["fldProductCode"].ToString();
                                    strProductDescription = sdrReader["fldProductDescription"].ToString();
                                }

                                if (rowCount > 1) //Pallet Mix
                                {
                                    objPallet.PalletProductCode = strPalletMix;
                                    objPallet.PalletProductDescription = strPalletMix;
                                }
                                else if (rowCount == 1)
                                {
                                    objPallet.PalletProductCode = strProductCode;
                                    objPallet.PalletProductDescription = strProductDescription;
                                }
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        
        /// <summary>
        /// Removes every carton of one product from a pallet, recomputes the pallet's quantity and
        /// weight from what is left, and deletes the pallet row when nothing unsold remains. The
        /// return value is the count reported for the whole batch. App.Database is not touched
        /// here.
        /// </summary>
        public static int ClearPallet(string strConnection, long lngPalletID, string strProductCode)
        {
            int intRowsAffected;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The batch runs in order. First it deletes this pallet's detail rows whose
                    // transaction has the product code; the transactions themselves stay. Then it
                    // sets quantity and weight from the unsold cartons still on the pallet.
                    // Finally it deletes the pallet row if the unsold count and weight are both 0
                    // or less. The middle UPDATE joins a grouped subquery, so when no unsold
                    // cartons remain it changes nothing, and the final step then deletes the row.
                    using (SqlCommand scCommand = new SqlCommand("DELETE pd FROM PalletDetails pd INNER JOIN [TRANSACTION] t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID LIKE @PalletID AND t.fldProductCode = @ProductCode; " +
                                                                 "UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID]; " +
                                                                 "IF ((SELECT TOP(1) COUNT(pd.fldTransactionID) as PalletTotalQty FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0) <= 0 AND (SELECT TOP(1) COALESCE(SUM(t.fldTransactionNetWeight), 0) as PalletTotalWeight FROM PalletDetails as pd INNER JOIN [TRANSACTION] as t ON t.fldTransactionID = pd.fldTransactionID WHERE pd.fldPalletID = @PalletID AND pd.fldPalletCartonSold = 0) <= 0) " +
                                                                 "DELETE FROM PALLET WHERE fldPalletID = @PalletID;", scConnection))
                    {
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        // Example: a pallet with three unsold cartons of A and two of B, cleared
                        // of A, keeps two cartons and gets quantity 2 with their summed weight;
                        // cleared again of B, it is deleted. Sold cartons are not counted, so a
                        // pallet left holding only sold cartons is deleted too.
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Returns the IDs of pallets whose note matches strPurchasOrderNo and that hold at least
        /// one carton of the given product. The list has one entry per matching carton, so a pallet
        /// with four such cartons appears four times; no match gives an empty list.
        /// </summary>
        public static List<long> GetPurchaseOrderPallets(string strConnection, string strPurchasOrderNo, string strProductCode)
        {
            List<long> lstIDs = new List<long>();

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT [PALLET].[fldPalletID] FROM [PALLET] INNER JOIN PalletDetails ON PalletDetails.fldPalletID = [PALLET].fldPalletID INNER JOIN [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID WHERE fldPalletNote LIKE @PurchaseOrderNo AND [TRANSACTION].fldProductCode = @ProductCode;", scConnection))
                    {
                        // The purchase order number is used as the LIKE pattern exactly as given,
                        // with no % added. It must match the whole note unless the caller includes
                        // wildcards, and any _ or % in it acts as a wildcard.
                        scCommand.Parameters.Add("@PurchaseOrderNo", SqlDbType.NVarChar).Value = strPurchasOrderNo;
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows)
                                {
                                    while (sdrReader.Read())
                                    {
                                        lstIDs.Add(Converters.ConvertToLong(sdrReader["fldPalletID"].ToString()));
                                    }
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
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

            return lstIDs;
        }

        /// <summary>
        /// Writes only the product code and description of objPallet to its server row, then saves
        /// objPallet to App.Database whether or not a row was updated.
        /// </summary>
        public static async Task<int> SetPalletDescriptionAsync(string strConnection, Pallet objPallet)
        {
            int intRowsAffected;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    string strQuery = "UPDATE [Pallet] SET [fldPalletProductCode] = @PalletProductCode, [fldPalletProductDescription] = @PalletProductDescription WHERE [fldPalletID] = @PalletID;";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                        scCommand.Parameters.Add("@PalletProductCode", SqlDbType.NVarChar).Value = objPallet.PalletProductCode;
                        scCommand.Parameters.Add("@PalletProductDescription", SqlDbType.NVarChar).Value = objPallet.PalletProductDescription;

                        intRowsAffected = scCommand.ExecuteNonQuery();

                        await App.Database.SavePallet(objPallet);
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsAffected;
        }

        /// <summary>
        /// Marks a whole pallet sold with three statements in one batch. The pallet moves to the
        /// location whose description contains "Sold", and its note becomes the company name. Every
        /// detail row of the pallet gets fldPalletCartonSold = 1. Each carton transaction takes the
        /// "Sold" state and the sold flag, with the company name as its note. App.Database is not
        /// updated.
        /// </summary>
        public static int MarkPalletAsSold(string strConnection, long lngPalletID, string strCompanyName)
        {
            int intRowsAffected;
            // The pallet note and the transaction notes both receive strCompanyName; this copy
            // only feeds the separate @Note parameter.
            string strCartonSoldNote = strCompanyName;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The location and state rows are found by description with LIKE '%Sold%',
                    // joined with no link to the pallet. If no description contains Sold, that
                    // UPDATE changes nothing. If several do, each updated row takes one of them,
                    // and the query does not fix which.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID,[fldPalletNote] = @Note FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Sold%' WHERE fldPalletID = @PalletID; " +
                                                                 "UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE fldPalletID = @PalletID; " +
                                                                 "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 1,[TRANSACTION].fldTrasnactionNote = @CompanyName FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Sold%' WHERE PD.fldPalletID = @PalletID;", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        scCommand.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = strCompanyName;
                        scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strCartonSoldNote;
                        // Once the detail rows are marked sold, totals that count only
                        // fldPalletCartonSold = 0, such as UpdatePallet and
                        // MarkPalletAsCompleteAsync, treat these cartons as gone.
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same three-step sale on the caller's open connection, with the company name written to
        /// the pallet note and the transaction notes.
        /// </summary>
        public static int MarkPalletAsSold(SqlConnection scConnection, long lngPalletID, string strCompanyName)
        {
            int intRowsAffected;
            string strCartonSoldNote = strCompanyName;
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID,[fldPalletNote] = @Note FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Sold%' WHERE fldPalletID = @PalletID; " +
                                                             "UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE fldPalletID = @PalletID; " +
                                                             "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 1,[TRANSACTION].fldTrasnactionNote = @CompanyName FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Sold%' WHERE PD.fldPalletID = @PalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = strCompanyName;
                    scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strCartonSoldNote;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Sale without a company name. The pallet location, the detail sold flags, and the
        /// transaction state and sold flag are set as in the other overloads, while the pallet and
        /// transaction notes keep their current values.
        /// </summary>
        public static int MarkPalletAsSold(SqlConnection scConnection, long lngPalletID)
        {
            int intRowsAffected;
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Sold%' WHERE fldPalletID = @PalletID; " +
                                                             "UPDATE [PalletDetails] SET [fldPalletCartonSold] = 1 WHERE fldPalletID = @PalletID; " +
                                                             "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 1 FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Sold%' WHERE PD.fldPalletID = @PalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Changes only the pallet's location to the one whose description contains "Sold"; detail
        /// rows and transactions are left as they are.
        /// </summary>
        public static int MarkPalletLocationSold(SqlConnection scConnection, long lngPalletID)
        {
            int intRowsAffected;
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Sold%' WHERE fldPalletID = @PalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Moves only the pallet's location to the one whose description contains "stock"; whether
        /// that match ignores case depends on the column's collation. When no such location exists
        /// or the ID is unknown, no pallet row changes.
        /// </summary>
        public static int MarkPalletLocationStock(SqlConnection scConnection, long lngPalletID)
        {
            int intRowsAffected;
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%stock%' WHERE fldPalletID = @PalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Sets the pallet's fldPalletLocationID to the given ID on its own connection; the
        /// pallet's details and transactions are not changed, and App.Database is not updated.
        /// </summary>
        public static int SetPalletLocation(string strConnection, long lngPalletID, int intPalletLocationID)
        {
            int intRowsAffected;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [Pallet] SET [fldPalletLocationID] = @fldPalletLocationID WHERE [fldPalletID] = @PalletID;", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Int).Value = intPalletLocationID;
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same location update on the caller's open connection.
        /// </summary>
        public static int SetPalletLocation(SqlConnection scConnection, long lngPalletID, int intPalletLocationID)
        {
            int intRowsAffected;
            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Pallet] SET [fldPalletLocationID] = @fldPalletLocationID WHERE [fldPalletID] = @PalletID;", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.Int).Value = intPalletLocationID;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Deletes the pallet row by ID and, only when a row was deleted, removes the pallet from
        /// App.Database too. This statement deletes no PalletDetails rows.
        /// </summary>
        public static async Task<int> DeletePallet(string strConnection, long lngPalletID)
        {
            int intRowAffected;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    string strQuery = "DELETE FROM [PALLET] WHERE [fldPalletID] = @PalletID";

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                        intRowAffected = scCommand.ExecuteNonQuery();
                        // An ID with no server row returns 0 and leaves App.Database as it is.
                        if (intRowAffected > 0)
                        {
                            await App.Database.DeletePallet(lngPalletID);
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// Same delete on the caller's open connection.
        /// </summary>
        public static async Task<int> DeletePallet(SqlConnection scConnection, long lngPalletID)
        {
            int intRowAffected;
            try
            {
                string strQuery = "DELETE FROM [PALLET] WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                    intRowAffected = scCommand.ExecuteNonQuery();
                    if (intRowAffected > 0)
                    {
                        await App.Database.DeletePallet(lngPalletID);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// Same delete, but with blnThrow false any exception, whether from the server delete or
        /// from App.Database, is swallowed. The method then returns the count it had reached: 0 if
        /// the server delete failed, or the deleted count if only the local delete failed.
        /// </summary>
        public static async Task<int> DeletePallet(SqlConnection scConnection, long lngPalletID, bool blnThrow)
        {
            int intRowAffected = 0;
            try
            {
                string strQuery = "DELETE FROM [PALLET] WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                    intRowAffected = scCommand.ExecuteNonQuery();
                    if (intRowAffected > 0)
                    {
                        await App.Database.DeletePallet(lngPalletID);
                    }
                }
            }
            catch (Exception ex)
            {
                // With blnThrow true the exception is rethrown as in the other DeletePallet
                // overloads; otherwise the catch ends and execution falls through to the return.
                if (blnThrow)
                {
                    throw ex;
                }
            }
            return intRowAffected;
        }

        /// <summary>
        /// Deletes the pallet only if no PalletDetails row still points to it, inside the caller's
        /// transaction, and mirrors a successful delete in App.Database.
        /// </summary>
        public static async Task<int> DeletePalletIfEmpty(SqlConnection scConnection, SqlTransaction stTransaction, long lngPalletID)
        {
            // The server checks for details in the same batch as the delete, so the client does
            // not count details first. When any detail exists, the DELETE does not run and no
            // pallet row is removed.
            string strQuery = "IF NOT EXISTS(SELECT * FROM [PalletDetails] WHERE [fldPalletID] = @PalletID) BEGIN DELETE FROM [PALLET] WHERE [fldPalletID] = @PalletID; END";

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                int intRowAffected = await scCommand.ExecuteNonQueryAsync();
                // The local delete depends on a positive count from the server call.
                if (intRowAffected > 0)
                {
                    await App.Database.DeletePallet(lngPalletID);
                }

                return intRowAffected;
            }
        }

        /// <summary>
        /// Reads the product code stored on the pallet row, on its own connection. It returns an
        /// empty string when the pallet is not found, and also for a NULL code when the reader
        /// gives DBNull, since DBNull.ToString() is empty.
        /// </summary>
        public static string GetProductCode(string strConnection, long lngPalletID)
        {
            String strReturn = "";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT fldPalletProductCode FROM Pallet WHERE (fldPalletID = @fldPalletID)", scConnection))
                    {
                        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows && sdrReader.Read())
                                {
                                    strReturn = sdrReader["fldPalletProductCode"].ToString();
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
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

            return strReturn;
        }

        /// <summary>
        /// Same lookup on the caller's open connection.
        /// </summary>
        public static string GetProductCode(SqlConnection scConnection, long lngPalletID)
        {
            String strReturn = "";

            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT fldPalletProductCode FROM Pallet WHERE (fldPalletID = @fldPalletID)", scConnection))
                {
                    scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;

                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                strReturn = sdrReader["fldPalletProductCode"].ToString();
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strReturn;
        }

        /// <summary>
        /// Returns true when the pallet's current location has a description containing strState,
        /// for example "Sold" or "Stock". It returns false when the pallet is unknown, has no
        /// matching location row, or sits at some other location.
        /// </summary>
        public static bool CheckLocation(string strConnection, long lngPalletID, string strState)
        {
            Boolean bReturn = false;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("SELECT PalletLocation.fldPalletLocationID FROM Pallet INNER JOIN PalletLocation ON PalletLocation.fldPalletLocationID = Pallet.fldPalletLocationID WHERE (fldPalletID = @fldPalletID AND PalletLocation.fldPalletLocationDescription like @State);", scConnection))
                    {
                        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletID;
                        // strState is wrapped in %, so "Stock" matches a location described as
                        // "Main Stock Area", and an empty strState matches any location row with a
                        // non-NULL description.
                        scCommand.Parameters.Add("@State", SqlDbType.NVarChar).Value = "%" + strState + "%";

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.Read())
                                {
                                    // Read returned true, so a row exists and HasRows is true
                                    // here; when Read finds nothing, the result stays false.
                                    bReturn = sdrReader.HasRows;
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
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

            return bReturn;
        }

        /// <summary>
        /// Reverses a sale for several pallets at once, on its own connection from
        /// MyDeclaration.SQLConnectionString. Their detail rows are marked unsold, the pallets move
        /// to the location whose description contains "Stock", and their transactions take the
        /// Stock state with sold flag 0 and an empty note and customer. Unlike the overloads on a
        /// caller's connection, this one leaves fldTransactionOrderID unchanged.
        /// </summary>
        public static int MarkPalletAsUnSold(List<long> lstPalletIDs)
        {
            int intRowsAffected = 0;

            // Each ID gets a named parameter built from its index, so three IDs give @t0, @t1 and
            // @t2, which are joined into an IN list. The list must hold at least one ID, because
            // an empty list produces IN () and the server rejects the batch. SQL Server also
            // accepts at most 2100 parameters per command, which caps the list size.
            string[] paramPallets = lstPalletIDs.Select((s, i) => "@t" + i.ToString()).ToArray();
                        
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    // The same IN list appears in all three statements. Detail rows are reset
                    // first, then pallet locations, then transactions, which are found through the
                    // pallets' detail rows.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 0 WHERE [fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                                 "UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Stock%' WHERE [fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                                 "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 0,[TRANSACTION].fldTrasnactionNote = '',[TRANSACTION].fldTransactionCustomer = '' FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Stock%' WHERE PD.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ");", scConnection))
                    {
                        // Names and values are paired by index, so paramPallets[i] carries
                        // lstPalletIDs[i]; a duplicate ID only repeats a value in the IN list.
                        for (int intIndex = 0; intIndex < lstPalletIDs.Count; intIndex++)
                        {
                            scCommand.Parameters.Add(paramPallets[intIndex], SqlDbType.BigInt).Value = lstPalletIDs[intIndex];
                        }

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same multi-pallet unsell on the caller's open connection; this version also clears
        /// fldTransactionOrderID on the transactions.
        /// </summary>
        public static int MarkPalletAsUnSold(SqlConnection scConnection, List<long> lstPalletIDs)
        {
            int intRowsAffected = 0;

            string[] paramPallets = lstPalletIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 0 WHERE [fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                             "UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Stock%' WHERE [fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                             "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 0,[TRANSACTION].fldTrasnactionNote = '',[TRANSACTION].fldTransactionCustomer = '', [fldTransactionOrderID] = NULL FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Stock%' WHERE PD.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ");", scConnection))
                {
                    for (int intIndex = 0; intIndex < lstPalletIDs.Count; intIndex++)
                    {
                        scCommand.Parameters.Add(paramPallets[intIndex], SqlDbType.BigInt).Value = lstPalletIDs[intIndex];
                    }

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Unsells only the cartons of one product on the given pallets. Detail flags and
        /// transactions are reset only where the transaction has strProductCode, but every listed
        /// pallet still moves to the Stock location, even if cartons of other products on it stay
        /// sold.
        /// </summary>
        public static int MarkPalletAsUnSold(SqlConnection scConnection, List<long> lstPalletIDs, string strProductCode)
        {
            int intRowsAffected = 0;

            string[] paramPallets = lstPalletIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try
            {
                // Both the detail update and the transaction update filter on t.[fldProductCode],
                // so cartons of other products keep their sold state, note, customer and order ID.
                using (SqlCommand scCommand = new SqlCommand("UPDATE pd SET pd.[fldPalletCartonSold] = 0 FROM [TRANSACTION] AS t INNER JOIN [PalletDetails] AS pd ON T.fldTransactionID = pd.fldTransactionID WHERE pd.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ") AND t.[fldProductCode] = @fldProductCode; " +
                                                             "UPDATE p SET p.[fldPalletLocationID] = pl.fldPalletLocationID FROM [PALLET] AS p INNER JOIN [PalletLocation] AS pl ON pl.fldPalletLocationDescription LIKE '%Stock%' WHERE p.[fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                             "UPDATE t SET t.fldTransactionStateID = ts.fldTransactionStateID, t.fldTransactionSold = 0, t.fldTrasnactionNote = '', t.fldTransactionCustomer = '', [fldTransactionOrderID] = NULL FROM [TRANSACTION] AS t INNER JOIN [PalletDetails] AS pd ON t.fldTransactionID = pd.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS ts ON ts.fldTransactionStateDescription LIKE '%Stock%' WHERE pd.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ") AND t.[fldProductCode] = @fldProductCode;", scConnection))
                {
                    for (int intIndex = 0; intIndex < lstPalletIDs.Count; intIndex++)
                    {
                        scCommand.Parameters.Add(paramPallets[intIndex], SqlDbType.BigInt).Value = lstPalletIDs[intIndex];
                    }

                    // One product code parameter serves both filtering statements.
                    scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Like the product overload, but also limited to cartons whose transaction belongs to
        /// order intOrderID.
        /// </summary>
        public static int MarkPalletAsUnSold(SqlConnection scConnection, List<long> lstPalletIDs, string strProductCode, int intOrderID)
        {
            int intRowsAffected = 0;

            string[] paramPallets = lstPalletIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            try
            {
                // Order matters here. The detail rows are reset first, while their transactions
                // still carry @OrderID; the last statement then clears fldTransactionOrderID.
                // Running the transaction update first would leave the detail filter matching
                // nothing.
                using (SqlCommand scCommand = new SqlCommand("UPDATE pd SET pd.[fldPalletCartonSold] = 0 FROM [TRANSACTION] AS t INNER JOIN [PalletDetails] AS pd ON T.fldTransactionID = pd.fldTransactionID WHERE pd.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ") AND t.[fldProductCode] = @fldProductCode AND t.[fldTransactionOrderID] = @OrderID; " +
                                                             "UPDATE p SET p.[fldPalletLocationID] = pl.fldPalletLocationID FROM [PALLET] AS p INNER JOIN [PalletLocation] AS pl ON pl.fldPalletLocationDescription LIKE '%Stock%' WHERE p.[fldPalletID] IN (" + string.Join(", ", paramPallets) + "); " +
                                                             "UPDATE t SET t.fldTransactionStateID = ts.fldTransactionStateID, t.fldTransactionSold = 0, t.fldTrasnactionNote = '', t.fldTransactionCustomer = '', [fldTransactionOrderID] = NULL FROM [TRANSACTION] AS t INNER JOIN [PalletDetails] AS pd ON t.fldTransactionID = pd.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS ts ON ts.fldTransactionStateDescription LIKE '%Stock%' WHERE pd.[fldPalletID] IN (" + string.Join(", ", paramPallets) + ") AND t.[fldProductCode] = @fldProductCode AND t.[fldTransactionOrderID] = @OrderID;", scConnection))
                {
                    for (int intIndex = 0; intIndex < lstPalletIDs.Count; intIndex++)
                    {
                        scCommand.Parameters.Add(paramPallets[intIndex], SqlDbType.BigInt).Value = lstPalletIDs[intIndex];
                    }

                    scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    // Example: IDs [7, 9], product "P1" and order 42 reset only the P1 cartons on
                    // pallets 7 and 9 that were sold under order 42, while both pallets move to
                    // Stock.
                    scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Single-pallet unsell on its own connection. All detail rows of the pallet are marked
        /// unsold, the pallet moves to the Stock location, and its transactions get the Stock
        /// state, sold flag 0, an empty note and customer, and no order ID.
        /// </summary>
        public static int MarkPalletAsUnSold(long lngPalletID)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand("UPDATE [PalletDetails] SET [fldPalletCartonSold] = 0 WHERE [fldPalletID] = @PalletID; " +
                                                                 "UPDATE [PALLET] SET [fldPalletLocationID] = PL.fldPalletLocationID FROM [PALLET] AS P INNER JOIN [PalletLocation] AS PL ON PL.fldPalletLocationDescription LIKE '%Stock%' WHERE [fldPalletID] = @PalletID; " +
                                                                 "UPDATE [TRANSACTION] SET [TRANSACTION].fldTransactionStateID = TS.fldTransactionStateID,[TRANSACTION].fldTransactionSold = 0,[TRANSACTION].fldTrasnactionNote = '',[TRANSACTION].fldTransactionCustomer = '', [fldTransactionOrderID] = NULL FROM [TRANSACTION] AS T INNER JOIN [PalletDetails] AS PD ON T.fldTransactionID = PD.fldTransactionID INNER JOIN [TRANSACTIONSTATE] AS TS ON TS.fldTransactionStateDescription LIKE '%Stock%' WHERE PD.[fldPalletID] = @PalletID;", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Sets fldPalletUsedBy to the earliest carton expiry date on the pallet, counting sold and
        /// unsold cartons alike. A pallet with no cartons yields no CTE row, so the join updates
        /// nothing and the old date stays.
        /// </summary>
        public static int UpdatePalletUsedBy(long lngPalletID)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    // The CTE groups by pallet and takes the MIN of fldTransactionExpiryDate,
                    // which skips NULL dates. Expiries on the 3rd, the 10th and NULL give the 3rd,
                    // and all NULL gives NULL. MarkPalletAsCompleteAsync differs, because there
                    // ordering puts a NULL date first.
                    using (SqlCommand scCommand = new SqlCommand("WITH [Expiries] AS " +
                                                                 "(SELECT p.[fldPalletID], MIN(t.[fldTransactionExpiryDate]) AS 'Expiry' " +
                                                                 "FROM [TRANSACTION] t " +
                                                                 "INNER JOIN [PalletDetails] pd ON pd.[fldTransactionID] = t.[fldTransactionID] " +
                                                                 "INNER JOIN [Pallet] p ON p.[fldPalletID] = pd.[fldPalletID] " +
                                                                 "WHERE p.[fldPalletID] = @PalletID " +
                                                                 "GROUP BY p.[fldPalletID] ) " +
                                                                 "UPDATE p " +
                                                                 "SET p.[fldPalletUsedBy] = x.[Expiry] " +
                                                                 "FROM [Pallet] p " +
                                                                 "INNER JOIN [Expiries] x ON x.[fldPalletID] = p.[fldPalletID]", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Recomputes the pallet's quantity and weight from its unsold cartons, on its own
        /// connection.
        /// </summary>
        public static int UpdatePallet(string strConnection, long palletNo)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The derived table counts this pallet's unsold cartons and sums their net
                    // weight; for example, four unsold cartons of 12.5 give quantity 4 and weight
                    // 50. With no unsold cartons the derived table is empty, the inner join
                    // matches nothing, and the old totals remain.
                    using (SqlCommand scCommand = new SqlCommand("UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same recount on the caller's open connection.
        /// </summary>
        public static int UpdatePallet(SqlConnection scConnection, long palletNo)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlCommand scCommand = new SqlCommand("UPDATE p SET p.[fldPalletQuantity] = pd.[Qty], [fldPalletWeight] = pd.[Weight] FROM [Pallet] p INNER JOIN (SELECT pd.[fldPalletID], COUNT(pd.[fldTransactionID]) AS [Qty], COALESCE(SUM(t.[fldTransactionNetWeight]), 0) AS [Weight] FROM [PalletDetails] as pd INNER JOIN [TRANSACTION] as t ON t.[fldTransactionID] = pd.[fldTransactionID] WHERE pd.[fldPalletID] = @PalletID AND pd.[fldPalletCartonSold] = 0 GROUP BY pd.[fldPalletID]) pd ON p.[fldPalletID] = pd.[fldPalletID];", scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;
                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        public static async Task<Pallet> UpdatePallet(string strConnection, string strPalletMix)
        {
            Pallet pPallet = null;
            
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The SQL text lives in Application.Current.Resources under "UpdatePallet", so
                    // the key must exist and the statement must return the pallet columns read
                    // below.
                    string strQuery = Application.Current.Resources["UpdatePallet"].ToString();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletMix", SqlDbType.NVarChar).Value = strPalletMix;

                        using (SqlDataReader dr = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row is read; any further rows are ignored.
                                if (dr.Read())
                                {
                                    // Same Converters-based mapping as GetPallets; location,
                                    // used-by date, batch and bay are not read.
                                    pPallet = new Pallet
                                    {
                                        PalletID = Converters.ConvertToInteger(dr["fldPalletID"].ToString()),
                                        PalletQuantity = Convert.ToDouble(dr["fldPalletQuantity"].ToString()),
                                        PalletWeight = Converters.ConvertToDecimal(dr["fldPalletWeight"].ToString()),
                                        PalletState = Converters.ConvertToBoolean(dr["fldPalletState"].ToString()),
                                        PalletDateTime = Convert.ToDateTime(dr["fldPalletDateTime"].ToString()),
                                        OperatorCode = Converters.ConvertToLong(dr["fldOperatorCode"].ToString()),
                                        PalletNote = dr["fldPalletNote"].ToString(),
                                        PalletProductCode = dr["fldPalletProductCode"].ToString(),
                                        PalletProductDescription = dr["fldPalletProductDescription"].ToString(),
                                        PalletCompleted = Converters.ConvertToBoolean(dr["fldPalletCompleted"].ToString())
                                    };

                                    await App.Database.SavePallet(pPallet);
                                }
                            }
                            finally
                            {
                                dr.Close();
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

            return pPallet;
        }

        public static int AddCarton(string strConnection, long lngPalletNo, long lngTransactionID)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["AddPalletDetail"].ToString(), scConnection))
                    {
                        scCommand.Parameters.Add("@CurrentPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same AddPalletDetail call on the caller's open connection.
        /// </summary>
        public static int AddCarton(SqlConnection scConnection, long lngPalletNo, long lngTransactionID)
        {
            int intRowAffected = 0;
            try
            {
                using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["AddPalletDetail"].ToString(), scConnection))
                {
                    scCommand.Parameters.Add("@CurrentPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                    intRowAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        public static async Task<int> AddCartonAsync(SqlConnection scConnection, long lngPalletNo, long lngTransactionID, long lngfldPalletLocationID)
        {
            int intRowAffected = 0;
            try
            {
                string strQuery = Application.Current.Resources[AppSettings.Instance.AddPalletDetailResource].ToString();

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@CurrentPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID;

                    intRowAffected = await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// Copies the pallet's location onto the TransactionAdditional row of every carton on the
        /// pallet, first saving each row's old location in fldPreviousLocationID.
        /// </summary>
        public static async Task<int> UpdatePalletLocations(SqlConnection scConnection, long lngPalletNo)
        {
            int intRowAffected = 0;
            try
            {
                // In a T-SQL UPDATE every SET expression reads the row's values from before the
                // update, so fldPreviousLocationID receives the old fldPalletLocationID even
                // though that column is assigned in the same SET. Example: a carton at location 4
                // on a pallet at location 9 ends with previous 4 and current 9. Cartons without a
                // TransactionAdditional row are skipped by the inner join.
                string strQuery = "UPDATE ta SET ta.fldPreviousLocationID = ta.fldPalletLocationID, ta.fldPalletLocationID = p.fldPalletLocationID FROM [Pallet] p INNER JOIN [PalletDetails] pd ON pd.[fldPalletID] = p.[fldPalletID] INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = pd.[fldTransactionID] WHERE p.[fldPalletID] = @CurrentPalletID;";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@CurrentPalletID", SqlDbType.BigInt).Value = lngPalletNo;

                    intRowAffected = await scCommand.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowAffected;
        }

        /// <summary>
        /// This runs the "RenvariaCustom" resource statement with the transaction ID and product
        /// code on a connection of its own.
        /// </summary>
        public static int RenvariaCustom(long lngTransactionID, string strProductCode)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();

                    // The statement text is read from the "RenvariaCustom" resource on each call
                    // and receives its values through @TransactionID and @ProductCode.
                    using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["RenvariaCustom"].ToString(), scConnection))
                    {
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close(); 
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Same resource statement on the caller's open connection, run synchronously.
        /// </summary>
        public static int RenvariaCustom(SqlConnection scConnection, long lngTransactionID, string strProductCode)
        {
            int intRowsAffected = 0;

            try
            {
                using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["RenvariaCustom"].ToString(), scConnection))
                {
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intRowsAffected;
        }

        /// <summary>
        /// Async form on the caller's connection; there is no try/catch, so any error reaches the
        /// awaiting caller directly.
        /// </summary>
        public static async Task<int> RenvariaCustomAsync(SqlConnection scConnection, long lngTransactionID, string strProductCode)
        {
            int intRowsAffected = 0;
            
            string strQuery = Application.Current.Resources["RenvariaCustom"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                intRowsAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowsAffected;
        }
        
        /// <summary>
        /// Writes the pallet's in-storage and out-storage flags and dates in one UPDATE. A null
        /// date is stored as NULL, so passing null clears a date already on the row.
        /// </summary>
        public static int UpdatePalletExStorage(SqlConnection scConnection, long lngPalletNo, bool blnIsExStorageIn, DateTime? dtExStorageInDate, bool blnIsExStorageOut, DateTime? dtExStorageOutDate)
        {
            int intRowsAffected = 0;
            try
            {
                string strQuery = "UPDATE [PALLET] SET [PalletInStorageEnable] = @PalletInStorageEnable, [PalletInStorageDate] = @PalletInStorageDate, [PalletOuStorageEnable] = @PalletOuStorageEnable, [PalletOutStorageDate] = @PalletOutStorageDate WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletNo;
                    scCommand.Parameters.Add("@PalletInStorageEnable", SqlDbType.Bit).Value = blnIsExStorageIn;

                    // A missing date is sent as DBNull.Value so the column becomes NULL; for
                    // example, dtExStorageInDate null with blnIsExStorageIn false clears both
                    // in-storage columns.
                    if (dtExStorageInDate != null)
                    {
                        scCommand.Parameters.Add("@PalletInStorageDate", SqlDbType.DateTime).Value = dtExStorageInDate;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@PalletInStorageDate", SqlDbType.DateTime).Value = DBNull.Value;
                    }

                    // The column and parameter are spelled PalletOuStorageEnable in the SQL, and
                    // both must stay as written to match.
                    scCommand.Parameters.Add("@PalletOuStorageEnable", SqlDbType.Bit).Value = blnIsExStorageOut;

                    if (dtExStorageOutDate != null)
                    {
                        scCommand.Parameters.Add("@PalletOutStorageDate", SqlDbType.DateTime).Value = dtExStorageOutDate;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@PalletOutStorageDate", SqlDbType.DateTime).Value = DBNull.Value;
                    }

                    intRowsAffected = scCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intRowsAffected;
        }

        public static int UpdateQtyWgt(SqlConnection scConnection, long lngPalletNo)
        {
            int intRowAffected = 0;
            using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["PalletQtyWgtUpdate"].ToString(), scConnection))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = scCommand.ExecuteNonQuery();
            }
            return intRowAffected;
        }

        /// <summary>
        /// Same statement, with the command enlisted in the caller's transaction.
        /// </summary>
        public static int UpdateQtyWgt(SqlConnection scConnection, SqlTransaction stTransacton, long lngPalletNo)
        {
            int intRowAffected = 0;
            using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["PalletQtyWgtUpdate"].ToString(), scConnection, stTransacton))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = scCommand.ExecuteNonQuery();
            }
            return intRowAffected;
        }

        /// <summary>
        /// Async form inside the caller's transaction. The resource text is read before the command
        /// is built, so a missing key fails before anything is sent.
        /// </summary>
        public static async Task<int> UpdateQtyWgtAsync(SqlConnection scConnection, SqlTransaction stTransacton, long lngPalletNo)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["PalletQtyWgtUpdate"].ToString();
            
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransacton))
                {
                    scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                    intRowAffected = await scCommand.ExecuteNonQueryAsync();
                }
            return intRowAffected;
        }

        public static async Task<int> ClearAllAsync(SqlConnection scConnection, long lngPalletNo)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["ClearAllPallet"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = await scCommand.ExecuteNonQueryAsync();
            }
            return intRowAffected;
        }

        /// <summary>
        /// Runs the "FullPalletUpdate" resource statement for one pallet, synchronously, on the
        /// caller's connection.
        /// </summary>
        public static int FullPalletUpdate(SqlConnection scConnection, long lngPalletNo)
        {
            int intRowAffected = 0;
            using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["FullPalletUpdate"].ToString(), scConnection))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = scCommand.ExecuteNonQuery();
            }
            return intRowAffected;
        }

        /// <summary>
        /// Async form of FullPalletUpdate without a transaction.
        /// </summary>
        public static async Task<int> FullPalletUpdateAsync(SqlConnection scConnection, long lngPalletNo)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["FullPalletUpdate"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowAffected;
        }

        /// <summary>
        /// Async form of FullPalletUpdate enlisted in the caller's transaction, so its changes
        /// commit or roll back together with the caller's other statements.
        /// </summary>
        public static async Task<int> FullPalletUpdateAsync(SqlConnection scConnection, SqlTransaction stTransacton, long lngPalletNo)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["FullPalletUpdate"].ToString();

            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransacton))
            {
                scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt).Value = lngPalletNo;
                intRowAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowAffected;
        }

        public static int FullPalletUpdateByTransactionID(SqlConnection scConnection, long lngfldTransactionID)
        {
            int intRowAffected = 0;
            using (SqlCommand scCommand = new SqlCommand(Application.Current.Resources["FullPalletUpdateByTransactionID"].ToString(), scConnection))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngfldTransactionID;
                intRowAffected = scCommand.ExecuteNonQuery();
            }
            return intRowAffected;
        }

        /// <summary>
        /// Async form inside the caller's transaction.
        /// </summary>
        public static async Task<int> FullPalletUpdateByTransactionIDAsync(SqlConnection scConnection, SqlTransaction stTransacton, long lngfldTransactionID)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["FullPalletUpdateByTransactionID"].ToString();
            
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection, stTransacton))
                {
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngfldTransactionID;
                    intRowAffected = await scCommand.ExecuteNonQueryAsync();
                }
            return intRowAffected;
        }

        /// <summary>
        /// Async form without a transaction.
        /// </summary>
        public static async Task<int> FullPalletUpdateByTransactionIDAsync(SqlConnection scConnection, long lngfldTransactionID)
        {
            int intRowAffected = 0;

            string strQuery = Application.Current.Resources["FullPalletUpdateByTransactionID"].ToString();
            
                using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngfldTransactionID;
                    intRowAffected = await scCommand.ExecuteNonQueryAsync();
                }
            return intRowAffected;
        }

        /// <summary>
        /// Reports whether a pallet row with the given ID exists, where the ID arrives as text.
        /// </summary>
        public static async Task<bool> Exists(string strConnection, string strPalletID)
        {
            // Text that is not a whole number, such as "12A" or an empty string, returns false
            // without touching the database.
            if (!long.TryParse(strPalletID, out long lngPalletID))
            {
                return false;
            }
            // The query text is built from the parsed long, not the raw string, so "0042" is sent
            // as 42; the answer comes from DBSQLGeneral.ExistsAsync.
            return await DBSQLGeneral.ExistsAsync(strConnection, "SELECT TOP(1) [fldPalletID] FROM [Pallet] WHERE [fldPalletID] = " + lngPalletID + ";");
        }
    }
}
