/*
 * Models one row of the xScanLog table, which records scans of product codes against orders on a
 * named machine. It reads rows from a SqlDataReader and keeps received, dispatched and validated
 * counters for each row. It writes those counters back by ScanLogID after raising them in memory.
 * Static methods load one log either by its ID or by order, day, machine and product code, and
 * reset carton quantities for this device's rows. The nested Scans class adds up carton totals and
 * validated counts for an order. It fetches the freight company name through a second connection
 * built from AppSettings.Instance.SQLSMSConnectionString and exposes a red or green text colour
 * through INotifyPropertyChanged for binding.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public partial class xScanLog
    {
        #region Properties

        public Guid ScanLogID { get; set; }
        public DateTime ScanLogDate { get; set; }
        public string ProductCode { get; set; }
        public decimal ProductQty { get; set; }
        public decimal ProductWgt { get; set; }
        public string ScanLogMachine { get; set; }
        public Guid ScanLogGroup { get; set; }
        public long ScanLogGroupID { get; set; }
        public DateTime ScanLogExpDate { get; set; }
        public long OrderID { get; set; }
        public long fldTransactionID { get; set; }
        public int ScanLogReceived { get; set; }
        public int ScanLogDispatched { get; set; }
        public int ScanLogValidated { get; set; }
        public string ScanLogBarcode { get; set; } = "";

        #endregion

        #region Constructors

        public xScanLog() { }

        #endregion

        #region Methods

        /// <summary>
        /// MemberwiseClone makes a shallow copy. Every field is a value type or a string, so
        /// changing a counter on the copy leaves the original untouched.
        /// </summary>
        public xScanLog Clone()
        {
            return (xScanLog)MemberwiseClone();
        }

        /// <summary>
        /// Expects the reader to be positioned on a row that has all these columns. The first seven
        /// values are converted from their string form without null checks. The four columns that
        /// follow are read only when they are not DBNull, and otherwise keep 0 or "". ScanLogGroup,
        /// ScanLogGroupID, ScanLogExpDate and fldTransactionID are not read here and keep their
        /// defaults.
        /// </summary>
        public static xScanLog FromReader(SqlDataReader sdrReader)
        {
            xScanLog slLog;

            slLog = new xScanLog()
            {
                ScanLogID = Guid.Parse(sdrReader["ScanLogID"].ToString()),
                ScanLogDate = Convert.ToDateTime(sdrReader["ScanLogDate"].ToString()),
                ProductCode = sdrReader["ProductCode"].ToString(),
                ProductQty = Converters.ConvertToDecimal(sdrReader["ProductQty"].ToString()),
                ProductWgt = Converters.ConvertToDecimal(sdrReader["ProductWgt"].ToString()),
                ScanLogMachine = sdrReader["ScanLogMachine"].ToString(),
                OrderID = Converters.ConvertToLong(sdrReader["OrderID"].ToString()),
            };

            if (!sdrReader.IsDBNull(sdrReader.GetOrdinal("ScanLogReceived")))
            {
                slLog.ScanLogReceived = Converters.ConvertToInteger(sdrReader["ScanLogReceived"].ToString());
            }

            if (!sdrReader.IsDBNull(sdrReader.GetOrdinal("ScanLogDispatched")))
            {
                slLog.ScanLogDispatched = Converters.ConvertToInteger(sdrReader["ScanLogDispatched"].ToString());
            }

            if (!sdrReader.IsDBNull(sdrReader.GetOrdinal("ScanLogBarcode")))
            {
                slLog.ScanLogBarcode = sdrReader["ScanLogBarcode"].ToString();
            }

            if (!sdrReader.IsDBNull(sdrReader.GetOrdinal("ScanLogValidated")))
            {
                slLog.ScanLogValidated = Converters.ConvertToInteger(sdrReader["ScanLogValidated"].ToString());
            }

            return slLog;
        }

        /// <summary>
        /// A counter above zero means the step was recorded at least once. For example,
        /// ScanLogReceived 2 gives true and 0 gives false.
        /// </summary>
        public bool IsRecieved()
        {
            return (ScanLogReceived > 0);
        }

        public bool IsDispatched()
        {
            return (ScanLogDispatched > 0);
        }

        public bool IsValidated()
        {
            return (ScanLogValidated > 0);
        }

        /// <summary>
        /// Adds one to the in-memory counter, then writes that value and the given barcode to the
        /// row with this ScanLogID. The stored count becomes this object's count plus one; SQL does
        /// not increment the column itself. If the object was loaded with 1, the row gets 2.
        /// Returns the number of rows affected, which is 0 when no row has this ID. The in-memory
        /// counter stays raised either way.
        /// </summary>
        public async Task<int> Recieved(SqlConnection scConnection, string strBarcode)
        {
            string strSql;
            int intResult;

            // This must come before the parameters are added, so that @ScanLogReceived carries the
            // new value.
            ScanLogReceived++;
            strSql = @"UPDATE [xScanLog] SET [ScanLogReceived] = @ScanLogReceived, [ScanLogBarcode] = @ScanLogBarcode WHERE [ScanLogID] = @ScanLogID;";

            intResult = 0;

            // Create a new SQL Command object
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@ScanLogID", ScanLogID);
                scCommand.Parameters.Add("@ScanLogBarcode", strBarcode);
                scCommand.Parameters.Add("@ScanLogReceived", ScanLogReceived);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }


            return intResult;
        }

        /// <summary>
        /// Same pattern as Recieved, but for the dispatched counter. It raises the local count,
        /// writes it and the barcode by ScanLogID, and returns the number of rows affected.
        /// </summary>
        public async Task<int> Dispatched(SqlConnection scConnection, string strBarcode)
        {
            string strSql;
            int intResult;

            ScanLogDispatched++;

            strSql = @"UPDATE [xScanLog] SET [ScanLogDispatched] = @ScanLogDispatched, [ScanLogBarcode] = @ScanLogBarcode WHERE [ScanLogID] = @ScanLogID;";

            intResult = 0;

            // Create a new SQL Command object
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@ScanLogID", ScanLogID);
                scCommand.Parameters.Add("@ScanLogBarcode", strBarcode);
                scCommand.Parameters.Add("@ScanLogDispatched", ScanLogDispatched);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }


            return intResult;
        }

        /// <summary>
        /// Same pattern for the validated counter. The barcode column is left unchanged. Scans.Get
        /// adds this column up per order to get its Scanned total.
        /// </summary>
        public async Task<int> Validate(SqlConnection scConnection)
        {
            string strSql;
            int intResult;

            ScanLogValidated++;

            strSql = @"UPDATE [xScanLog] SET [ScanLogValidated] = @ScanLogValidated WHERE [ScanLogID] = @ScanLogID;";

            intResult = 0;

            // Create a new SQL Command object
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@ScanLogID", ScanLogID);
                scCommand.Parameters.Add("@ScanLogValidated", ScanLogValidated);

                intResult = await scCommand.ExecuteNonQueryAsync();
            }


            return intResult;
        }

        

        /// <summary>
        /// Returns null when no row has this ID. Otherwise it returns the single row mapped by
        /// FromReader. The reader is opened synchronously and read asynchronously, and the finally
        /// block closes it even if mapping throws.
        /// </summary>
        public static async Task<xScanLog> GetScanLog(SqlConnection scConnection, Guid gScanLogID)
        {
            string strSql;
            xScanLog slLog = null;

            strSql = @"SELECT TOP(1) * FROM [xScanLog] WHERE [ScanLogID] = @ScanLogID;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@ScanLogID", System.Data.SqlDbType.UniqueIdentifier).Value = gScanLogID;
                
                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        // Checking HasRows before ReadAsync leaves slLog null for an empty result,
                        // so callers must test for null.
                        if (sdrReader.HasRows)
                        {
                            if (await sdrReader.ReadAsync())
                            {
                                slLog = xScanLog.FromReader(sdrReader);
                            }

                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }


            return slLog;
        }

        /// <summary>
        /// Matches on order, machine name, ProductCode equal to strType, and the calendar day of
        /// ScanLogDate. The time is removed on both sides, so a log stamped late in the evening
        /// matches a search value of midnight on the same day. The query has no ORDER BY, so when
        /// several rows match, it does not fix which one TOP(1) returns.
        /// </summary>
        public static async Task<xScanLog> GetScanLog(SqlConnection scConnection, long lngOrderID, DateTime dtScanLogDate, string strMatchineName, string strType)
        {
            string strSql;
            xScanLog slLog = null;

            strSql = @"SELECT TOP(1) * FROM [xScanLog] WHERE [OrderID] = @OrderID AND CONVERT(date, [ScanLogDate]) = @ScanLogDate AND [ScanLogMachine] = @MatchineName AND [ProductCode] = @Type;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.BigInt).Value = lngOrderID;
                // The Date parameter type and .Date together make the comparison by day only,
                // matching CONVERT(date, ...) in the SQL.
                scCommand.Parameters.Add("@ScanLogDate", System.Data.SqlDbType.Date).Value = dtScanLogDate.Date;

                scCommand.Parameters.Add("@MatchineName", System.Data.SqlDbType.NVarChar).Value = strMatchineName;
                scCommand.Parameters.Add("@Type", System.Data.SqlDbType.NVarChar).Value = strType;

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sdrReader.HasRows)
                        {
                            if (await sdrReader.ReadAsync())
                            {
                                slLog = xScanLog.FromReader(sdrReader);
                            }

                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }


            return slLog;
        }

        /// <summary>
        /// Opens and closes its own connection from the connection string and runs synchronously.
        /// It sets ProductQty to 0 only on rows for this order that were written by this device
        /// (AppSettings.Instance.DeviceName) and whose fldTransactionID equals -99. Returns the
        /// number of rows changed.
        /// </summary>
        public static int ResetCartonCounts(string strConnection, long lngOrderID)
        {
            string strSql;
            int intResult;

            strSql = @"UPDATE xScanLog SET ProductQty = 0 WHERE (ScanLogMachine = @ScanLogMachine) AND (fldTransactionID = -99) AND (OrderID = @OrderID);";
            intResult = 0;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ScanLogMachine", AppSettings.Instance.DeviceName);
                    scCommand.Parameters.Add("@OrderID", lngOrderID);

                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Same filter and connection handling as the other overload, but it also sets
        /// ScanLogReceived on those rows to the given value.
        /// </summary>
        public static int ResetCartonCounts(string strConnection, long lngOrderID, int intScanLogReceived)
        {
            string strSql;
            int intResult;

            strSql = @"UPDATE xScanLog SET ProductQty = 0, ScanLogReceived = @ScanLogReceived WHERE (ScanLogMachine = @ScanLogMachine) AND (fldTransactionID = -99) AND (OrderID = @OrderID);";
            intResult = 0;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ScanLogMachine", AppSettings.Instance.DeviceName);
                    scCommand.Parameters.Add("@ScanLogReceived", intScanLogReceived);
                    scCommand.Parameters.Add("@OrderID", lngOrderID);

                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Looks up the freight company description for this object's OrderID. The query runs on a
        /// separate connection built from SQLSMSConnectionString, not on scConnection. Returns ""
        /// when the order is missing or has no matching freight company, because of the inner join.
        /// </summary>
        public async Task<string> GetShipVia(SqlConnection scConnection)
        {
            string strShipVia = "", strSql;

            strSql = @"SELECT fc.[FreightCompanyDescription] FROM [Orders] o INNER JOIN [FreightCompany] fc ON fc.[FreightCompanyID] = o.[FreightCompanyID] WHERE (o.[OrderID] = @OrderID)";

            using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
            {
                await scConnectionSMS.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnectionSMS))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.BigInt).Value = OrderID;

                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrReader.HasRows)
                            {
                                if (await sdrReader.ReadAsync())
                                {
                                    strShipVia = (sdrReader["FreightCompanyDescription"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }

                scConnectionSMS.Close();
            }

            return strShipVia;
        }

        /// <summary>
        /// Compares ordinally and ignores case, so "Road" matches "ROAD". When no freight company
        /// is found, GetShipVia returns "", so only an empty strShipVia matches.
        /// </summary>
        public async Task<bool> ValidateShipVia(SqlConnection scConnection, string strShipVia)
        {
            return ((await GetShipVia(scConnection)).Equals(strShipVia, StringComparison.OrdinalIgnoreCase));
        }

        #endregion

        #region Scannining Class
        public partial class Scans : System.ComponentModel.INotifyPropertyChanged
        {
            /// <summary>
            /// Raised by NotifyChanged with the name of the property that changed, for UI bindings.
            /// </summary>
            public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

            #region Properties

            /// <summary>
            /// Gets or sets the ID for this order
            /// </summary>
            public long OrderID { get; set; }

            /// <summary>
            /// Set only when the freight lookup in Get finds a row. Otherwise it keeps its previous
            /// value, which is null on a new instance.
            /// </summary>
            public string ShipVia { get; set; }

            /// <summary>
            /// Gets or sets the total number of cartons
            /// </summary>
            public int Cartons { get; set; }

            /// <summary>
            /// Gets or sets the total number of scanned cartons
            /// </summary>
            private int m_intScanned;
            /// <summary>
            /// Setting this recomputes TextColour first and then raises a change for Scanned.
            /// Setting Cartons does neither, so Cartons must be set before Scanned for the colour
            /// to be right.
            /// </summary>
            public int Scanned
            {
                get { return m_intScanned; }
                set
                {
                    m_intScanned = value;
                    SetTextColour();
                    NotifyChanged();
                }
            }

            private Color m_cTextColour;
            public Color TextColour
            {
                get { return m_cTextColour; }
                set
                {
                    m_cTextColour = value;
                    NotifyChanged();
                }
            }

            /// <summary>
            /// Gets or sets whether this object has been initialised with actual database values: false if the data is invalid
            /// </summary>
            public bool HasData { get; set; }

            #endregion

            #region Contructors
            /// <summary>
            /// Initialises an a new instance of the <see cref="Scans"/>.
            /// </summary>
            public Scans()
            {
                // Assigned to the field directly, so no change event fires during construction.
                m_cTextColour = Color.Red;
            }

            #endregion

            #region Event Handlers

            /// <summary>
            /// CallerMemberName fills in the calling property's name, for example "Scanned", so the
            /// setters do not pass it themselves.
            /// </summary>
            private void NotifyChanged([System.Runtime.CompilerServices.CallerMemberName] string strCaller = null)
            {
                PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(strCaller));
            }

            #endregion

            #region Methods

            /// <summary>
            /// Green once Scanned has reached Cartons, red otherwise. For example, Cartons 5 and
            /// Scanned 5 gives green, and Scanned 4 gives red. With Cartons 0 and Scanned 0 the
            /// colour is green.
            /// </summary>
            public void SetTextColour()
            {
                if (Scanned >= Cartons)
                {
                    TextColour = Color.Green;
                }
                else
                {
                    TextColour = Color.Red;
                }
            }

            /// <summary>
            /// Expects the OrderID, Cartons and Scanned columns produced by the grouped query in
            /// Get. Cartons is assigned before Scanned, so the colour computed in the Scanned
            /// setter uses the new total.
            /// </summary>
            public void FromReader(SqlDataReader sdrReader)
            {
                OrderID = Converters.ConvertToLong(sdrReader["OrderID"].ToString());
                Cartons = Converters.ConvertToInteger(sdrReader["Cartons"].ToString());
                Scanned = Converters.ConvertToInteger(sdrReader["Scanned"].ToString());
            }

            /// <summary>
            /// Get checked per order
            /// </summary>
            public async Task<bool> Get(SqlConnection scConnection, long lngOrderID)
            {
                string strSql;

                // Cleared first so that an empty result reports false even on a reused instance.
                // OrderID, Cartons and Scanned still keep any earlier values when no row comes
                // back.
                HasData = false;

                // Counts only rows with a negative fldTransactionID. Cartons adds up ProductQty
                // after converting each value to INT, and Scanned adds up ScanLogValidated with
                // NULL counted as 0. For example, rows with quantities 2, 2 and 1 and validated
                // values 1, NULL and 0 give Cartons 5 and Scanned 1, which shows red.
                strSql = @"SELECT [OrderID], SUM(CONVERT(INT, [ProductQty])) AS [Cartons], SUM(ISNULL([ScanLogValidated], 0)) AS [Scanned] FROM [xScanLog] WHERE [OrderID] = @OrderID AND [fldTransactionID] < 0 GROUP BY [OrderID];";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.BigInt).Value = lngOrderID;

                    using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrReader.HasRows)
                            {
                                if (await sdrReader.ReadAsync())
                                {
                                    FromReader(sdrReader);

                                    HasData = true;
                                }

                            }
                        }
                        finally
                        {
                            sdrReader.Close();
                        }
                    }
                }

                // The freight lookup runs whether or not the first query found data. It uses
                // lngOrderID rather than the OrderID property, on its own connection from
                // SQLSMSConnectionString.
                strSql = @"SELECT fc.[FreightCompanyDescription] FROM [Orders] o INNER JOIN [FreightCompany] fc ON fc.[FreightCompanyID] = o.[FreightCompanyID] WHERE (o.[OrderID] = @OrderID)";

                using (SqlConnection scConnectionSMS = new SqlConnection(AppSettings.Instance.SQLSMSConnectionString))
                {
                    await scConnectionSMS.OpenAsync();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnectionSMS))
                    {
                        scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.BigInt).Value = lngOrderID;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows)
                                {
                                    if (await sdrReader.ReadAsync())
                                    {
                                        ShipVia = (sdrReader["FreightCompanyDescription"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
                            }
                        }
                    }

                    scConnectionSMS.Close();
                }

                // Reflects only the scan totals query. A missing freight company does not change
                // the result.
                return HasData;
            }

            /// <summary>
            /// Get checked per order: but reset per module type. Clear validation 
            /// </summary>
            public async Task Clear(SqlConnection scConnection)
            {
                string strSql;
                int intResult;

                // Resets validation on every row of the order, with no fldTransactionID filter,
                // unlike the rows Get counts. It uses the OrderID property, so that property must
                // be set first, for example by a successful Get.
                strSql = @"UPDATE [xScanLog] SET [ScanLogValidated] = 0 WHERE [OrderID] = @OrderID;";
                intResult = 0;

                // Create a new SQL Command object
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@OrderID", OrderID);
                    intResult = await scCommand.ExecuteNonQueryAsync();
                }

                // Scanned is reset only when at least one row changed. Going through the setter
                // also turns TextColour red (unless Cartons is 0) and notifies bindings.
                if (intResult > 0)
                {
                    Scanned = 0;
                }
            }

            #endregion
        }

        #endregion

    }
}
