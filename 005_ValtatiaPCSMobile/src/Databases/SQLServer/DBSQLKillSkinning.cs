/*
 * Reads and writes rows of the KillSkinning table, and looks up a species description through the
 * KILL, GRADE and SPECIE tables. Every method runs parameterised SQL on a connection the caller
 * passes in, and none of them opens or closes that connection. Insert creates a row with a new
 * Guid and the device's current time, then reads that same row back in one batch. UpdateDate,
 * RemoveKillSkinning and one GetKillSkinning overload find rows by that Guid, and the other
 * overload finds them by carcass tag. CheckKillSkinning and GetSpecie both work from the UCID
 * value: the first tests for a row on a given day, and the second matches the value against
 * KILL.fldRFID.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using ZXing.OneD;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no state; every member is static, so calls may come in any order as long as the
    /// connection passed in is open.
    /// </summary>
    public class DBSQLKillSkinning
    {
        /// <summary>
        /// Returns the row as the table stored it, read back by the trailing SELECT, rather than an
        /// echo of the arguments. The result is null if that SELECT yields no row.
        /// </summary>
        public static KillSkinning Insert(SqlConnection scConnection, string strCarcassTag, string strChillerCode, string strShooterID, string strRunNo, string strKillSkinningUCID, string strKillSkinningSpecie)
        {
            // The key is made on the device instead of by the database, so the same value can be
            // bound once and used by both the INSERT and the SELECT in the batch.
            Guid gKillSkinningID = Guid.NewGuid();
            KillSkinning killSkinning = null;

            try
            {
                // Both statements share @KillSkinningID, so the SELECT is narrowed to the row this
                // call has just inserted.
                string commandText = "INSERT INTO [KillSkinning] ([KillSkinningID],[KillSkinningDateTime],[KillSkinningCarcassTag],[KillSkinningChillerCode],[KillSkinningShooterID],[KillSkinningRunNo],[KillSkinningUCID],[KillSkinningSpecie]) VALUES (@KillSkinningID, @KillSkinningDateTime, @KillSkinningCarcassTag, @KillSkinningChillerCode, @KillSkinningShooterID, @KillSkinningRunNo,@KillSkinningUCID,@KillSkinningSpecie); SELECT * FROM [KillSkinning] WHERE [KillSkinningID] = @KillSkinningID;";

                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningID", SqlDbType.UniqueIdentifier).Value = gKillSkinningID;
                    // Stamped with the device clock, as UpdateDate also is. The LOG inserts in
                    // DBSQLLog use the server's GETDATE() instead, so the two tables' times can
                    // differ by any skew between device and server.
                    sqlCommand.Parameters.Add("@KillSkinningDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    sqlCommand.Parameters.Add("@KillSkinningCarcassTag", SqlDbType.NVarChar).Value = strCarcassTag;
                    sqlCommand.Parameters.Add("@KillSkinningChillerCode", SqlDbType.NVarChar).Value = strChillerCode;
                    sqlCommand.Parameters.Add("@KillSkinningShooterID", SqlDbType.NVarChar).Value = strShooterID;
                    sqlCommand.Parameters.Add("@KillSkinningRunNo", SqlDbType.NVarChar).Value = strRunNo;
                    sqlCommand.Parameters.Add("@KillSkinningUCID", SqlDbType.NVarChar).Value = strKillSkinningUCID;
                    sqlCommand.Parameters.Add("@KillSkinningSpecie", SqlDbType.NVarChar).Value = strKillSkinningSpecie;

                    using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
                    {
                        try
                        {
                            // The batch selects by a freshly generated Guid, so one row is
                            // expected. Only the first row is read in any case.
                            if (sqlDataReader.HasRows && sqlDataReader.Read())
                            {
                                // Each column is converted through its string form. Guid.Parse
                                // throws if the ID text is not a GUID, and Convert.ToDateTime
                                // parses the time text with the current culture, so the result
                                // keeps only the precision that text shows.
                                killSkinning = new KillSkinning
                                {
                                    KillSkinningID = Guid.Parse(sqlDataReader["KillSkinningID"].ToString()),
                                    KillSkinningDateTime = Convert.ToDateTime(sqlDataReader["KillSkinningDateTime"].ToString()),
                                    KillSkinningCarcassTag = sqlDataReader["KillSkinningCarcassTag"].ToString(),
                                    KillSkinningChillerCode = sqlDataReader["KillSkinningChillerCode"].ToString(),
                                    KillSkinningShooterID = sqlDataReader["KillSkinningShooterID"].ToString(),
                                    KillSkinningRunNo = sqlDataReader["KillSkinningRunNo"].ToString(),
                                    KillSkinningSpecie = sqlDataReader["KillSkinningSpecie"].ToString()
                                };
                            }
                        }
                        finally
                        {
                            // always call Close when done reading.
                            sqlDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Null here means the read-back produced no row.
            return killSkinning;
        }

        /// <summary>
        /// Sets an existing row's time to the device's current time. Returns the row count the
        /// UPDATE reports, so 0 means no row has that ID.
        /// </summary>
        public static int UpdateDate(SqlConnection scConnection, Guid gKillSkinningID)
        {
            int intResult = 0;            

            try
            {
                string commandText = "UPDATE [KillSkinning] SET [KillSkinningDateTime] = @KillSkinningDateTime WHERE [KillSkinningID] = @KillSkinningID;";

                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningDateTime", SqlDbType.DateTime).Value = DateTime.Now;
                    sqlCommand.Parameters.Add("@KillSkinningID", SqlDbType.UniqueIdentifier).Value = gKillSkinningID;

                    intResult = sqlCommand.ExecuteNonQuery();                   
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Finds a row by carcass tag and returns null when none matches. The query has no ORDER
        /// BY, so if several rows share a tag, the SQL does not fix which one is read first and
        /// returned.
        /// </summary>
        public static KillSkinning GetKillSkinning(SqlConnection scConnection, string strCarcassTag)
        {
            string commandText = "SELECT * FROM [KillSkinning] WHERE [KillSkinningCarcassTag] = @KillSkinningCarcassTag;";
            KillSkinning killSkinning = null;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningCarcassTag", SqlDbType.NVarChar).Value = strCarcassTag;

                    using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sqlDataReader.HasRows && sqlDataReader.Read())
                            {
                                killSkinning = new KillSkinning
                                {
                                    KillSkinningID = Guid.Parse(sqlDataReader["KillSkinningID"].ToString()),
                                    KillSkinningDateTime = Convert.ToDateTime(sqlDataReader["KillSkinningDateTime"].ToString()),
                                    KillSkinningCarcassTag = sqlDataReader["KillSkinningCarcassTag"].ToString(),
                                    KillSkinningChillerCode = sqlDataReader["KillSkinningChillerCode"].ToString(),
                                    KillSkinningShooterID = sqlDataReader["KillSkinningShooterID"].ToString(),
                                    KillSkinningRunNo = sqlDataReader["KillSkinningRunNo"].ToString(),
                                    KillSkinningSpecie = sqlDataReader["KillSkinningSpecie"].ToString()
                                };
                            }
                        }
                        finally
                        {
                            // always call Close when done reading.
                            sqlDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return killSkinning;
        }

        /// <summary>
        /// Uses the same column mapping as the tag lookup, keyed on the Guid that Insert generates,
        /// and returns null when no row has it.
        /// </summary>
        public static KillSkinning GetKillSkinning(SqlConnection scConnection, Guid gKillSkinningID)
        {
            string commandText = "SELECT * FROM [KillSkinning] WHERE [KillSkinningID] = @KillSkinningID;";
            KillSkinning killSkinning = null;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningID", SqlDbType.UniqueIdentifier).Value = gKillSkinningID;

                    using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sqlDataReader.HasRows && sqlDataReader.Read())
                            {
                                killSkinning = new KillSkinning
                                {
                                    KillSkinningID = Guid.Parse(sqlDataReader["KillSkinningID"].ToString()),
                                    KillSkinningDateTime = Convert.ToDateTime(sqlDataReader["KillSkinningDateTime"].ToString()),
                                    KillSkinningCarcassTag = sqlDataReader["KillSkinningCarcassTag"].ToString(),
                                    KillSkinningChillerCode = sqlDataReader["KillSkinningChillerCode"].ToString(),
                                    KillSkinningShooterID = sqlDataReader["KillSkinningShooterID"].ToString(),
                                    KillSkinningRunNo = sqlDataReader["KillSkinningRunNo"].ToString(),
                                    KillSkinningSpecie = sqlDataReader["KillSkinningSpecie"].ToString()
                                };
                            }
                        }
                        finally
                        {
                            // always call Close when done reading.
                            sqlDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return killSkinning;
        }

        /// <summary>
        /// Deletes by ID and returns the affected row count, which is 0 when the ID is absent.
        /// </summary>
        public static int RemoveKillSkinning(SqlConnection scConnection, Guid gKillSkinningID)
        {
            string commandText = "DELETE FROM [KillSkinning] WHERE [KillSkinningID] = @KillSkinningID;";
            int intResult = 0;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningID", SqlDbType.UniqueIdentifier).Value = gKillSkinningID;

                    intResult = sqlCommand.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Reports whether the UCID already has a row on the calendar day of dtDate. The stored
        /// time is cut to its date by CONVERT(DATE, ...) and the argument is cut by dtDate.Date, so
        /// the time of day is ignored on both sides. For example, a row stamped 14:30 matches a
        /// dtDate of 08:00 on the same day, but not one on the next day.
        /// </summary>
        public static bool CheckKillSkinning(SqlConnection scConnection, string strKillSkinningUCID, DateTime dtDate)
        {
            // TOP(1) is enough because only existence matters, not the row's contents.
            string commandText = "SELECT TOP(1) * FROM [KillSkinning] WHERE [KillSkinningUCID] = @KillSkinningUCID AND CONVERT(DATE, [KillSkinningDateTime]) = @KillSkinningDateTime;";
            bool blHasRows = false;

            try
            {
                using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                {
                    sqlCommand.Parameters.Add("@KillSkinningUCID", SqlDbType.NVarChar).Value = strKillSkinningUCID;
                    sqlCommand.Parameters.Add("@KillSkinningDateTime", SqlDbType.Date).Value = dtDate.Date;

                    using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
                    {
                        // No row is read. The answer comes from HasRows alone, and the using block
                        // disposes the reader.
                        blHasRows = sqlDataReader.HasRows;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return blHasRows;
        }

        /// <summary>
        /// Only the first value the query yields is used. Returns null when that value is null; any
        /// other value, whatever its type, is returned as its ToString text.
        /// </summary>
        public static string GetSpecie(SqlConnection scConnection, string strKillSkinningUCID)
        {
            string strSpecie = null;
            
            // The inner joins drop a KILL row whose grade code or specie code has no match. Such a
            // UCID therefore gives the same null result as a UCID with no KILL row at all.
            using (SqlCommand sqlCommand = new SqlCommand("SELECT s.[fldSpecieDescription] FROM [KILL] k INNER JOIN [GRADE] g ON g.[fldGradeCode] = k.[fldGradeCode] INNER JOIN [SPECIE] s ON s.[fldSpecieCode] = g.[fldSpecieCode] WHERE k.[fldRFID] = @KillSkinningUCID;", scConnection))
            {
                sqlCommand.Parameters.AddWithValue("@KillSkinningUCID", strKillSkinningUCID);

                object result = sqlCommand.ExecuteScalar();

                if (result != null)
                {
                    strSpecie = result.ToString();
                }
            }

            return strSpecie;
        }
    }
}
