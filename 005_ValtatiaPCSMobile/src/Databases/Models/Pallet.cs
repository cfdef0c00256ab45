/*
 * Represents a pallet both as a SQLite-mapped record and as a row in the server's Pallet table,
 * and moves pallets and the carton transactions on them between bays and locations. Static readers
 * build Pallet objects or tables from server queries, with the DataRow and Ordinals constructors
 * mapping the result rows. Instance methods then update, fill, clear or delete the server rows for
 * this object's PalletID. The location ID, location description and bay code raise
 * PropertyChanged, so bound views refresh when these methods change them. Stock and default
 * location IDs come from the local App.Database, and carton links run from Pallet through
 * PalletDetails to TRANSACTION and TransactionAdditional.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Only BayCode, PalletLocationID and PalletLocationDescription notify; every other property
    /// setter changes its value silently, so views bound to those properties do not refresh by
    /// themselves.
    /// </summary>
    public class Pallet : DBSQLGeneral, INotifyPropertyChanged
    {
        /// <summary>
        /// Backing fields for the three notifying properties below.
        /// </summary>
        private string m_strBayCode;
		private long m_lngPalletLocationID;
        private string m_strPalletLocationDescription;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// PalletID is the SQLite primary key and also the key that every server statement in this
        /// class filters on.
        /// </summary>
        [PrimaryKey]
        public Int64 PalletID { get; set; }
        public Double PalletQuantity { get; set; }
        public Decimal PalletWeight { get; set; }
        public Int32 PalletTotalQuantity { get; set; }
        public Decimal PalletTotalWeight { get; set; }
        public Boolean PalletState { get; set; }
        public DateTime PalletDateTime { get; set; }
        public Int64 OperatorCode { get; set; }
        public String PalletNote { get; set; } = "";
        public String PalletProductCode { get; set; }
        public String PalletProductDescription { get; set; }
        public Int64 PalletLocationID
        {
            get
            {
                return m_lngPalletLocationID;
            }
            set
            {
                m_lngPalletLocationID = value;

                this.NotifyChanged();
            }
        }
        public String PalletLocationDescription
        {
            get
            {
                return m_strPalletLocationDescription;
            }
            set
            {
                m_strPalletLocationDescription = value;

                this.NotifyChanged();
            }
        }
        /// <summary>
        /// Set by GetPallet to the description as loaded, so it keeps that value when
        /// PalletLocationDescription is changed later.
        /// </summary>
        public String OriginalPalletLocationDescription { get; set; }
        public Boolean PalletCompleted { get; set; }
        public String BayCode
        {
            get
            {
                return m_strBayCode;
            }
            set
            {
                m_strBayCode = value;

                this.NotifyChanged();
            }
        }
        /// <summary>
        /// Set by GetPallet to the bay code as loaded, so it keeps that value when BayCode is
        /// changed later.
        /// </summary>
        public String OriginalBayCode { get; set; }
        public String BatchID { get; set; } = "";
        public DateTime PalletUsedBy { get; set; } = DateTime.Now;

        public Int64 ID { get; set; }

        /// <summary>
        /// GetPallet builds its result through this constructor and fills each property afterwards.
        /// </summary>
        public Pallet()
        {
        }

        /// <summary>
        /// Maps the five columns selected by GetPalletsByBayCode by name; all other properties keep
        /// their defaults, so location, bay code and state are unknown for pallets built this way.
        /// Quantity is read as a decimal and cast to Double.
        /// </summary>
        public Pallet(DataRow drRow)
        {
            this.PalletID = DBSQLGeneral.GetLong(drRow, "fldPalletID");
            this.PalletProductCode = DBSQLGeneral.GetString(drRow, "fldPalletProductCode");
            this.PalletProductDescription = DBSQLGeneral.GetString(drRow, "fldPalletProductDescription");
            this.PalletQuantity = (Double)DBSQLGeneral.GetDecimal(drRow, "fldPalletQuantity");
            this.PalletWeight = DBSQLGeneral.GetDecimal(drRow, "fldPalletWeight");
        }

        /// <summary>
        /// Maps a row by the column indexes held in an Ordinals built once for the table, so rows
        /// skip name lookup. Bay code, used-by date and the Original values are not read. Setting
        /// the location properties here already raises PropertyChanged, although no handler can be
        /// attached yet.
        /// </summary>
        public Pallet(DataRow drRow, Ordinals oOrds)
        {
            this.PalletID = DBSQLGeneral.GetLong(drRow, oOrds.fldPalletID);
            this.PalletQuantity = (Double)DBSQLGeneral.GetDecimal(drRow, oOrds.fldPalletQuantity);
            this.PalletWeight = DBSQLGeneral.GetDecimal(drRow, oOrds.fldPalletWeight);
            this.PalletDateTime = DBSQLGeneral.GetDateTime(drRow, oOrds.fldPalletDateTime);
            this.OperatorCode = DBSQLGeneral.GetShort(drRow, oOrds.fldOperatorCode, -1);
            this.PalletProductCode = DBSQLGeneral.GetString(drRow, oOrds.fldPalletProductCode);
            this.PalletProductDescription = DBSQLGeneral.GetString(drRow, oOrds.fldPalletProductDescription);
            this.PalletLocationID = DBSQLGeneral.GetLong(drRow, oOrds.fldPalletLocationID);
            this.PalletCompleted = DBSQLGeneral.GetBoolean(drRow, oOrds.fldPalletCompleted);
            this.PalletLocationDescription = DBSQLGeneral.GetString(drRow, oOrds.fldPalletLocationDescription);
            this.PalletNote = DBSQLGeneral.GetString(drRow, oOrds.fldPalletNote);
            this.PalletState = DBSQLGeneral.GetBoolean(drRow, oOrds.fldPalletState);
        }

        /// <summary>
        /// Holds the indexes of the pallet columns in one DataTable. Build it once per table and
        /// pass it with every row of that same table, because indexes taken from another table's
        /// layout would read the wrong columns.
        /// </summary>
        public class Ordinals
        {
            public readonly Int32 fldPalletID;

            public readonly Int32 fldPalletQuantity;

            public readonly Int32 fldPalletWeight;

            public readonly Int32 fldPalletDateTime;

            public readonly Int32 fldOperatorCode;

            public readonly Int32 fldPalletProductCode;

            public readonly Int32 fldPalletProductDescription;

            public readonly Int32 fldPalletLocationID;

            public readonly Int32 fldPalletCompleted;
            public readonly Int32 fldPalletLocationDescription;
            public readonly Int32 fldPalletNote;
            public readonly Int32 fldPalletState;

            /// <summary>
            /// Looks each column up by name once; the table must come from a query that selects all
            /// twelve names, such as GetIncompletePalletTableAsync.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                this.fldPalletID = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletID");

                this.fldPalletQuantity = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletQuantity");

                this.fldPalletWeight = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletWeight");

                this.fldPalletDateTime = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletDateTime");

                this.fldOperatorCode = DBSQLGeneral.GetOrdinal(dtTable, "fldOperatorCode");

                this.fldPalletProductCode = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletProductCode");

                this.fldPalletProductDescription = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletProductDescription");

                this.fldPalletLocationID = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletLocationID");

                this.fldPalletCompleted = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletCompleted");
                this.fldPalletLocationDescription = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletLocationDescription");
                this.fldPalletNote = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletNote");
                this.fldPalletState = DBSQLGeneral.GetOrdinal(dtTable, "fldPalletState");
            }
        }


        /// <summary>
        /// Shallow copy through MemberwiseClone: the copy shares the PropertyChanged delegate, so
        /// handlers attached to the original before cloning also fire for changes made on the
        /// clone.
        /// </summary>
        public Pallet Clone()
        {
            return (Pallet)this.MemberwiseClone();
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so each setter raises
        /// PropertyChanged for itself without passing a string; the null-conditional call skips
        /// raising when no handler is attached.
        /// </summary>
        private void NotifyChanged([CallerMemberName] String strCaller = null)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }

        /// <summary>
        /// Returns up to 200 pallets that are not yet completed, newest PalletDateTime first, with
        /// the columns that Ordinals expects. The caller supplies the connection.
        /// </summary>
        public static async Task<DataTable> GetIncompletePalletTableAsync(SqlConnection scConnection)
        {
            DataTable dtTable = new DataTable("Pallet");

            String strSql;

            // The local Stock location supplies the fallback for pallets whose location ID has no
            // PalletLocation row; when Stock itself is missing, ID 0 is used instead.
            PalletLocation plLocation = App.Database.GetPalletLocation("Stock");

            Int64 lngLocationID;

            if (plLocation != null)
            {
                lngLocationID = plLocation.PalletLocationID;
            }
            else
            {
                lngLocationID = 0;
            }

            // The LEFT JOIN keeps pallets that have no matching location, and ISNULL then reports
            // them with the Stock ID and the text 'Stock'. For example, a pallet whose location ID
            // is absent from PalletLocation, with a Stock ID of 3, comes back with location 3 and
            // description Stock.
            strSql = "SELECT TOP (200) p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], " +
                "p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], " +
                $"ISNULL(pl.[fldPalletLocationID], {lngLocationID}) AS fldPalletLocationID, " +
                $"ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, p.[fldPalletState] FROM [PALLET] AS p " +
                "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] WHERE [fldPalletCompleted] = 0 ORDER BY p.[fldPalletDateTime] DESC";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }

        /// <summary>
        /// Writes BayCode to fldPalletBayCode for this PalletID through DBSQLGeneral.UpdateAsync
        /// and returns true when at least one row changed; the object itself is left as it is.
        /// </summary>
        public async Task<Boolean> UpdateBayCode(String strConnection)
        {
            Int32 intAffected;

            intAffected = await DBSQLGeneral.UpdateAsync(strConnection, "Pallet", $"[fldPalletID] = {this.PalletID}", new SqlParameter("@fldPalletBayCode", this.BayCode));

            return intAffected > 0;
        }

        /// <summary>
        /// Moves the pallet and every carton on it to the location currently held in
        /// PalletLocationID. That location must exist in the local database; otherwise nothing is
        /// sent to the server and false is returned.
        /// </summary>
        public async Task<Boolean> UpdateLocation(String strConnection)
        {
            Int32 intAffected = 0;

            PalletLocation plLocation = App.Database.GetPalletLocation(this.PalletLocationID);

            if (plLocation != null)
            {
                // The first statement moves the pallet row, and the second moves each linked
                // carton's TransactionAdditional row. Within one UPDATE, SQL Server evaluates
                // every right-hand side from the row's values before the update, so
                // fldPreviousLocationID receives the old location, not the new one.
                String strSql = "UPDATE [Pallet] SET [fldPalletLocationID] = @fldPalletLocationID WHERE [fldPalletID] = @fldPalletID; " +
                    "UPDATE ta SET ta.[fldPreviousLocationID] = ta.[fldPalletLocationID], ta.[fldPalletLocationID] = @fldPalletLocationID " +
                    "FROM [Pallet] p INNER JOIN [PalletDetails] pd ON pd.[fldPalletID] = p.[fldPalletID] " +
                    "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = pd.[fldTransactionID] WHERE p.[fldPalletID] = @fldPalletID;";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                        {
                            scCommand.CommandTimeout = 30;
                            scCommand.Parameters.Add("@fldPalletID", this.PalletID);
                            scCommand.Parameters.Add("@fldPalletLocationID", plLocation.PalletLocationID);

                            intAffected = await scCommand.ExecuteNonQueryAsync();

                            // The ID and description are copied from the local location record
                            // only after the server reports changed rows, and the copy raises
                            // PropertyChanged for both.
                            if (intAffected > 0)
                            {
                                this.PalletLocationID = plLocation.PalletLocationID;
                                this.PalletLocationDescription = plLocation.PalletLocationDescription;
                            }
                        }
                    }
                    finally
                    {
                        // The finally block closes the connection even when the command throws.
                        scConnection.Close();
                    }
                }
            }


            return intAffected > 0;
        }

        /// <summary>
        /// Loads one pallet by ID on its own connection and returns null when no row matches.
        /// Unlike the table readers, it also reads fldPalletUsedBy and fldPalletBayCode and fills
        /// the Original values.
        /// </summary>
        public static async Task<Pallet> GetPallet(String strConnection, Int64 lngPalletID)
        {
            Pallet pltReturn;

            String strSql;

            // Uses the same Stock fallback for an unmatched location as the incomplete-pallet
            // query.
            PalletLocation plLocation = App.Database.GetPalletLocation("Stock");

            Int64 lngLocationID;

            if (plLocation != null)
            {
                lngLocationID = plLocation.PalletLocationID;
            }
            else
            {
                lngLocationID = 0;
            }

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                strSql = "SELECT p.[fldPalletID], p.[fldPalletQuantity], p.[fldPalletWeight], p.[fldPalletState], " +
                    "p.[fldPalletDateTime], p.[fldOperatorCode], p.[fldPalletNote], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletCompleted], " +
                    $"ISNULL(pl.[fldPalletLocationID], {lngLocationID}) AS fldPalletLocationID, " +
                    $"ISNULL(pl.[fldPalletLocationDescription], 'Stock') AS fldPalletLocationDescription, [fldPalletUsedBy], " +
                    "p.[fldPalletState], p.[fldPalletBayCode] FROM [PALLET] AS p " +
                    "LEFT JOIN [PalletLocation] As pl ON pl.[fldPalletLocationID] = p.[fldPalletLocationID] WHERE [fldPalletID] = @PalletID";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletID;

                    using (SqlDataReader rdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // Values are parsed from their ToString() text. A NULL in any numeric
                            // or date column other than the two checked below becomes an empty
                            // string and makes Parse throw; only fldPalletUsedBy and
                            // fldPalletBayCode tolerate NULL.
                            if (rdrReader.HasRows == true && rdrReader.Read() == true)
                            {
                                pltReturn = new Pallet();
                                pltReturn.PalletID = Int64.Parse(rdrReader["fldPalletID"].ToString());
                                pltReturn.PalletQuantity = Double.Parse(rdrReader["fldPalletQuantity"].ToString());
                                pltReturn.PalletWeight = Decimal.Parse(rdrReader["fldPalletWeight"].ToString());
                                pltReturn.PalletDateTime = DateTime.Parse(rdrReader["fldPalletDateTime"].ToString());
                                pltReturn.OperatorCode = Int64.Parse(rdrReader["fldOperatorCode"].ToString());
                                pltReturn.PalletProductCode = rdrReader["fldPalletProductCode"].ToString();
                                pltReturn.PalletProductDescription = rdrReader["fldPalletProductDescription"].ToString();
                                pltReturn.PalletLocationID = Int64.Parse(rdrReader["fldPalletLocationID"].ToString());
                                pltReturn.PalletCompleted = Convert.ToBoolean(rdrReader["fldPalletCompleted"]);
                                pltReturn.PalletLocationDescription = rdrReader["fldPalletLocationDescription"].ToString();
                                pltReturn.PalletNote = rdrReader["fldPalletNote"].ToString();
                                pltReturn.PalletState = Convert.ToBoolean(rdrReader["fldPalletState"]);

                                // A NULL used-by date leaves the default set at construction, the
                                // current time; a NULL bay code leaves BayCode null.
                                if (rdrReader["fldPalletUsedBy"] != DBNull.Value)
                                {
                                    pltReturn.PalletUsedBy = Convert.ToDateTime(rdrReader["fldPalletUsedBy"]);
                                }

                                if (rdrReader["fldPalletBayCode"] != DBNull.Value)
                                {
                                    pltReturn.BayCode = rdrReader["fldPalletBayCode"].ToString();
                                }

                                // Snapshots the loaded description and bay code; later edits
                                // change only the notifying properties, so the old and new values
                                // can be compared.
                                pltReturn.OriginalPalletLocationDescription = pltReturn.PalletLocationDescription;
                                pltReturn.OriginalBayCode = pltReturn.BayCode;

                                // Returning inside the block still runs the finally block and
                                // disposes the reader and the connection.
                                return pltReturn;
                            }
                        }
                        finally
                        {
                            rdrReader.Close();
                        }
                    }
                }

                scConnection.Close();
            }

            return null;
        }

        /// <summary>
        /// Lists pallets on a bay code that still hold quantity and weight and carry at least one
        /// unsold carton, highest PalletID first. A null code is sent as an empty string.
        /// </summary>
        public static async Task<List<Pallet>> GetPalletsByBayCode(String strConnection, String strBarcode)
        {
            List<Pallet> lstPallets = new List<Pallet>();

            // Although the joins are LEFT, the test t.[fldTransactionSold] = 0 drops pallets with
            // no linked transactions, because their NULL never equals 0. GROUP BY collapses the
            // one row per carton back to one row per pallet, so a pallet with three unsold cartons
            // yields a single row.
            String strSql = $"SELECT p.[fldPalletID], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletQuantity], p.[fldPalletWeight] FROM [Pallet] p " +
                $"LEFT JOIN [PalletDetails] pd ON pd.[fldPalletID] = p.[fldPalletID] " +
                $"LEFT JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] " +
                $"WHERE p.[fldPalletBayCode] = @BayCode AND t.[fldTransactionSold] = 0 AND p.[fldPalletQuantity] > 0 AND p.[fldPalletWeight] > 0 " +
                $"GROUP BY p.[fldPalletID], p.[fldPalletProductCode], p.[fldPalletProductDescription], p.[fldPalletQuantity], p.[fldPalletWeight] " +
                $"ORDER BY p.[fldPalletID] DESC;";

            DataTable dtbl = new DataTable("Pallet");

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.AddWithValue("@BayCode", strBarcode ?? "");

                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand))
                    {
                        await daAdapter.FillAsync(dtbl);
                    }
                }

                scConnection.Close();
            }

            // Each row is mapped by the name-based constructor, which reads exactly the five
            // selected columns.
            foreach (DataRow drRow in dtbl.Rows)
            {
                lstPallets.Add(new Pallet(drRow));
            }

            return lstPallets;
        }

        /// <summary>
        /// Sends every pallet in the given location, together with its cartons, back to the local
        /// default location and blanks the bay codes. Returns the rows-affected count reported for
        /// the batch; Pallet objects already in memory keep their old values.
        /// </summary>
        public static async Task<Int32> ClearPalletsInLocation(String strConnection, Int64 lngPalletLocationID)
        {
            Int32 intAffected = 0;

            Int64 lngDefaultLocationID = App.Database.GetDefaultPalletLocationID();

            // Statement order matters: the carton update finds its rows through
            // p.[fldPalletLocationID], so it must run before the pallet update changes that
            // column, or it would match nothing. fldPreviousLocationID receives the pre-update
            // location.
            String strSql = "UPDATE ta SET ta.[fldPalletLocationID] = @DefaultLocationID, ta.[fldPreviousLocationID] = ta.[fldPalletLocationID] " +
                "FROM [Pallet] p LEFT JOIN [PalletDetails] pd ON pd.[fldPalletID] = p.[fldPalletID] " +
                "LEFT JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] " +
                "LEFT JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] WHERE p.[fldPalletLocationID] = @fldPalletLocationID; " +
                "UPDATE [Pallet] SET [fldPalletLocationID] = @DefaultLocationID, [fldPalletBayCode] = '' WHERE [fldPalletLocationID] = @fldPalletLocationID;";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@DefaultLocationID", lngDefaultLocationID);
                    scCommand.Parameters.Add("@fldPalletLocationID", lngPalletLocationID);

                    intAffected = await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return intAffected;
        }

        /// <summary>
        /// Runs the same two updates as ClearPalletsInLocation but filters on this PalletID, so
        /// only this pallet and its cartons move to the default location and lose their bay code.
        /// The object's own PalletLocationID and BayCode are not updated.
        /// </summary>
        public async Task<Int32> ClearPalletInLocation(String strConnection, Int64 lngPalletLocationID)
        {
            Int32 intAffected = 0;

            Int64 lngDefaultLocationID = App.Database.GetDefaultPalletLocationID();

            String strSql = "UPDATE ta SET ta.[fldPalletLocationID] = @DefaultLocationID, ta.[fldPreviousLocationID] = ta.[fldPalletLocationID] " +
                "FROM [Pallet] p LEFT JOIN [PalletDetails] pd ON pd.[fldPalletID] = p.[fldPalletID] " +
                "LEFT JOIN [TRANSACTION] t ON t.[fldTransactionID] = pd.[fldTransactionID] " +
                "LEFT JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] WHERE p.[fldPalletID] = @fldPalletID; " +
                "UPDATE [Pallet] SET [fldPalletLocationID] = @DefaultLocationID, [fldPalletBayCode] = '' WHERE [fldPalletID] = @fldPalletID;";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@DefaultLocationID", lngDefaultLocationID);
                    scCommand.Parameters.Add("@fldPalletID", this.PalletID);

                    intAffected = await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return intAffected;
        }

        /// <summary>
        /// Creates intQty new carton transactions for a product on the caller's connection. Each
        /// carton gets a TransactionAdditional row and a PalletDetails row that links it to this
        /// PalletID. The PalletLocationID held on this object is written as both the current and
        /// the previous location of every carton.
        /// </summary>
        public async Task AddToPallet(SqlConnection scConnection, String strProductCode, Int32 intQty, Int64 lngBatchNo, DateTime? dtExpiry = default)
        {
            // The rows built below are filled in memory by column name, so these tables must carry
            // the named columns of the server tables.
            DataTable dtTransactions = await DBSQLGeneral.GetTableSchemaAsync(scConnection, "TRANSACTION");

            DataTable dtTransactionAdditional = await DBSQLGeneral.GetTableSchemaAsync(scConnection, "TransactionAdditional");

            DataTable dtPalletTransactions = await DBSQLGeneral.GetTableSchemaAsync(scConnection, "PalletDetails");

            DataRow drRow;

            Int64 lngStockBatchID = 0;

            Int64 lngTransactionID;

            Decimal dNetWeight = default;

            Int32 intExpiryOffset;

            DateTime dtProductionDate = DateTime.Now;

            DateTime dtExpiryDate;

            Int64 lngTransactionStateID = App.Database.GetTransactionStateID("Stock");

            // An unknown product code stops the whole call before any row is written.
            Product prodProduct = App.Database.GetProduct(strProductCode, true);

            if (prodProduct == null)
            {
                throw new AlertException($"Product could not be found! ({strProductCode})");
            }

            // The net weight is the product's fixed weight only when one is set and positive;
            // otherwise every carton is recorded with 0.
            if (prodProduct.ProductFixWeight.HasValue == true)
            {
                if (prodProduct.ProductFixWeight.Value > 0M)
                {
                    dNetWeight = prodProduct.ProductFixWeight.Value;
                }
            }

            // An explicit expiry date wins. The offset is then the number of days between that
            // date and now, made positive and truncated: an expiry 10.7 days ahead gives 10, and
            // one 2.3 days in the past gives 2.
            if (dtExpiry.HasValue == true)
            {
                dtExpiryDate = dtExpiry.Value;

                intExpiryOffset = (Int32)Math.Abs((dtExpiryDate - dtProductionDate).TotalDays);
            }
            else
            {
                // Without a date, the product's configured best-before offset is used; failing
                // that, the offset is 365 days for frozen products and 7 days otherwise, counted
                // from now.
                ProductExpiry prdExpiry = App.Database.GetProductExpiry(prodProduct);

                if (prdExpiry != null)
                {
                    intExpiryOffset = prdExpiry.fldProductBestBeforeOffset;

                    dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                }
                else
                {
                    if (prodProduct.ProductFrozen == true)
                    {
                        intExpiryOffset = 365; //1 Years For Frozen
                    }
                    else
                    {
                        intExpiryOffset = 7; //1 Week Fresh Productss
                    }

                    dtExpiryDate = dtProductionDate.AddDays(intExpiryOffset);
                }
            }

            // A batch number of -1 or less means no batch and leaves the batch ID at 0; otherwise
            // the number is resolved through DBSQLBatch.CheckForBatchNo.
            if (lngBatchNo > -1)
            {
                lngStockBatchID = DBSQLBatch.CheckForBatchNo(scConnection, lngBatchNo, string.Empty);
            }

            // Every carton gets identical values from the product and the current operator and
            // device; a quantity of 0 or less builds no rows.
            for (Int32 intIndex = 0; intIndex < intQty; intIndex++)
            {
                drRow = dtTransactions.NewRow();

                drRow["fldProductCode"] = prodProduct.ProductCode;
                drRow["fldGradeCode"] = prodProduct.ProductGrade;
                drRow["fldTransactionFresh"] = !prodProduct.ProductFrozen;
                drRow["fldPackageCode"] = prodProduct.ProductPackage;
                drRow["fldTransactionDateTime"] = dtProductionDate;
                drRow["fldTransactionExpiryOffset"] = intExpiryOffset;
                drRow["fldTransactionExpiryDate"] = dtExpiryDate;
                drRow["fldTransactionPieces"] = prodProduct.ProductPieces;
                drRow["fldTransactionExport"] = prodProduct.ProductExport;
                drRow["fldTransactionCarton"] = true;
                drRow["fldProductEAN"] = prodProduct.ProductEANBarcode;
                drRow["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                drRow["fldTransactionNetWeight"] = dNetWeight;
                drRow["fldTransactionPC"] = AppSettings.Instance.DeviceName;

                drRow["fldBatchID"] = lngStockBatchID;
                drRow["fldTransactionSold"] = false;
                drRow["fldExternalSerial"] = "";
                drRow["fldTransactionCustomer"] = "";
                drRow["fldTransactionTareWeight"] = 0;
                drRow["fldTrasnactionNote"] = "";
                drRow["fldTransactionStateID"] = lngTransactionStateID;

                drRow["fldTransactionPrice"] = prodProduct.ProductPrice;

                drRow["fldTransactionSupplier"] = "";

                dtTransactions.Rows.Add(drRow);
            }

            // The transaction bulk insert returns a table holding the generated fldTransactionID
            // values, which the follow-up rows need. A returned ID of -1 or less is skipped, so no
            // additional or pallet-detail row is created for it.
            DataTable dtTransactionsReturn = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION", new[] { "fldTransactionID" }, new[] { "fldTransactionID" }, dtTransactions, false);

            foreach (DataRow drRecorded in dtTransactionsReturn.Rows)
            {
                lngTransactionID = drRecorded.GetLong("fldTransactionID");

                if (lngTransactionID > -1)
                {
                    drRow = dtTransactionAdditional.NewRow();

                    drRow["fldTransactionID"] = lngTransactionID;
                    drRow["fldPalletLocationID"] = this.PalletLocationID;
                    drRow["CreatedDateTime"] = DateTime.Now;
                    drRow["ModifiedDateTime"] = DateTime.Now;
                    drRow["fldPreviousLocationID"] = this.PalletLocationID;
                    drRow["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                    drRow["TransactionAdditionalStatus"] = "Created";

                    dtTransactionAdditional.Rows.Add(drRow);

                    drRow = dtPalletTransactions.NewRow();

                    drRow["fldPalletID"] = this.PalletID;
                    drRow["fldTransactionID"] = lngTransactionID;
                    drRow["fldPalletCartonSold"] = false;
                    drRow["PalletDetailDatetime"] = DateTime.Now;
                    drRow["PalletDetailNote"] = "";

                    dtPalletTransactions.Rows.Add(drRow);
                }
            }

            // Both follow-up inserts depend on the transaction IDs above, so they run only after
            // that insert has returned.
            SqlBulkOperations.BulkInsert(scConnection, "TransactionAdditional",
                new[] { "TransactionAdditionalID" }, new[] { "TransactionAdditionalID" }, dtTransactionAdditional, false);

            SqlBulkOperations.BulkInsert(scConnection, "PalletDetails",
                new[] { "fldPalletID" }, new[] { "fldPalletID" }, dtPalletTransactions, true);
        }

        /// <summary>
        /// Deletes this pallet's carton links, their TransactionAdditional rows and the
        /// transactions themselves on the caller's connection, and returns the rows-affected count
        /// reported for the batch.
        /// </summary>
        public async Task<Int32> UnProducePallet(SqlConnection scConnection)
        {
            Int32 intAffected = 0;

            // The transaction IDs are copied into a table variable first, because deleting
            // PalletDetails removes the link that the later deletes join through.
            // TransactionAdditional rows are removed before the TRANSACTION rows.
            string strSql = "declare @Transactions as table(fldPalletID bigint, fldTransactionID bigint); " +
                "insert into @Transactions select fldPalletID, fldTransactionID from PalletDetails where fldPalletID = @fldPalletID; " +
                "delete from PalletDetails where fldPalletID = @fldPalletID; " +
                "delete ta from @Transactions pd inner join [TransactionAdditional] ta on ta.fldTransactionID = pd.fldTransactionID where pd.fldPalletID = @fldPalletID; " +
                "delete t from @Transactions pd inner join [TRANSACTION] t on t.fldTransactionID = pd.fldTransactionID where pd.fldPalletID = @fldPalletID;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddWithValue("@fldPalletID", this.PalletID);

                intAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intAffected;
        }

        /// <summary>
        /// Removes only the PalletDetails links for this pallet; unlike UnProducePallet, it leaves
        /// the transactions and their TransactionAdditional rows in place.
        /// </summary>
        public async Task<Int32> ClearPalletDetails(SqlConnection scConnection)
        {
            Int32 intAffected = 0;

            string strSql = "delete from PalletDetails where fldPalletID = @fldPalletID;";
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddWithValue("@fldPalletID", this.PalletID);

                intAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intAffected;
        }
    }
}
