/*
 * Turns a credit-reason description into its CreditReasonID in the CreditReason table, adding the
 * reason when the description is not found. The string overload opens a connection and hands it to
 * the SqlConnection overload. That overload looks up the exact description and falls back to
 * InsertCreditReason.
 */
using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLCreditReason
    {
        public static int GetCreditReasonID(string strConnection, string strDesc)
        {

            int intCreditReasonID = -1;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {

                scConnection.Open();

                intCreditReasonID = DBSQLCreditReason.GetCreditReasonID(scConnection, strDesc);

                scConnection.Close();

            }

            return intCreditReasonID;

        }

        /// <summary>
        /// -1 marks "not found". Any value below 0 after the lookup leads to an insert, so a
        /// description seen for the first time is added and its new ID is returned.
        /// </summary>
        public static int GetCreditReasonID(SqlConnection scConnection, string strDesc)
        {

            int intCreditReasonID = -1;

            using (SqlCommand scCommand = new SqlCommand("SELECT CreditReasonID FROM CreditReason WHERE (CreditReasonDescription = @CreditReasonDescription);", scConnection))
            {

                scCommand.Parameters.Add("@CreditReasonDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;

                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {

                    try
                    {

                        if (sdrReader.HasRows == true && sdrReader.Read() == true)
                            intCreditReasonID = Converters.ConvertToInteger(sdrReader["CreditReasonID"].ToString());

                    }
                    finally
                    {

                        sdrReader.Close();

                    }

                }

                if (intCreditReasonID < 0)
                    intCreditReasonID = DBSQLCreditReason.InsertCreditReason(scConnection, strDesc);

            }

            return intCreditReasonID;

        }

        /// <summary>
        /// Inserts an active reason (CreditReasonActive true) with a null notification email and a
        /// null notification flag. The new identity is read back as a scalar from the OUTPUT
        /// Inserted.CreditReasonID clause, in the same statement as the insert. If no value comes
        /// back, -1 is returned.
        /// </summary>
        public static int InsertCreditReason(SqlConnection scConnection, string strDesc)
        {

            int intCreditReasonID = -1;

            using (SqlCommand scCommand = new SqlCommand("INSERT INTO [CreditReason] ([CreditReasonDescription],[CreditReasonActive],[CreditReasonNotificationEmail],[CreditReasonNotificationActive]) OUTPUT Inserted.CreditReasonID VALUES(@CreditReasonDescription,@CreditReasonActive,@CreditReasonNotificationEmail,@CreditReasonNotificationActive);", scConnection))
            {

                scCommand.Parameters.Add("@CreditReasonDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;
                scCommand.Parameters.Add("@CreditReasonActive", System.Data.SqlDbType.Bit).Value = true;
                scCommand.Parameters.Add("@CreditReasonNotificationEmail", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                scCommand.Parameters.Add("@CreditReasonNotificationActive", System.Data.SqlDbType.Bit).Value = System.DBNull.Value;

                object objCreditReasonID = scCommand.ExecuteScalar();

                if (objCreditReasonID != null)
                    intCreditReasonID = Converters.ConvertToInteger(objCreditReasonID.ToString());

            }

            return intCreditReasonID;

        }

    }
}
