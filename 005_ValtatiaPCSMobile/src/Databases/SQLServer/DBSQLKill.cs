/*
 * Reads and updates rows of the KILL table on SQL Server: a listing of recent kills not yet tied
 * to delivery items, lookups of one kill by kill number or RFID, proposing the next kill number
 * from a configured start value, a per-day count of kills with a non-zero AUSMB value, an
 * existence check and an update of the MSA grading columns. Most operations come in two forms: one
 * opens and closes its own connection from a connection string, the other runs on a connection the
 * caller has already opened and leaves it open. The async forms also run inside the caller's
 * transaction. Lookups read at most the first result row and turn column text into the Kill model
 * or a scalar through Converters. "Not found" is reported as null, -1, 0 or false rather than an
 * exception, while real failures propagate to the caller.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        /// <summary>
        /// Returns a DataTable named Kill holding every KILL row dated between intDay days from now
        /// and now that has no DELIVERYITEMS row. intDay is added to the server's current
        /// timestamp, so it must be zero or negative to look back. With intDay = -3 the window runs
        /// from three days ago, at the same time of day, up to now. A positive intDay puts the
        /// start after the end, so BETWEEN matches nothing and the table comes back empty.
        /// </summary>
        public static DataTable GetKillTable(string strConnection, int intDay)
        {
            DataTable dtKill = new DataTable("Kill");
            // The LEFT JOIN keeps each kill, and the IS NULL test on DELIVERYITEMS.fldKillNumber
            // drops every kill that has at least one delivery item. What remains is only kills
            // with no delivery item, each appearing once. CURRENT_TIMESTAMP is the database
            // server's clock, not the device's.
            string strSQL = "SELECT [KILL].fldKillNumber, [KILL].fldKillNLISNo, [KILL].fldKillDate, [KILL].fldKillWeight, [KILL].fldKillFatScore, [KILL].fldOperatorCode, [KILL].fldKillNLISExported, " +
                            "[KILL].fldRFID, [KILL].fldGradeCode, [KILL].fldBruiseRight, [KILL].fldBruiseLeft, [KILL].fldBodyNo, [KILL].fldMSAOSS, [KILL].fldMSAFatDist, [KILL].fldMSAHumpHeight, " +
                            "[KILL].fldMSADNABarcode, [KILL].fldMSAMeatColour, [KILL].fldMSAPHU, [KILL].fldMSAAUSMB, [KILL].fldMSAMB, [KILL].fldKillTrim, [KILL].fldKillDentition, [KILL].fldKillNote, " +
                            "[KILL].fldPriceAdjust, [KILL].fldMuscleScore, [KILL].fldLotID, [KILL].fldKillRightSideWeight, [KILL].fldKillLeftSideWeight, [KILL].fldMSABoningGroup, [KILL].fldEarTag, " +
                            "[KILL].fldKillNLISUploadNo, [KILL].fldKillLeftCondemedReason, [KILL].fldKillLeftCondemed, [KILL].fldKillRightCondemedReason, [KILL].fldKillRightCondemed, [KILL].fldKillTailtag, " +
                            "[KILL].fldKillTareWeight, [KILL].fldKillDataModified, [KILL].fldMSAGradeCode, [KILL].fldMSARib, [KILL].fldMSARibFat, [KILL].fldMSAEMA, [KILL].fldMSAFatColour, " +
                            "[KILL].fldMSALoinTemp, [KILL].fldMSAGrader, [KILL].fldKillSex, [KILL].fldMSAChainNo, [KILL].fldMSAHidePullerDamage, [KILL].fldMSAFailMisc, [KILL].fldMSAButtShape, " +
                            "[KILL].fldMSAWeightClass, [KILL].fldMSAIndex, [KILL].fldMSAFatClass, [KILL].fldKillDamageNote, [KILL].fldKillDestinationID, [KILL].fldKillStampHalal, " +
                            "[KILL].fldKillStampAA, [KILL].fldKillGroupCode, [KILL].fldKillLiveWgt, [KILL].KillRFIDRight, [KILL].KillRFIDLeft " +
                            "FROM [KILL] " +
                            "LEFT JOIN DELIVERYITEMS ON [KILL].fldKillNumber = DELIVERYITEMS.fldKillNumber " +
                            "WHERE (DELIVERYITEMS.fldKillNumber IS NULL) " +
                            "AND([KILL].fldKillDate BETWEEN DATEADD(DAY, @Day, CURRENT_TIMESTAMP) AND CURRENT_TIMESTAMP)"; // Return kills from the specified Day - Today

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        // @Day is typed Int so that DATEADD(DAY, ...) always receives a whole
                        // number of days.
                        scCommand.Parameters.Add("@Day", SqlDbType.Int).Value = intDay;

                        using (SqlDataAdapter sdaKill = new SqlDataAdapter(scCommand))
                        {
                            // Fill loads every matching row into dtKill, creating its columns from
                            // the SELECT list. The returned table therefore keeps the name Kill
                            // and the column names above, and it is empty, not null, when nothing
                            // matches.
                            sdaKill.Fill(dtKill);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                // Errors from opening, querying or filling reach the caller, so a partly filled
                // table is never returned.
                throw E;
            }

            return dtKill;
        }

        /// <summary>
        /// Loads the MSA grading fields, lot ID and kill weight of one kill into a Kill, using a
        /// connection opened just for this call. Returns null when no row has that kill number.
        /// KillNumber is taken from the argument rather than read back, because the WHERE clause
        /// makes them equal.
        /// </summary>
        public static Kill GetKill(string strConnection, long lngKillNumber)
        {
            Kill killNew = null;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The column names here must match the names used in the initializer below. A
                    // name the initializer reads but the SELECT does not return makes the read
                    // fail.
                    using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand("SELECT [fldMSADNABarcode], [fldMSAHumpHeight], [fldMSAEMA], [fldMSAOSS], [fldMSAAUSMB], " +
                                                                                              "[fldMSAMB], [fldMSAMeatColour], [fldMSAFatColour], [fldMSARibFat], [fldMSAPHU], [fldMSALoinTemp], [fldMSARib], [fldMSAFatDist], " +
                                                                                              "[fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAGradeCode], [fldMSABoningGroup], [fldLotID], [fldKillWeight] " +
                                                                "FROM [KILL] " +
                                                                "WHERE [fldKillNumber] = @KillNumber;",
                                                                scConnection))
                    {
                        // The kill number is passed as BigInt to match the long key used by every
                        // lookup in this class.
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Only the first row is read, so if several KILL rows shared one
                                // number, the rest would be ignored.
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // Each column is turned into text and then parsed by
                                        // Converters, so a DBNull value reaches the converters as
                                        // an empty string. What they return for empty or malformed
                                        // text is decided there. DNABarcode, MeatColour, GradeCode
                                        // and PBR keep the raw text, and PBR is filled from
                                        // fldMSABoningGroup.
                                        killNew = new Kill()
                                        {
                                            KillNumber = lngKillNumber,
                                            DNABarcode = sdrKill["fldMSADNABarcode"].ToString() ?? string.Empty,
                                            HumpHeight = Converters.ConvertToInteger(sdrKill["fldMSAHumpHeight"].ToString()),
                                            EMA = Converters.ConvertToInteger(sdrKill["fldMSAEMA"].ToString()),
                                            OSS = Converters.ConvertToInteger(sdrKill["fldMSAOSS"].ToString()),
                                            AUSMB = Converters.ConvertToDecimal(sdrKill["fldMSAAUSMB"].ToString()),
                                            MSAMB = Converters.ConvertToInteger(sdrKill["fldMSAMB"].ToString()),
                                            MeatColour = sdrKill["fldMSAMeatColour"].ToString() ?? string.Empty,
                                            FatColour = Converters.ConvertToInteger(sdrKill["fldMSAFatColour"].ToString()),
                                            RibFat = Converters.ConvertToInteger(sdrKill["fldMSARibFat"].ToString()),
                                            PHU = Converters.ConvertToDecimal(sdrKill["fldMSAPHU"].ToString()),
                                            LoinTemp = Converters.ConvertToDecimal(sdrKill["fldMSALoinTemp"].ToString()),
                                            Rib = Converters.ConvertToInteger(sdrKill["fldMSARib"].ToString()),
                                            FatDist = Converters.ConvertToBoolean(sdrKill["fldMSAFatDist"].ToString()),
                                            HidePullerDamage = Converters.ConvertToInteger(sdrKill["fldMSAHidePullerDamage"].ToString()),
                                            FailMisc = Converters.ConvertToInteger(sdrKill["fldMSAFailMisc"].ToString()),
                                            GradeCode = sdrKill["fldMSAGradeCode"].ToString(),
                                            PBR = sdrKill["fldMSABoningGroup"].ToString(),
                                            LotID = Converters.ConvertToLong(sdrKill["fldLotID"].ToString()),
                                            KillWeight = Converters.ConvertToDecimal(sdrKill["fldKillWeight"].ToString())
                                        };
                                    }
                                }
                            }
                            finally
                            {
                                // Closing the reader in finally releases it even when a conversion
                                // throws, and always before the connection is closed below.
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                // Any failure, including one from a converter, reaches the caller, and killNew is
                // not returned in that case.
                throw E;
            }

            // killNew is still null here when the reader had no row.
            return killNew;
        }

        /// <summary>
        /// Same query and mapping as the connection-string overload, but runs on a connection the
        /// caller has already opened. The caller keeps ownership: this method neither opens, closes
        /// nor disposes it, so several lookups can share one connection. No transaction is attached
        /// to the command.
        /// </summary>
        public static Kill GetKill(SqlConnection scConnection, long lngKillNumber)
        {
            Kill killNew = null;

            try
            {
                // This query and the initializer below repeat those of the other GetKill
                // overloads, so a column added to one must be added to each.
                using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand("SELECT [fldMSADNABarcode], [fldMSAHumpHeight], [fldMSAEMA], [fldMSAOSS], [fldMSAAUSMB], " +
                                                                                          "[fldMSAMB], [fldMSAMeatColour], [fldMSAFatColour], [fldMSARibFat], [fldMSAPHU], [fldMSALoinTemp], [fldMSARib], [fldMSAFatDist], " +
                                                                                          "[fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAGradeCode], [fldMSABoningGroup], [fldLotID], [fldKillWeight] " +
                                                        "FROM [KILL] " +
                                                        "WHERE [fldKillNumber] = @KillNumber;",
                                                        scConnection))
                {
                    // Without a row for this number the method returns null rather than throwing.
                    scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                    using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrKill.HasRows)
                            {
                                if (sdrKill.Read())
                                {
                                    killNew = new Kill()
                                    {
                                        KillNumber = lngKillNumber,
                                        DNABarcode = sdrKill["fldMSADNABarcode"].ToString() ?? string.Empty,
                                        HumpHeight = Converters.ConvertToInteger(sdrKill["fldMSAHumpHeight"].ToString()),
                                        EMA = Converters.ConvertToInteger(sdrKill["fldMSAEMA"].ToString()),
                                        OSS = Converters.ConvertToInteger(sdrKill["fldMSAOSS"].ToString()),
                                        AUSMB = Converters.ConvertToDecimal(sdrKill["fldMSAAUSMB"].ToString()),
                                        MSAMB = Converters.ConvertToInteger(sdrKill["fldMSAMB"].ToString()),
                                        MeatColour = sdrKill["fldMSAMeatColour"].ToString() ?? string.Empty,
                                        FatColour = Converters.ConvertToInteger(sdrKill["fldMSAFatColour"].ToString()),
                                        RibFat = Converters.ConvertToInteger(sdrKill["fldMSARibFat"].ToString()),
                                        PHU = Converters.ConvertToDecimal(sdrKill["fldMSAPHU"].ToString()),
                                        LoinTemp = Converters.ConvertToDecimal(sdrKill["fldMSALoinTemp"].ToString()),
                                        Rib = Converters.ConvertToInteger(sdrKill["fldMSARib"].ToString()),
                                        FatDist = Converters.ConvertToBoolean(sdrKill["fldMSAFatDist"].ToString()),
                                        HidePullerDamage = Converters.ConvertToInteger(sdrKill["fldMSAHidePullerDamage"].ToString()),
                                        FailMisc = Converters.ConvertToInteger(sdrKill["fldMSAFailMisc"].ToString()),
                                        GradeCode = sdrKill["fldMSAGradeCode"].ToString(),
                                        PBR = sdrKill["fldMSABoningGroup"].ToString(),
                                        LotID = Converters.ConvertToLong(sdrKill["fldLotID"].ToString()),
                                        KillWeight = Converters.ConvertToDecimal(sdrKill["fldKillWeight"].ToString())
                                    };
                                }
                            }
                        }
                        finally
                        {
                            // The caller's connection stays open after this method, so the reader
                            // is closed here to leave the connection free for the caller's next
                            // command.
                            sdrKill.Close();
                        }
                    }
                }
            }
            catch (Exception E)
            {
                // Errors propagate to the caller, and the caller's connection is left open for the
                // caller to handle.
                throw E;
            }

            return killNew;
        }

        /// <summary>
        /// Finds a kill by RFID tag on a caller-opened connection and fills the same fields as the
        /// number-based lookups. KillNumber is read from the row here, since only the tag is known.
        /// The query has no ORDER BY, so when several kills carry the same tag the one returned is
        /// not fixed. Returns null when no kill has the tag.
        /// </summary>
        public static Kill GetKill(SqlConnection scConnection, string strRFID)
        {
            Kill killNew = null;

            using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand("SELECT [fldKillNumber], [fldMSADNABarcode], [fldMSAHumpHeight], [fldMSAEMA], [fldMSAOSS], [fldMSAAUSMB], " +
                                                                                        "[fldMSAMB], [fldMSAMeatColour], [fldMSAFatColour], [fldMSARibFat], [fldMSAPHU], [fldMSALoinTemp], [fldMSARib], [fldMSAFatDist], " +
                                                                                        "[fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAGradeCode], [fldMSABoningGroup], [fldLotID], [fldKillWeight] " +
                                                    "FROM [KILL] " +
                                                    "WHERE [fldRFID] = @fldRFID;",
                                                    scConnection))
            {
                // The tag is passed as an NVarChar parameter and compared exactly against fldRFID.
                scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strRFID;

                using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sdrKill.HasRows)
                        {
                            if (sdrKill.Read())
                            {
                                killNew = new Kill()
                                {
                                    KillNumber = Converters.ConvertToLong(sdrKill["fldKillNumber"].ToString()),
                                    DNABarcode = sdrKill["fldMSADNABarcode"].ToString() ?? string.Empty,
                                    HumpHeight = Converters.ConvertToInteger(sdrKill["fldMSAHumpHeight"].ToString()),
                                    EMA = Converters.ConvertToInteger(sdrKill["fldMSAEMA"].ToString()),
                                    OSS = Converters.ConvertToInteger(sdrKill["fldMSAOSS"].ToString()),
                                    AUSMB = Converters.ConvertToDecimal(sdrKill["fldMSAAUSMB"].ToString()),
                                    MSAMB = Converters.ConvertToInteger(sdrKill["fldMSAMB"].ToString()),
                                    MeatColour = sdrKill["fldMSAMeatColour"].ToString() ?? string.Empty,
                                    FatColour = Converters.ConvertToInteger(sdrKill["fldMSAFatColour"].ToString()),
                                    RibFat = Converters.ConvertToInteger(sdrKill["fldMSARibFat"].ToString()),
                                    PHU = Converters.ConvertToDecimal(sdrKill["fldMSAPHU"].ToString()),
                                    LoinTemp = Converters.ConvertToDecimal(sdrKill["fldMSALoinTemp"].ToString()),
                                    Rib = Converters.ConvertToInteger(sdrKill["fldMSARib"].ToString()),
                                    FatDist = Converters.ConvertToBoolean(sdrKill["fldMSAFatDist"].ToString()),
                                    HidePullerDamage = Converters.ConvertToInteger(sdrKill["fldMSAHidePullerDamage"].ToString()),
                                    FailMisc = Converters.ConvertToInteger(sdrKill["fldMSAFailMisc"].ToString()),
                                    GradeCode = sdrKill["fldMSAGradeCode"].ToString(),
                                    PBR = sdrKill["fldMSABoningGroup"].ToString(),
                                    LotID = Converters.ConvertToLong(sdrKill["fldLotID"].ToString()),
                                    KillWeight = Converters.ConvertToDecimal(sdrKill["fldKillWeight"].ToString())
                                };
                            }
                        }
                    }
                    finally
                    {
                        // The reader is closed even if mapping fails, which keeps the caller's
                        // connection usable.
                        sdrKill.Close();
                    }
                }
            }

            return killNew;
        }

        /// <summary>
        /// Returns the kill number of a kill carrying strRFID, or -1 when none does, using a
        /// connection opened for this call only. Callers must check for -1 before treating the
        /// result as a real kill number. If the tag is on several kills, the first row the server
        /// returns is used, in no guaranteed order; GetLatestKillNumberByRFID picks by date
        /// instead.
        /// </summary>
        public static long GetKillNumberByRFID(string strConnection, string strRFID)
        {
            // -1 is the not-found value and stays the result when the query returns no row.
            long lngKillNumber = -1;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand("SELECT [fldKillNumber] " +
                                                                                               "FROM [KILL] " +
                                                                                               "WHERE [fldRFID] = @fldRFID;",
                                                                                               scConnection))
                    {
                        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strRFID;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // The value is parsed from text, so the result depends on
                                        // Converters.ConvertToLong for any text it cannot parse.
                                        lngKillNumber = Converters.ConvertToLong(sdrKill["fldKillNumber"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                // Errors propagate to the caller, so -1 always means no match and never a failed
                // query.
                throw E;
            }

            return lngKillNumber;
        }


        /// <summary>
        /// Same lookup as GetKillNumberByRFID, but on the caller's open connection and inside the
        /// caller's transaction. Because it shares that transaction, it sees KILL rows the
        /// transaction has written but not yet committed. Only the query execution is awaited; the
        /// single row is then read synchronously. Returns -1 when no kill carries the tag.
        /// </summary>
        public static async Task<long> GetKillNumberByRFIDAsync(SqlConnection scConnection, WebService.SqlTransaction stTransaction, string strRFID)
        {
            long lngKillNumber = -1;

            try
            {
                string strSQL = "SELECT [fldKillNumber] " +
                                "FROM [KILL] " +
                                "WHERE [fldRFID] = @fldRFID;";
                // Passing stTransaction enlists the command in the caller's transaction;
                // committing or rolling back is left to the caller.
                using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strRFID;

                    // The connection is not closed afterwards, because it belongs to the caller.
                    using (SqlDataReader sdrKill = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            if (sdrKill.HasRows)
                            {
                                if (sdrKill.Read())
                                {
                                    lngKillNumber = Converters.ConvertToLong(sdrKill["fldKillNumber"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            sdrKill.Close();
                        }
                    }
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return lngKillNumber;
        }


        /// <summary>
        /// Resolves an RFID to the kill number of the most recently dated kill carrying it, using
        /// its own connection, and returns -1 when no kill has the tag. For example, rows (100,
        /// dated yesterday) and (250, dated today) for the same tag give 250. Kills with equal
        /// dates tie, and which of them wins is not fixed.
        /// </summary>
        public static long GetLatestKillNumberByRFID(string strConnection, string strRFID)
        {
            long lngKillNumber = -1;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // SQL Server sorts NULL lowest, so under DESC a kill with no date is chosen
                    // only when no dated kill carries the tag.
                    string strSQL = "SELECT TOP(1) [fldKillNumber] " +
                                    "FROM [KILL] " +
                                    "WHERE [fldRFID] = @fldRFID " +
                                    "ORDER BY fldKillDate DESC;";

                    using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strRFID;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // TOP(1) returns at most one row, so this single Read sees
                                        // the newest kill.
                                        lngKillNumber = Converters.ConvertToLong(sdrKill["fldKillNumber"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return lngKillNumber;
        }


        /// <summary>
        /// Async form of GetLatestKillNumberByRFID that runs on the caller's open connection and
        /// within its transaction. It can therefore see uncommitted kills written earlier in that
        /// transaction. It has no catch block; exceptions reach the awaiting caller unchanged.
        /// Returns -1 when no kill carries the tag.
        /// </summary>
        public static async Task<long> GetLatestKillNumberByRFIDAsync(SqlConnection scConnection, WebService.SqlTransaction stTransaction, string strRFID)
        {
            long lngKillNumber = -1;

            string strSQL = "SELECT TOP(1) [fldKillNumber] " +
                            "FROM [KILL] " +
                            "WHERE [fldRFID] = @fldRFID " +
                            "ORDER BY fldKillDate DESC;";
            using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strRFID;

                // Only execution is awaited, and the single row is then read synchronously.
                using (SqlDataReader sdrKill = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (sdrKill.HasRows)
                        {
                            if (sdrKill.Read())
                            {
                                lngKillNumber = Converters.ConvertToLong(sdrKill["fldKillNumber"].ToString());
                            }
                        }
                    }
                    finally
                    {
                        sdrKill.Close();
                    }
                }
            }

            // -1 unless a row was read.
            return lngKillNumber;
        }


        /// <summary>
        /// Proposes the next kill number. This is one above the highest existing kill number
        /// greater than the configured KillNoStartValue, or KillNoStartValue + 1 when no kill
        /// exceeds it yet. Returns -1 when the CONFIG key is absent or negative. The number is only
        /// computed, not reserved: until a kill with it is inserted, further calls return the same
        /// value.
        /// </summary>
        public static long GetIncrementedStartKillNo(string strConnection)
        {
            long lngKillNumber = -1;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // A SELECT that assigns a variable leaves it unchanged when no row matches, so
                    // the -1 defaults survive a missing key or empty range. Example: start value
                    // 5000 with kills 4990, 5003 and 5010 gives 5011; with only 4990 present,
                    // @KillNo stays -1 and becomes 5001; with no key, the IF is skipped and -1
                    // comes back. A config value that cannot be cast to bigint makes the batch
                    // fail.
                    string strSQL = "DECLARE @KillNoStartValue AS bigint = -1 " +
                                    "DECLARE @KillNo AS bigint = -1 " +
                                    "" +
                                    "SELECT @KillNoStartValue = CAST(fldConfigValue AS bigint) FROM CONFIG WHERE fldConfigKey = 'KillNoStartValue'; " +
                                    "" +
                                    "IF @KillNoStartValue > -1 " +
                                    "BEGIN " +
                                    "SELECT TOP(1) @KillNo = fldKillNumber + 1 FROM [KILL] WHERE fldKillNumber > @KillNoStartValue ORDER By fldKillNumber DESC; " +
                                    "IF @KillNo = -1 " +
                                    "BEGIN " +
                                    "SET @KillNo = @KillNoStartValue + 1 " +
                                    "END " +
                                    "END " +
                                    "" +
                                    "SELECT @KillNo AS KillNo;";

                    using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        // The batch has no parameters and ends with a single SELECT, so the reader
                        // sees one row with one KillNo column.
                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // KillNo is the alias given in the final SELECT of the
                                        // batch.
                                        lngKillNumber = Converters.ConvertToLong(sdrKill["KillNo"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                // A failed cast or query propagates, so -1 is returned only by the SQL itself.
                throw E;
            }

            return lngKillNumber;
        }


        /// <summary>
        /// Same calculation as the connection-string overload, run on a connection the caller has
        /// opened and still owns. The proposed number is not reserved, so a caller that inserts the
        /// kill should do so before asking for another number. No transaction is attached to the
        /// command.
        /// </summary>
        public static long GetIncrementedStartKillNo(SqlConnection scConnection)
        {
            long lngKillNumber = -1;

            try
            {
                // This batch repeats the one in the connection-string overload, and the two must
                // be kept identical.
                string strSQL = "DECLARE @KillNoStartValue AS bigint = -1 " +
                                "DECLARE @KillNo AS bigint = -1 " +
                                "" +
                                "SELECT @KillNoStartValue = CAST(fldConfigValue AS bigint) FROM CONFIG WHERE fldConfigKey = 'KillNoStartValue'; " +
                                "" +
                                "IF @KillNoStartValue > -1 " +
                                "BEGIN " +
                                "SELECT TOP(1) @KillNo = fldKillNumber + 1 FROM [KILL] WHERE fldKillNumber > @KillNoStartValue ORDER By fldKillNumber DESC; " +
                                "IF @KillNo = -1 " +
                                "BEGIN " +
                                "SET @KillNo = @KillNoStartValue + 1 " +
                                "END " +
                                "END " +
                                "" +
                                "SELECT @KillNo AS KillNo;";

                using (WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                {
                    using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sdrKill.HasRows)
                            {
                                if (sdrKill.Read())
                                {
                                    lngKillNumber = Converters.ConvertToLong(sdrKill["KillNo"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            // The reader is closed so that the caller's connection can run the
                            // insert that uses this number.
                            sdrKill.Close();
                        }
                    }
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return lngKillNumber;
        }


        /// <summary>
        /// Overwrites the MSA grading columns of one kill and stamps fldMSAGrader with strOperator,
        /// on a connection opened for this call. Returns the number of rows updated, so 0 means no
        /// kill has that number. Every listed column is written, so a caller must pass the current
        /// value of any field it does not mean to change. intGrade is stored in fldMSAGradeCode,
        /// which GetKill reads back as text.
        /// </summary>
        public static int UpdateKill(string strConnection,
                                   long lngKillNumber,
                                   string strDNA,
                                   decimal decTemp,
                                   int intOSS,
                                   int intEMA,
                                   int intHumpHeight,
                                   string strMC,
                                   int intFC,
                                   decimal decPHU,
                                   decimal decAusMB,
                                   int intMSAMB,
                                   long lngRibFat,
                                   int intRib,
                                   int intGrade,
                                   int intHidePD,
                                   int intFailMisc,
                                   bool blFatDist,
                                   string strOperator)
        {
            int intRowsAffected = 0;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The WHERE clause on fldKillNumber limits the update to the kills with that
                    // number; other KILL columns such as lot, weight and boning group are left
                    // untouched.
                    string strSQL = "UPDATE [KILL] " +
                                    "SET [fldMSADNABarcode] = @DNA, " +
                                    "[fldMSAHumpHeight] = @HumpHeight, " +
                                    "[fldMSAEMA] = @EMA, " +
                                    "[fldMSAOSS] = @OSS, " +
                                    "[fldMSAAUSMB] = @AUSMB, " +
                                    "[fldMSAMB] = @MSAMB, " +
                                    "[fldMSAMeatColour] = @MC, " +
                                    "[fldMSAFatColour] = @FC, " +
                                    "[fldMSARibFat] = @RibFat, " +
                                    "[fldMSAPHU] = @PHU, " +
                                    "[fldMSALoinTemp] = @LoinTemp, " +
                                    "[fldMSARib] = @Rib, " +
                                    "[fldMSAFatDist] = @FatDist, " +
                                    "[fldMSAHidePullerDamage] = @HidePD, " +
                                    "[fldMSAFailMisc] = @FailMisc, " +
                                    "[fldMSAGradeCode] = @GradeCode, " +
                                    "[fldMSAGrader] = @Operator " +
                                    "WHERE fldKillNumber = @KillNumber ";

                    using (Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand scCommand = new WebService.SqlCommand(strSQL, scConnection))
                    {
                        // Each name must match an @ placeholder in strSQL, and a placeholder
                        // without a parameter makes the statement fail.
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;
                        scCommand.Parameters.Add("@DNA", SqlDbType.NVarChar).Value = strDNA;
                        scCommand.Parameters.Add("@HumpHeight", SqlDbType.Int).Value = intHumpHeight;
                        scCommand.Parameters.Add("@EMA", SqlDbType.Int).Value = intEMA;
                        scCommand.Parameters.Add("@OSS", SqlDbType.Int).Value = intOSS;
                        scCommand.Parameters.Add("@AUSMB", SqlDbType.Decimal).Value = decAusMB;
                        scCommand.Parameters.Add("@MSAMB", SqlDbType.Int).Value = intMSAMB;
                        scCommand.Parameters.Add("@MC", SqlDbType.NVarChar).Value = strMC;
                        scCommand.Parameters.Add("@FC", SqlDbType.Int).Value = intFC;
                        scCommand.Parameters.Add("@RibFat", SqlDbType.BigInt).Value = lngRibFat;
                        scCommand.Parameters.Add("@PHU", SqlDbType.Decimal).Value = decPHU;
                        scCommand.Parameters.Add("@LoinTemp", SqlDbType.Decimal).Value = decTemp;
                        scCommand.Parameters.Add("@Rib", SqlDbType.Int).Value = intRib;
                        // @FatDist is a Bit, so true and false are stored as 1 and 0, which
                        // GetKill turns back into a bool through ConvertToBoolean.
                        scCommand.Parameters.Add("@FatDist", SqlDbType.Bit).Value = blFatDist;
                        scCommand.Parameters.Add("@HidePD", SqlDbType.Int).Value = intHidePD;
                        scCommand.Parameters.Add("@FailMisc", SqlDbType.Int).Value = intFailMisc;
                        scCommand.Parameters.Add("@GradeCode", SqlDbType.Int).Value = intGrade;
                        scCommand.Parameters.Add("@Operator", SqlDbType.NVarChar).Value = strOperator;

                        // The returned count is passed straight back to the caller, who can treat
                        // 0 as "kill not found".
                        intRowsAffected = scCommand.ExecuteNonQuery();
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                // A failed update reaches the caller instead of returning 0, so 0 only ever means
                // that no row matched.
                throw E;
            }

            return intRowsAffected;
        }


        /// <summary>
        /// Returns the kill date of one kill, or null when no kill has that number, using its own
        /// connection. Convert.ToDateTime throws on a DBNull value, so a kill whose date is NULL
        /// raises an error instead of giving null.
        /// </summary>
        public static DateTime? GetKillDate(string strConnection, long lngKillNumber)
        {
            DateTime? dtKillDate = null;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    string strSQL = "SELECT fldKilldate FROM [KILL] WHERE fldKillNumber = @KillNumber;";
                    using (Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // Only the first row is read; the null result is kept when
                                        // the reader has no row.
                                        dtKillDate = Convert.ToDateTime(sdrKill["fldKilldate"]);
                                    }
                                }
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return dtKillDate;
        }


        /// <summary>
        /// Counts kills dated on the calendar day of dteKillDate whose fldMSAAUSMB is not '0'; the
        /// time of day in dteKillDate is ignored. Rows with a NULL fldMSAAUSMB are not counted,
        /// because comparing NULL with '0' is never true. Returns 0 when nothing matches.
        /// </summary>
        public static int GetGradeCount(string strConnection, DateTime dteKillDate)
        {
            int intKillCount = 0;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // BETWEEN includes both ends, so the window runs from midnight of day D to
                    // midnight of day D+1 inclusive. A kill stamped exactly at the following
                    // midnight is counted for both days.
                    string strSQL = "SELECT COUNT(fldKillNumber) AS GradeCount FROM [KILL] WHERE fldKillDate BETWEEN @Startdate AND @EndDate AND (fldMSAAUSMB <> '0');";

                    using (Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        // Both bounds are sent as Date values, so each reaches the server as
                        // midnight of its day.
                        scCommand.Parameters.Add("@Startdate", SqlDbType.Date).Value = dteKillDate.Date;
                        // AddDays(1) is applied before .Date, so the end bound is the next day's
                        // midnight whatever time dteKillDate holds.
                        scCommand.Parameters.Add("@EndDate", SqlDbType.Date).Value = dteKillDate.AddDays(1).Date;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sdrKill.HasRows)
                                {
                                    if (sdrKill.Read())
                                    {
                                        // COUNT always returns one row, so this Read succeeds even
                                        // when the count is 0.
                                        intKillCount = Converters.ConvertToInteger(sdrKill["GradeCount"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return intKillCount;
        }


        /// <summary>
        /// Reports whether any KILL row has this kill number, using its own connection. The answer
        /// comes from whether the query returned rows; no row or column is read.
        /// </summary>
        public static bool CheckKill(string strConnection, long lngKillNumber)
        {
            bool blKillExists = false;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    string strSQL = "SELECT * FROM [KILL] WHERE fldKillNumber = @KillNumber;";

                    using (Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                        using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // HasRows alone answers the question, so the reader is never
                                // advanced.
                                blKillExists = sdrKill.HasRows;
                            }
                            finally
                            {
                                sdrKill.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            return blKillExists;
        }


        /// <summary>
        /// Same existence check as the connection-string overload, run on a connection the caller
        /// has opened and still owns; it neither opens nor closes it. No transaction is attached to
        /// the command.
        /// </summary>
        public static bool CheckKill(SqlConnection scConnection, long lngKillNumber)
        {
            bool blKillExists = false;

            try
            {
                string strSQL = "SELECT * FROM [KILL] WHERE fldKillNumber = @KillNumber;";

                using (Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand scCommand = new Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                    using (SqlDataReader sdrKill = scCommand.ExecuteReader())
                    {
                        try
                        {
                            blKillExists = sdrKill.HasRows;
                        }
                        finally
                        {
                            // The reader is closed so the caller's connection is free for its next
                            // command after the check.
                            sdrKill.Close();
                        }
                    }
                }
            }
            catch (Exception E)
            {
                throw E;
            }

            // False unless the query returned a row.
            return blKillExists;
        }
    }
}
