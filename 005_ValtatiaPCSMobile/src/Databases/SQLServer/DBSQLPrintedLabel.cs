/*
 * Looks up one PrintedLabel row by its serial and maps its columns into a PrintedLabel model, or
 * returns null when no row matches. The reader is closed in a finally block even when the mapping
 * throws, and any exception is passed on to the caller.
 */
namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    using Valtatia.PCS.Mobile.Databases.Models;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using Valtatia.PCS.Mobile.Helpers;
    using System;

    public class DBSQLPrintedLabel
    {
        public static PrintedLabel GetPrintedLabel(SqlConnection scConnection, long lngSerialID)
        {
            // Because of SELECT *, the mapping below depends on column names, not column
            // positions; if the serial repeats, only the first row read is used.
            string sqlStatement = "SELECT * FROM [PrintedLabel] WHERE [PrintedLabelSerial] = @SerialID; ";
            PrintedLabel plb = null;

            try
            {
                using (SqlCommand scCommand = new SqlCommand(sqlStatement, scConnection))
                {
                    // The numeric serial is sent as its decimal string typed as NVarChar, for
                    // example 1005 as "1005".
                    scCommand.Parameters.Add("@SerialID", System.Data.SqlDbType.NVarChar).Value = lngSerialID.ToString();

                    using (SqlDataReader daReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // HasRows guards against an empty result; when no row is found, plb
                            // stays null and that null is returned.
                            if ((daReader.HasRows) && (daReader.Read()))
                            {
                                // Every column is read through ToString and then parsed, so
                                // PrintedLabelID must hold valid GUID text and PrintedLabelDate a
                                // date that parses under the current culture; otherwise Guid.Parse
                                // or Convert.ToDateTime throws, and the exception propagates after
                                // the reader is closed.
                                plb = new PrintedLabel()
                                {
                                    PrintedLabelID = Guid.Parse(daReader["PrintedLabelID"].ToString()),
                                    PrintedLabelDate = Convert.ToDateTime(daReader["PrintedLabelDate"].ToString()),
                                    PrintedLabelOperator = daReader["PrintedLabelOperator"].ToString(),
                                    PrintedLabelChiller = daReader["PrintedLabelChiller"].ToString(),
                                    PrintedLabelSex = daReader["PrintedLabelSex"].ToString(),
                                    PrintedLabelSpecie = daReader["PrintedLabelSpecie"].ToString(),
                                    PrintedLabelSerial = daReader["PrintedLabelSerial"].ToString(),
                                    PrintedLabelCopies = Converters.ConvertToInteger(daReader["PrintedLabelCopies"].ToString()),
                                    PrintedLabelState = daReader["PrintedLabelState"].ToString(),
                                    PrintedLabelChillerID = Converters.ConvertToInteger(daReader["PrintedLabelChillerID"].ToString()),
                                    PrintedLabelChillerDescription = daReader["PrintedLabelChillerDescription"].ToString()
                                };
                            }
                        }
                        finally
                        {
                            daReader.Close();
                        }
                    }
                }
            }
            catch (Exception Exc)
            {
                throw Exc;
            }

            return plb;
        }
    }
}
