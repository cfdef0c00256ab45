/*
 * Reads and writes the mobile label-printing tables on SQL Server. It looks up enabled printers
 * and label types, checks whether the printer table exists, and queues print jobs by inserting
 * rows into MobileLabelPrintJobs. Methods that take a connection string use that string unless
 * AppSettings.Instance.SQLMPConnectionString is non-empty, in which case the setting wins;
 * PrintCartonAsync starts from AppSettings.Instance.SQLConnectionString instead. Each job insert
 * resolves the label type ID inside the statement from the label's name, so an unknown name queues
 * nothing and returns 0 rather than failing. Some job methods take the printer ID as a parameter,
 * others read AppSettings.Instance.MobileLabelPrinterID.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds only static methods and keeps no state of its own between calls; the only shared
    /// inputs are the values read from AppSettings.Instance on every call.
    /// </summary>
    public class DBSQLMobileLabelPrinter
    {
        /// <summary>
        /// Returns the enabled printer with the given ID, or null when no enabled row has that ID,
        /// so a disabled printer looks the same as a missing one. Connection and query errors reach
        /// the caller.
        /// </summary>
        public static MobileLabelPrinter GetMobilePrinterByID(string strConnection, int intPrinterID)
        {
            // Stays null unless the reader yields a row; null is the caller's only "not found"
            // signal.
            MobileLabelPrinter objLabelPrinter = null;
            string strSql;

            string sqlConnectionString = strConnection;

            // When the main-process string is set, strConnection is not used at all, so an empty
            // strConnection is then harmless; when the setting is empty, strConnection must point
            // at the database holding MobileLabelPrinters.
            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    // The Enabled = 1 filter means only rows whose Enabled column is 1 ever reach
                    // the mapping below.
                    strSql = "SELECT [MobileLabelPrinterID],[Name],[Description],[WindowsName],[Enabled],[Notes] FROM [MobileLabelPrinters] WHERE [MobileLabelPrinterID] = @MobileLabelPrinterID AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // The ID goes in as a typed Int parameter rather than being pasted into
                        // the SQL text.
                        scCommand.Parameters.Add("@MobileLabelPrinterID", SqlDbType.Int).Value = intPrinterID;

                        using (SqlDataReader rdrReader = scCommand.ExecuteReader())
                        {
                            // Only the first row is read, so if several rows ever shared this ID
                            // the later ones would be ignored.
                            try
                            {
                                //Si la consulta trae algún dato o si hay más líneas
                                if (rdrReader.HasRows && rdrReader.Read())
                                {
                                    // Each column is read as text through ToString(), and the ID
                                    // and Enabled values are turned back into typed values by
                                    // Converters, so their final values depend on those helpers.
                                    objLabelPrinter = new MobileLabelPrinter
                                    {
                                        MobileLabelPrinterID = Converters.ConvertToInteger(rdrReader["MobileLabelPrinterID"].ToString()),
                                        Name = rdrReader["Name"].ToString(),
                                        Description = rdrReader["Description"].ToString(),
                                        WindowsName = rdrReader["WindowsName"].ToString(),
                                        Enabled = Converters.ConvertToBoolean(rdrReader["Enabled"].ToString()),
                                        Notes = rdrReader["Notes"].ToString()
                                    };
                                }
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Nothing is handled here; every failure propagates, so a null return always means
                // no enabled match and never a failed query.
                throw ex;
            }

            return objLabelPrinter;
        }

        /// <summary>
        /// Finds one enabled printer whose Notes contain strNote anywhere. For example, strNote
        /// "Dock3" becomes the pattern "%Dock3%", which matches Notes "near Dock3 gate" and also
        /// "Dock30". Returns null when nothing matches; errors propagate.
        /// </summary>
        public static MobileLabelPrinter GetMobilePrinterByNote(string strConnection, string strNote)
        {
            MobileLabelPrinter objLabelPrinter = null;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    // TOP(1) has no ORDER BY, so when several enabled printers match the note, the
                    // query does not fix which one comes back.
                    strSql = "SELECT TOP(1) [MobileLabelPrinterID],[Name],[Description],[WindowsName],[Enabled],[Notes] FROM [MobileLabelPrinters] WHERE [Notes] LIKE @Note AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // The wildcards are added here, so callers pass plain text. A % or _
                        // inside strNote still acts as a LIKE wildcard. A null strNote
                        // concatenates to "%%", which matches every non-null Notes value.
                        scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = "%" + strNote + "%";

                        using (SqlDataReader rdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                //Si la consulta trae algún dato o si hay más líneas
                                if (rdrReader.HasRows && rdrReader.Read())
                                {
                                    objLabelPrinter = new MobileLabelPrinter
                                    {
                                        MobileLabelPrinterID = Converters.ConvertToInteger(rdrReader["MobileLabelPrinterID"].ToString()),
                                        Name = rdrReader["Name"].ToString(),
                                        Description = rdrReader["Description"].ToString(),
                                        WindowsName = rdrReader["WindowsName"].ToString(),
                                        Enabled = Converters.ConvertToBoolean(rdrReader["Enabled"].ToString()),
                                        Notes = rdrReader["Notes"].ToString()
                                    };
                                }
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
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

            return objLabelPrinter;
        }

        /// <summary>
        /// Returns every enabled printer. The list is created up front, so an empty table or no
        /// enabled rows gives an empty list, never null. Errors propagate.
        /// </summary>
        public static List<MobileLabelPrinter> GetMobilePrinters(string strConnection)
        {
            List<MobileLabelPrinter> lstPrinters = new List<MobileLabelPrinter>();
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    strSql = "SELECT [MobileLabelPrinterID],[Name],[Description],[WindowsName],[Enabled],[Notes] FROM [MobileLabelPrinters] WHERE Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        using (SqlDataReader rdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                //Si la consulta trae algún dato o si hay más líneas
                                if (rdrReader.HasRows)
                                {
                                    // A new object is built for each row, so list entries never
                                    // share an instance.
                                    while (rdrReader.Read())
                                    {
                                        var objLabelPrinter = new MobileLabelPrinter
                                        {
                                            MobileLabelPrinterID = Converters.ConvertToInteger(rdrReader["MobileLabelPrinterID"].ToString()),
                                            Name = rdrReader["Name"].ToString(),
                                            Description = rdrReader["Description"].ToString(),
                                            WindowsName = rdrReader["WindowsName"].ToString(),
                                            Enabled = Converters.ConvertToBoolean(rdrReader["Enabled"].ToString()),
                                            Notes = rdrReader["Notes"].ToString()
                                        };
                                        lstPrinters.Add(objLabelPrinter);
                                    }
                                }
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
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

            return lstPrinters;
        }

        /// <summary>
        /// Tells whether a table named MobileLabelPrinters exists in the database the connection
        /// points at, by counting matching rows in sys.tables. With blnThrowEx false any error is
        /// swallowed and reported as false, so false then means either "no table" or "could not
        /// check".
        /// </summary>
        public static bool MobilePrintingExists(string strConnection, bool blnThrowEx = true)
        {
            string strSql;
            // -1 is only a starting value; the try path or the catch path always overwrites it
            // before the return.
            int intResult = -1;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    // sys.tables lists tables of the connected database only, and the name test
                    // has no schema, so a MobileLabelPrinters table in any schema of that database
                    // counts.
                    strSql = "SELECT COUNT(*) FROM [sys].[tables] WHERE [name] = 'MobileLabelPrinters'";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // COUNT(*) yields an SQL int, which is why a direct cast to int is used;
                        // the value is 0 or more.
                        intResult = (int)scCommand.ExecuteScalar();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Forced to 0 so that, when the exception is swallowed, the method returns false.
                intResult = 0;
                if (blnThrowEx)
                {
                    throw ex;
                }
            }

            // Any count above zero means the table exists.
            return (intResult != 0);
        }

        /// <summary>
        /// Asynchronous form of MobilePrintingExists with the same connection choice, the same
        /// query and the same false-on-swallowed-error rule.
        /// </summary>
        public static async Task<bool> MobilePrintingExistsAsync(string strConnection, bool blnThrowEx = true)
        {
            string strSql;
            int intResult = -1;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    await scConnection.OpenAsync();

                    strSql = "SELECT COUNT(*) FROM [sys].[tables] WHERE [name] = 'MobileLabelPrinters'";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // The scalar comes back boxed; the cast below relies on COUNT(*) returning
                        // an int.
                        object obj = await scCommand.ExecuteScalarAsync();
                        intResult = (int)obj;
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                intResult = 0;
                if (blnThrowEx)
                {
                    throw ex;
                }
            }

            return (intResult != 0);
        }

        /// <summary>
        /// Returns true when an enabled printer with this ID exists. Only the key column is
        /// selected and no row is read. With blnThrowEx false an error leaves the result false, so
        /// false can also mean the check failed.
        /// </summary>
        public static bool CheckMobilePrinterByID(string strConnection, int intPrinterID, bool blnThrowEx = true)
        {
            // Stays false on every path except a successful query with at least one row.
            bool blHasRows = false;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    strSql = "SELECT [MobileLabelPrinterID] FROM [MobileLabelPrinters] WHERE [MobileLabelPrinterID] = @MobileLabelPrinterID AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@MobileLabelPrinterID", SqlDbType.Int).Value = intPrinterID;

                        using (SqlDataReader rdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // HasRows is read without calling Read; it only reports whether
                                // the result has at least one row.
                                blHasRows = rdrReader.HasRows;
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                if (blnThrowEx)
                {
                    throw ex;
                }
            }

            return blHasRows;
        }

        /// <summary>
        /// Asynchronous form of CheckMobilePrinterByID with the same filter and the same
        /// false-on-swallowed-error rule.
        /// </summary>
        public static async Task<bool> CheckMobilePrinterByIDAsync(string strConnection, int intPrinterID, bool blnThrowEx = true)
        {
            bool blHasRows = false;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    await scConnection.OpenAsync();

                    strSql = "SELECT [MobileLabelPrinterID] FROM [MobileLabelPrinters] WHERE [MobileLabelPrinterID] = @MobileLabelPrinterID AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@MobileLabelPrinterID", SqlDbType.Int).Value = intPrinterID;

                        using (SqlDataReader rdrReader = await scCommand.ExecuteReaderAsync())
                        {
                            try
                            {
                                blHasRows = rdrReader.HasRows;
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                if (blnThrowEx)
                {
                    throw ex;
                }
            }

            return blHasRows;
        }

        /// <summary>
        /// Returns true when an enabled label type has exactly the name strLabel. It uses = rather
        /// than the LIKE used by GetLabelID, so "Carton" does not match "CartonLabel"; letter case
        /// follows the database collation. With blnThrowEx false, errors give false.
        /// </summary>
        public static async Task<bool> CheckMobileLabelType(string strConnection, string strLabel, bool blnThrowEx = true)
        {
            bool blHasRows = false;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    await scConnection.OpenAsync();

                    strSql = "SELECT [MobileLabelTypeID] FROM [MobileLabelTypes] WHERE [LabelName] = @LabelName AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@LabelName", SqlDbType.NVarChar).Value = strLabel;

                        using (SqlDataReader rdrReader = await scCommand.ExecuteReaderAsync())
                        {
                            try
                            {
                                blHasRows = rdrReader.HasRows;
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                if (blnThrowEx)
                {
                    throw ex;
                }
            }

            return blHasRows;
        }

        /// <summary>
        /// Returns the ID of an enabled label type whose name contains strLabel, or -1 when none
        /// does. Because the match is on a substring, "Pallet" matches both "PalletLabel" and
        /// "PalletLabelLarge", and with no ORDER BY the query does not fix which of them is read
        /// first. Errors propagate.
        /// </summary>
        public static int GetLabelID(string strConnection, string strLabel)
        {
            // -1 is the "not found" value callers must test for; it is replaced only when a row is
            // read.
            int intResult = -1;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    strSql = "SELECT [MobileLabelTypeID] FROM [MobileLabelTypes] WHERE [LabelName] LIKE @LabelName AND Enabled = 1";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // Same wildcard rule as in GetMobilePrinterByNote: a null strLabel becomes
                        // "%%" and matches any non-null name.
                        scCommand.Parameters.Add("@LabelName", SqlDbType.NVarChar).Value = "%" + strLabel + "%";

                        using (SqlDataReader rdrReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                //Si la consulta trae algún dato o si hay más líneas
                                if (rdrReader.HasRows && rdrReader.Read())
                                {
                                    intResult = Converters.ConvertToInteger(rdrReader["MobileLabelTypeID"].ToString());
                                }
                            }
                            finally
                            {
                                //Cerramos el reader
                                rdrReader.Close();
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

            return intResult;
        }

        /// <summary>
        /// Queues one pallet label job on the printer in AppSettings.Instance.MobileLabelPrinterID
        /// and returns the number of rows inserted. The INSERT ... SELECT copies MobileLabelTypeID
        /// from every MobileLabelTypes row whose LabelName equals strLabelType. For example, one
        /// matching type gives 1, an unknown name gives 0 with no error, and two rows with the same
        /// name give 2 jobs. This insert has no Enabled filter.
        /// </summary>
        public static int PrintPallet(string strConnection, Pallet objPallet, string strLabelType)
        {
            int intResult;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            try
            {
                using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
                {
                    scConnection.Open();

                    // CreatedDate comes from the server clock through CURRENT_TIMESTAMP, not from
                    // the device. Copies is not listed, so it takes whatever the table supplies
                    // for omitted columns.
                    strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate]) SELECT @PrinterID,[MobileLabelTypeID],@PalletID,CURRENT_TIMESTAMP FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        // Here the pallet key is sent as BigInt; PrintPalletAsync sends it as
                        // NVarChar text into the same PrimaryKey column.
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                        // The printer is not a parameter, so
                        // AppSettings.Instance.MobileLabelPrinterID must hold the intended printer
                        // before this is called.
                        scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                        scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;

                        intResult = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Same pallet job insert, but uses a connection supplied by the caller. That connection is
        /// used as given and is neither opened nor closed here, so the caller controls its state
        /// and lifetime. When SQLMPConnectionString is set, the passed connection is not touched at
        /// all and a separate one is opened and disposed instead.
        /// </summary>
        public static int PrintPallet(SqlConnection scConnection, Pallet objPallet, string strLabelType)
        {
            string strSql;
            int intResult;

            try
            {
                strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate]) SELECT @PrinterID,[MobileLabelTypeID],@PalletID,CURRENT_TIMESTAMP FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";
                // The two branches run the same command text and parameters; they differ only in
                // which connection executes it.
                if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
                {
                    //Es una llamada desde el proceso principal
                    using (SqlConnection scConnectionMP = new SqlConnection(AppSettings.Instance.SQLMPConnectionString))
                    {
                        scConnectionMP.Open();

                        using (SqlCommand scCommand = new SqlCommand(strSql, scConnectionMP))
                        {
                            scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                            scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                            scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;

                            intResult = scCommand.ExecuteNonQuery();
                        }

                        scConnectionMP.Close();
                    }
                }
                else
                {
                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = objPallet.PalletID;
                        scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                        scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;

                        intResult = scCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Queues a pallet label job from a pallet ID given as text, using the printer from
        /// settings. It branches on the main-process string instead of reassigning strConnection,
        /// and in both branches it opens and disposes its own connection. There is no try/catch, so
        /// failures surface through the returned task. The result is 0 when no label type has the
        /// given name.
        /// </summary>
        public static async Task<int> PrintPalletAsync(string strConnection, string strPalletID, string strLabelType)
        {
            string strSql;
            int intResult;

            strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate]) SELECT @PrinterID,[MobileLabelTypeID],@PalletID,CURRENT_TIMESTAMP FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";
            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Es una llamada desde el proceso principal
                using (SqlConnection scPalletConnection = new SqlConnection(AppSettings.Instance.SQLMPConnectionString))
                {
                    await scPalletConnection.OpenAsync();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scPalletConnection))
                    {
                        // The key is sent as NVarChar here, unlike the BigInt used by the
                        // Pallet-object overloads.
                        scCommand.Parameters.Add("@PalletID", SqlDbType.NVarChar).Value = strPalletID;
                        scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                        scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;

                        intResult = await scCommand.ExecuteNonQueryAsync();
                    }

                    scPalletConnection.Close();
                }
            }
            else
            {
                using (SqlConnection scPalletConnection = new SqlConnection(strConnection))
                {
                    await scPalletConnection.OpenAsync();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scPalletConnection))
                    {
                        scCommand.Parameters.Add("@PalletID", SqlDbType.NVarChar).Value = strPalletID;
                        scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                        scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;

                        intResult = await scCommand.ExecuteNonQueryAsync();
                    }

                    scPalletConnection.Close();
                }
            }

            return intResult;
        }

        /// <summary>
        /// Queues intPrintQty copies of label strLabelType for the record objID on the printer
        /// intPrinterID, which is passed in rather than read from settings. It returns the rows
        /// inserted: one per label type row with that exact name. For example, PrintLabel(cs, 3,
        /// "12345", "CartonLabel", 2) adds one job with Copies 2 if CartonLabel exists, and returns
        /// 0 otherwise. Errors propagate.
        /// </summary>
        public static int PrintLabel(string strConnection, int intPrinterID, object objID, string strLabelType, int intPrintQty)
        {
            int intResult;
            string strSql;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
            {
                scConnection.Open();

                strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate],[Copies]) SELECT @PrinterID,[MobileLabelTypeID],@ID,CURRENT_TIMESTAMP,@Copies FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    // objID is declared as an NVarChar parameter whatever its runtime type, so
                    // PrimaryKey always receives it as text.
                    scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = objID;
                    scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = intPrinterID;
                    scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;
                    // The copy count is passed through unchecked; zero or negative values are
                    // stored as given.
                    scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                    intResult = scCommand.ExecuteNonQuery();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Asynchronous form of the string-based PrintLabel: same connection choice, same printer
        /// parameter, same return of rows inserted.
        /// </summary>
        public static async Task<int> PrintLabelAsync(string strConnection, int intPrinterID, object objID, string strLabelType, int intPrintQty)
        {
            string strSql;
            int intResult;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
            {
                await scConnection.OpenAsync();

                strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate],[Copies]) SELECT @PrinterID,[MobileLabelTypeID],@ID,CURRENT_TIMESTAMP,@Copies FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = objID;
                    scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = intPrinterID;
                    scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;
                    scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                    intResult = await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Like PrintLabelAsync, but also stores strXML in the job's XMLData column. It returns the
        /// inserted row count: 0 when no label type has the given name, so the XML is then dropped
        /// with no error.
        /// </summary>
        public static async Task<int> PrintLabelXML(string strConnection, int intPrinterID, string strID, string strXML, string strLabelType, int intPrintQty)
        {
            string strSql;
            int intResult;

            string sqlConnectionString = strConnection;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
            {
                await scConnection.OpenAsync();

                strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate],[Copies],[XMLData]) SELECT @PrinterID,[MobileLabelTypeID],@ID,CURRENT_TIMESTAMP,@Copies,@XMLData FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = strID;
                    // The XML travels as NVarChar text and is neither parsed nor checked here.
                    scCommand.Parameters.Add("@XMLData", SqlDbType.NVarChar).Value = strXML;
                    scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = intPrinterID;
                    scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;
                    scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                    intResult = await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Asynchronous overload on a caller-supplied connection. The printer comes from settings
        /// and one copy is the default. As in the synchronous PrintPallet overload, a set
        /// main-process string bypasses the passed connection, and the passed connection is never
        /// opened or closed here.
        /// </summary>
        public static async Task<int> PrintLabel(SqlConnection scConnection, object objID, string strLabelType, int intPrintQty = 1)
        {
            // The 0 is only a starting value; each branch assigns the insert count.
            int intResult = 0;
            string strSql;

            strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate],[Copies]) SELECT @PrinterID,[MobileLabelTypeID],@ID,CURRENT_TIMESTAMP,@Copies FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";
            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Es una llamada desde el proceso principal
                using (SqlConnection scConnectionMP = new SqlConnection(AppSettings.Instance.SQLMPConnectionString))
                {
                    await scConnectionMP.OpenAsync();

                    using (SqlCommand scCommand = new SqlCommand(strSql, scConnectionMP))
                    {
                        scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = objID;
                        scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                        scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;
                        scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                        intResult = await scCommand.ExecuteNonQueryAsync();
                    }

                    scConnectionMP.Close();
                }
            }
            else
            {
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = objID;
                    scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                    scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = strLabelType;
                    scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                    intResult = await scCommand.ExecuteNonQueryAsync();
                }
            }

            return intResult;
        }

        /// <summary>
        /// Queues a carton label for objID. The label name is fixed to "CartonLabel", the printer
        /// comes from settings, and the connection string is
        /// AppSettings.Instance.SQLConnectionString unless the main-process string is set, so the
        /// caller passes no connection. It returns 0 when no label type is named CartonLabel.
        /// </summary>
        public static async Task<int> PrintCartonAsync(object objID, int intPrintQty = 1)
        {
            string strSql;
            int intResult;

            // Starts from the application-wide connection string, since this method has no
            // connection parameter.
            string sqlConnectionString = AppSettings.Instance.SQLConnectionString;

            if (!string.IsNullOrEmpty(AppSettings.Instance.SQLMPConnectionString))
            {
                //Se solicita desde el proceso principal
                sqlConnectionString = AppSettings.Instance.SQLMPConnectionString;
            }

            using (SqlConnection scConnection = new SqlConnection(sqlConnectionString))
            {
                await scConnection.OpenAsync();

                strSql = "INSERT INTO [MobileLabelPrintJobs] ([MobileLabelPrinterID],[MobileLabelTypeID],[PrimaryKey],[CreatedDate],[Copies]) SELECT @PrinterID,[MobileLabelTypeID],@ID,CURRENT_TIMESTAMP,@Copies FROM [MobileLabelTypes] WHERE [LabelName] = @LabelTypeName;";

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.Add("@ID", SqlDbType.NVarChar).Value = objID;
                    scCommand.Parameters.Add("@PrinterID", SqlDbType.Int).Value = AppSettings.Instance.MobileLabelPrinterID;
                    // This literal must equal a MobileLabelTypes.LabelName value exactly (subject
                    // to collation), or the insert adds no row.
                    scCommand.Parameters.Add("@LabelTypeName", SqlDbType.NVarChar).Value = "CartonLabel";
                    scCommand.Parameters.Add("@Copies", SqlDbType.Int).Value = intPrintQty;

                    intResult = await scCommand.ExecuteNonQueryAsync();
                }

                scConnection.Close();
            }

            return intResult;
        }
    }
}
