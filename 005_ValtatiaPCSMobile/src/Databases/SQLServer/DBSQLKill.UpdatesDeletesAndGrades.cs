/*
 * Reads, updates and deletes rows of the Kill table by kill number or RFID, reads one carcass
 * weight or the boning group for a kill, widens the kill note column, and inserts a kill row
 * filled with starting values. Methods taking a connection string open and close their own
 * connection on each call. Methods taking a SqlConnection run on the caller's connection, do not
 * open it and leave it open, and DeleteAsync also runs inside the caller's transaction. Lookups
 * return false, 0 or -1 when no row matches instead of throwing, and the catch blocks pass every
 * failure back to the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using SqlConnection = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlConnection;
using SqlCommand = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand;
using SqlDataReader = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlDataReader;
using SqlParameter = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlParameter;
using SqlTransaction = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlTransaction;
using SqlConnectionStringBuilder = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlConnectionStringBuilder;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Exceptions;


namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        /// <summary>
        /// Checks to see if a killnumber already exists
        /// </summary>
        /// <returns>True or False</returns>
        public static async Task<bool> CheckKillNumberAsync(SqlConnection scConnection, long lngKillNumber)
        {
            // Stays false unless the query yields at least one row; the RFID value itself is never
            // read, only whether a row exists.
            bool blnResult = false;
            string spSql = "SELECT fldRFID From [Kill] WHERE (fldKillNumber = @fldKillNumber)";

            using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
            {
                scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngKillNumber;

                SqlDataReader sfReader = await scCommand.ExecuteReaderAsync();
                // The loop body runs at most once: the first successful Read sets the flag and
                // breaks, so several rows with the same kill number give the same true as one.
                while (sfReader.Read())
                {
                    blnResult = true;
                    break;
                }
                sfReader.Close();
            }
            return blnResult;
        }

        /// <summary>
        /// Updates and existing record in the Kill table
        /// </summary>
        /// <param name="strConnection">Connection string for the DB</param>
        /// <param name="lngfldKillNumber">The Kill Number for the update</param>
        /// <param name="aspParams">ALL SQL Params required (inc output params with Output direction set) for the update, including fldKillNumber. Params should be named in the format "@fldKillColumnName"</param>
        public static void Update(string strConnection, long lngfldKillNumber, params SqlParameter[] aspParams)
        {
            string spSql;
            List<string> parts = new List<string>();
            List<SqlParameter> lstParams = new List<SqlParameter>();

            // The statement text is built from the parameter names before any connection is
            // opened, so a name without '@' raises AlertException without touching the database.
            try
            {
                // Each caller parameter other than @fldKillNumber becomes one SET clause, so the
                // caller controls which columns change and no column is touched unless passed.
                foreach (SqlParameter sp in aspParams)
                {
                    // Add parameter name trim '@' from the beginning of the parameter name
                    if (!sp.ParameterName.StartsWith("@"))
                    {
                        throw new AlertException("Parameter name missing leading '@'. Parameter: " + sp.ParameterName);
                    }

                    // The comparison ignores case, so '@FLDKILLNUMBER' is skipped as well; the
                    // fldKillNumber column therefore never appears in the SET list.
                    if (string.Equals(sp.ParameterName, "@fldKillNumber", StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    lstParams.Add(sp);

                    // The column name is the parameter name with its leading '@' removed, wrapped
                    // in brackets; e.g. '@fldKillWeight' gives '[fldKillWeight] = @fldKillWeight'.
                    parts.Add("[" + sp.ParameterName.TrimStart(new char[] { '@' }) + "] = " + sp.ParameterName);
                }

                // The WHERE clause needs @fldKillNumber, which is added below from
                // lngfldKillNumber; the doc comment asks callers to include it in aspParams as
                // well, so that copy is left out of the SET list and the collection.
                spSql = "UPDATE [KILL] SET " + String.Join(", ", parts.ToArray()) + " WHERE [fldKillNumber] = @fldKillNumber";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                    {
                        // This parameter is added before the caller's; any one with the same name
                        // in aspParams was left out above.
                        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber;
                        // AddRange receives the same parameter objects the caller passed, minus
                        // any named @fldKillNumber, so each SET placeholder has a matching
                        // parameter.
                        scCommand.Parameters.AddRange(lstParams.ToArray());

                        // The count from ExecuteNonQuery is discarded, so an unknown kill number
                        // matches no row and the method still returns normally.
                        scCommand.ExecuteNonQuery();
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
        /// Deletes every Kill row with the given kill number on a connection it opens and closes
        /// itself, and returns the value ExecuteNonQuery reports for that statement.
        /// </summary>
        public static int Delete(string strConnection, long lngfldKillNumber)
        {
            int intResult;
            try
            {
                string spSql = "DELETE FROM [KILL] WHERE [fldKillNumber] = @fldKillNumber;";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                    {
                        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber;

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
        /// Runs the same delete as Delete, but on the caller's connection and within stTransaction,
        /// so the removal is part of the caller's transaction; the connection is neither opened nor
        /// closed here.
        /// </summary>
        public static async Task<int> DeleteAsync(SqlConnection scConnection, SqlTransaction stTransaction, long lngfldKillNumber)
        {
            string spSql = "DELETE FROM [KILL] WHERE [fldKillNumber] = @fldKillNumber;";

            using (SqlCommand scCommand = new SqlCommand(spSql, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber;

                return await scCommand.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Deletes by RFID rather than by kill number and reports which kill number was removed, or
        /// -1 when nothing matched.
        /// </summary>
        public static long DeleteByRFID(string strConnection, string strfldRFID)
        {
            long lngResult = -1;
            try
            {
                // OUTPUT DELETED returns one row per deleted record, so the delete and the read of
                // its kill number happen in one statement. If several rows share the RFID, all are
                // deleted but only the first returned number is kept.
                string spSql = "DELETE FROM [KILL] OUTPUT DELETED.fldKillNumber WHERE [fldRFID] = @fldRFID;";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                    {
                        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strfldRFID;

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {
                            // No row means no record had this RFID, which leaves lngResult at -1.
                            if (sdrReader.HasRows && sdrReader.Read())
                            {
                                lngResult = Converters.ConvertToLong(sdrReader["fldKillNumber"].ToString());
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
            return lngResult;
        }

		/// <summary>
		/// Changes fldKillNote to varchar(100) on a connection of its own and returns what
		/// ExecuteNonQuery reports. The statement runs without checking the column's current
		/// definition.
		/// </summary>
		public static int AlterKillNoteSize(string strConnection)
		{
			int intResult;
			try
			{
				string spSql = "ALTER TABLE [KILL] ALTER COLUMN fldKillNote varchar(100);";

				using (SqlConnection scConnection = new SqlConnection(strConnection))
				{
					scConnection.Open();
					using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
					{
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
        /// Gets the carcass weight for either the left, right or both sides
        /// </summary>
        /// <param name="strConnection">The DB connection string</param>
        /// <param name="lngKillNumber">The Kill Number for the carcass</param>
        /// <param name="strSide">Either LEFT or RIGHT to get the relative side weight or an empty strings to get the carcass total weight</param>
        public static decimal GetCarcassWeight(string strConnection, long lngKillNumber, string strSide)
        {
            string spSql;
            // Stays 0 when no row matches or strSide is not an accepted value, so a result of 0
            // does not show which of these happened.
            decimal decResult = 0;

            // All three weights are fetched in one query; strSide then picks which column is
            // converted.
            spSql = "SELECT fldKillWeight, fldKillRightSideWeight, fldKillLeftSideWeight FROM [KILL] WHERE (fldKillNumber = @KillNumber);";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                    {
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;
                        using (SqlDataReader sfReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sfReader.HasRows && sfReader.Read())
                                {
                                    // ToUpper makes the match ignore case, e.g. 'left' reads
                                    // fldKillLeftSideWeight. A null strSide throws here, and the
                                    // outer catch passes that on to the caller.
                                    switch (strSide.ToUpper())
                                    {
                                        case "":
                                            decResult = Converters.ConvertToDecimal(sfReader["fldKillWeight"].ToString());
                                            break;
                                        case "RIGHT":
                                            decResult = Converters.ConvertToDecimal(sfReader["fldKillRightSideWeight"].ToString());
                                            break;
                                        case "LEFT":
                                            decResult = Converters.ConvertToDecimal(sfReader["fldKillLeftSideWeight"].ToString());
                                            break;
                                        // Any other text, such as 'BOTH', leaves the result at 0
                                        // rather than raising an error.
                                        default:
                                            break;
                                    }
                                }
                            }
                            finally
                            {
                                // Closing in finally releases the reader even when a conversion
                                // throws, before the using block disposes it.
                                sfReader.Close();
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
            return decResult;
        }

        /// <summary>
        /// Gets the carcass weight for either the left, right or both sides
        /// </summary>
        /// <param name="scConnection">The open DB connection</param>
        /// <param name="lngKillNumber">The Kill Number for the carcass</param>
        /// <param name="strSide">Either LEFT or RIGHT to get the relative side weight or an empty strings to get the carcass total weight</param>
        public static decimal GetCarcassWeight(SqlConnection scConnection, long lngKillNumber, string strSide)
        {
            // Uses the same query and side selection as the connection-string overload, but on the
            // caller's connection, which is left open.
            string spSql;
            decimal decResult = 0;

            spSql = "SELECT fldKillWeight, fldKillRightSideWeight, fldKillLeftSideWeight FROM [KILL] WHERE (fldKillNumber = @KillNumber);";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                {
                    scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;
                    using (SqlDataReader sfReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sfReader.HasRows && sfReader.Read())
                            {
                                // Matching follows the same rules: 'right' or 'RIGHT' reads the
                                // right side, an empty string reads the total, and anything else
                                // leaves 0.
                                switch (strSide.ToUpper())
                                {
                                    case "":
                                        decResult = Converters.ConvertToDecimal(sfReader["fldKillWeight"].ToString());
                                        break;

                                    case "RIGHT":
                                        decResult = Converters.ConvertToDecimal(sfReader["fldKillRightSideWeight"].ToString());
                                        break;

                                    case "LEFT":
                                        decResult = Converters.ConvertToDecimal(sfReader["fldKillLeftSideWeight"].ToString());
                                        break;

                                    default:
                                        break;
                                }
                            }
                        }
                        finally
                        {
                            sfReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return decResult;
        }


        /// <summary>
        /// Gets the boning group grade for the carcass
        /// </summary>
        /// <param name="strConnection">The DB connection string</param>
        /// <param name="lngKillNumber">The Kill Number for the carcass</param>
        public static int GetGrade(string strConnection, long lngKillNumber)
        {
            string spSql;
            // -1 marks that no Kill row has this kill number.
            int intResult = -1;

            spSql = "SELECT [fldMSABoningGroup] FROM [KILL] WHERE [fldKillNumber] = @KillNumber;";

            try
            {
                // The caller's connection string is parsed and rebuilt with ConnectTimeout set to
                // 5000, so the change applies only to this method's connection.
                SqlConnectionStringBuilder sb_scb = new SqlConnectionStringBuilder(strConnection);
                sb_scb.ConnectTimeout = 5000;

                using (SqlConnection scConnection = new SqlConnection(sb_scb.ConnectionString))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
                    {
                        scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;
                        // The command timeout is set to the same 5000, which replaces the
                        // command's default for this one read.
                        scCommand.CommandTimeout = 5000;
                        using (SqlDataReader sfReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sfReader.HasRows && sfReader.Read())
                                {
                                    // Only the first row is read; the column value goes through
                                    // its string form before Converters.ConvertToInteger turns it
                                    // into an int.
                                    intResult = Converters.ConvertToInteger(sfReader["fldMSABoningGroup"].ToString());
                                }
                            }
                            finally
                            {
                                sfReader.Close();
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
        /// Inserts a kill record with the given kill number, using default values for the remaining columns
        /// </summary>
        /// <returns>The kill number of the inserted record</returns>
        public static async Task<long> InsertKillByID(SqlConnection scConnection, long lngfldKillNumber, string strSerialNo, decimal decWeight, string strfldGradeCode, long lngfldKillDestinationID)
        {
            // Each local below is a column value for InsertWithKeyAsync. Apart from the kill
            // number, serial number, weight, grade code and destination, each is a fixed starting
            // value for a new kill.
            string dbstrfldKillNLISNo = "";
            // The kill date is the local clock at the moment of the call, not a value from the
            // caller.
            DateTime dbdtfldKillDate = DateTime.Now;
            decimal dbdecfldKillWeight = decWeight;
            short dbshtfldKillFatScore = 0;
            // The operator code is read from the shared AppSettings.Instance operator and cast to
            // short, so each inserted kill records the app's current operator.
            short dbshtfldOperatorCode = (short)AppSettings.Instance.Operator.OperatorCode;
            bool dbblnfldKillNLISExported = false;
            // The caller's serial number is stored as the RFID, the column that
            // CheckKillNumberAsync selects and DeleteByRFID matches on.
            string dbstrfldRFID = strSerialNo;
            // The bruise fields stay empty; the caller's strfldGradeCode is passed as its own
            // argument just before them.
            string dbstrfldBruiseRight = "";
            string dbstrfldBruiseLeft = "";
            // New kills start with body number 1 while every other numeric field starts at 0.
            int dbintfldBodyNo = 1;
            short dbshtfldMSAOSS = 0;
            bool dbblnfldMSAFatDist = false;
            short dbshtfldMSAHumpHeight = 0;
            string dbstrfldMSADNABarcode = "";
            string dbstrfldMSAMeatColour = "";
            decimal dbdecfldMSAPHU = (decimal)0.0;
            decimal dbdecfldMSAAUSMB = (decimal)0.0;
            int dbintfldMSAMB = 0;
            int dbintfldKillTrim = 0;
            int dbintfldKillDentition = 0;
            // New rows get this fixed note text rather than an empty note.
            string dbstrfldKillNote = "Production Build";
            decimal dbdecfldPriceAdjust = (decimal)0.0;
            string dbstrfldMuscleScore = "";
            long dblngfldLotID = 0;
            decimal dbdecfldKillRightSideWeight = (decimal)0.0;
            decimal dbdecfldKillLeftSideWeight = (decimal)0.0;
            string dbstrfldMSABoningGroup = "";
            string dbstrfldEarTag = "";
            string dbstrfldKillNLISUploadNo = "";
            string dbstrfldKillLeftCondemedReason = "";
            string dbstrfldKillLeftCondemed = "";
            string dbstrfldKillRightCondemedReason = "";
            string dbstrfldKillRightCondemed = "";
            string dbstrfldKillTailtag = "";
            decimal dbdecfldKillTareWeight = (decimal)0.0;
            bool dbblnfldKillDataModified = false;
            short dbshtfldMSAGradeCode = 0;
            short dbshtfldMSARib = 0;
            short dbshtfldMSARibFat = 0;
            short dbshtfldMSAEMA = 0;
            short dbshtfldMSAFatColour = 0;
            decimal dbdecfldMSALoinTemp = (decimal)0.0;
            string dbstrfldMSAGrader = "";
            string dbstrfldKillSex = "";
            int dbintfldMSAChainNo = 0;
            int dbintfldMSAHidePullerDamage = 0;
            int dbintfldMSAFailMisc = 0;
            string dbstrfldMSAButtShape = "";
            int dbintfldMSAWeightClass = 0;
            int dbintfldMSAIndex = 0;
            string dbstrfldMSAFatClass = "";
            string dbstrfldKillDamageNote = "";

            // The arguments are positional and must follow the parameter order of
            // InsertWithKeyAsync. Many neighbours share a type, so swapping two would still
            // compile but write to the wrong columns. decWeight is passed twice, as the kill
            // weight and again after the destination ID, and the last two arguments are empty
            // strings.
            await InsertWithKeyAsync(scConnection, lngfldKillNumber, dbstrfldKillNLISNo, dbdtfldKillDate, dbdecfldKillWeight, dbshtfldKillFatScore, dbshtfldOperatorCode, dbblnfldKillNLISExported, dbstrfldRFID, strfldGradeCode, dbstrfldBruiseRight, dbstrfldBruiseLeft, dbintfldBodyNo, dbshtfldMSAOSS, dbblnfldMSAFatDist, dbshtfldMSAHumpHeight, dbstrfldMSADNABarcode, dbstrfldMSAMeatColour, dbdecfldMSAPHU, dbdecfldMSAAUSMB, dbintfldMSAMB, dbintfldKillTrim, dbintfldKillDentition, dbstrfldKillNote, dbdecfldPriceAdjust, dbstrfldMuscleScore, dblngfldLotID, dbdecfldKillRightSideWeight, dbdecfldKillLeftSideWeight, dbstrfldMSABoningGroup, dbstrfldEarTag, dbstrfldKillNLISUploadNo, dbstrfldKillLeftCondemedReason, dbstrfldKillLeftCondemed, dbstrfldKillRightCondemedReason, dbstrfldKillRightCondemed, dbstrfldKillTailtag, dbdecfldKillTareWeight, dbblnfldKillDataModified, dbshtfldMSAGradeCode, dbshtfldMSARib, dbshtfldMSARibFat, dbshtfldMSAEMA, dbshtfldMSAFatColour, dbdecfldMSALoinTemp, dbstrfldMSAGrader, dbstrfldKillSex, dbintfldMSAChainNo, dbintfldMSAHidePullerDamage, dbintfldMSAFailMisc, dbstrfldMSAButtShape, dbintfldMSAWeightClass, dbintfldMSAIndex, dbstrfldMSAFatClass, dbstrfldKillDamageNote, lngfldKillDestinationID, decWeight, "", "");

            // The caller's kill number is returned as given; nothing is read back from the
            // database.
            return lngfldKillNumber;
        }
    }
}
