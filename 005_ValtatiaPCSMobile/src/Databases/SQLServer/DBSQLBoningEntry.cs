/*
 * Inserts one boning entry row on a connection and transaction that the caller supplies. The
 * operator code comes from the shared application settings, and the body number, weight and size
 * come from the carcass entry. Nothing here opens, commits or rolls back anything, so the caller
 * controls the connection and the transaction around this call.
 */
using System;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Class that controls the structure of the BoningEntry table
    /// </summary>
    public class DBSQLBoningEntry
    {
        /// <summary>
        /// Inserts a row into the boningentry table
        /// </summary>
        /// <param name="scConnection">The open connection</param>
        /// <param name="stTransaction">The transaction the insert belongs to</param>
        /// <param name="objCarcassEntry">The carcass entry object</param>
        public static void InsertBoningEntry(WebService.SqlConnection scConnection, WebService.SqlTransaction stTransaction, CarcassEntry objCarcassEntry)
        {
            // Each @ placeholder in this statement is filled by the parameter of the same name
            // added inside the using block, so renaming one means renaming the other.
            string strInsert = "INSERT INTO BONINGENTRY "
                                + "( "
                                    + "fldOperatorCode, fldBoningEntryBodyNumber, fldBoningEntryWeight, "
                                    + "fldBoningEntrySize "
                                + ") "
                                + " VALUES ( "
                                    + " @fldOperatorCode, @fldBoningEntryBodyNumber, @fldBoningEntryWeight, "
                                    + "@fldBoningEntrySize "
                                + ")";

            try
            {
                // command
                using (var command = new WebService.SqlCommand(strInsert, scConnection, stTransaction))
                {
                    // add the parameters
                    command.Parameters.Add(new WebService.SqlParameter("@fldOperatorCode", AppSettings.Instance.Operator.OperatorCode));
                    // The body number is sent as its string form, while weight and size are passed
                    // as their own values.
                    command.Parameters.Add(new WebService.SqlParameter("@fldBoningEntryBodyNumber", objCarcassEntry.BodyNo.ToString()));
                    command.Parameters.Add(new WebService.SqlParameter("@fldBoningEntryWeight", objCarcassEntry.Weight));
                    command.Parameters.Add(new WebService.SqlParameter("@fldBoningEntrySize", objCarcassEntry.SizeValue));

                    //execute
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Any failure from building or executing the command reaches the caller, which can
                // then decide what to do with its transaction.
                throw ex;
            }
        }
    }
}
