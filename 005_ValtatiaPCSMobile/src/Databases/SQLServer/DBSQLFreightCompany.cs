/*
 * Maps freight company descriptions to IDs and lists descriptions from the FreightCompany table.
 * The ID lookup is get-or-create: when no row has the given description, it inserts a new active
 * company and returns the ID that the insert outputs. Each operation has a connection-string form
 * that opens a connection, calls the connection form and closes it again. The connection forms
 * expect an open connection and leave it open.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLFreightCompany
    { 
        /// <summary>
        /// A negative result means that neither the lookup nor the insert produced a usable ID.
        /// </summary>
        public static int GetFreightCompanyID(string strConnection, string strDesc)
        {
            int intFreightCompanyID = -1;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                intFreightCompanyID = GetFreightCompanyID(scConnection, strDesc);

                scConnection.Close();
            }

            return intFreightCompanyID;
        }

        public static int GetFreightCompanyID(SqlConnection scConnection, string strDesc)
        {
            int intFreightCompanyID = -1;

            // The match is on the description alone, so an inactive company with that description
            // is still found and reused.
            const string strSQL = "SELECT FreightCompanyID FROM FreightCompany WHERE (FreightCompanyDescription = @FreightCompanyDescription);";

            using (SqlCommand cmdFreightCompanies = new SqlCommand(strSQL, scConnection))
            {
                cmdFreightCompanies.Parameters.Add("@FreightCompanyDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;

                using (SqlDataReader reader = cmdFreightCompanies.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            if (reader.Read())
                            {
                                intFreightCompanyID = reader["FreightCompanyID"].ToString().ConvertToInteger();
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }

                // Any negative ID, including the -1 left when no row matched, leads to the insert.
                // It runs after the reader block has ended, so the lookup's reader is closed
                // before the same connection runs another command.
                if(intFreightCompanyID < 0)
                {
                    intFreightCompanyID = InsertFreightCompany(scConnection, strDesc);
                }
            }

            return intFreightCompanyID;
        }

        /// <summary>
        /// Inserts a company with the given description, always marked active, and reads the new
        /// FreightCompanyID back through the OUTPUT clause of the same statement. It returns -1 if
        /// no value comes back. It does not check for an existing row, so calling it directly can
        /// create duplicate descriptions.
        /// </summary>
        public static int InsertFreightCompany(SqlConnection scConnection, string strDesc)
        {
            int intFreightCompanyID = -1;

            const string strSQL = "INSERT INTO [FreightCompany]([FreightCompanyDescription],[FreightCompanyActive]) OUTPUT Inserted.FreightCompanyID VALUES (@FreightCompanyDescription,@FreightCompanyActive);";

            using (SqlCommand cmdFreightCompanies = new SqlCommand(strSQL, scConnection))
            {
                cmdFreightCompanies.Parameters.Add("@FreightCompanyDescription", System.Data.SqlDbType.NVarChar).Value = strDesc;
                cmdFreightCompanies.Parameters.Add("@FreightCompanyActive", System.Data.SqlDbType.Bit).Value = true;
                var vResult = cmdFreightCompanies.ExecuteScalar();
                if (vResult != null)
                {
                    intFreightCompanyID = vResult.ToString().ConvertToInteger();
                }
            }

            return intFreightCompanyID;
        }

        /// <summary>
        /// Returns the descriptions of companies whose active flag equals blnIsActive, in the order
        /// the server returns them. Passing false gives only the inactive companies, not all of
        /// them, and no match gives an empty list.
        /// </summary>
        public static List<string> GetFreightCompanies(SqlConnection scConnection, bool blnIsActive = true)
        {
            List<string> lstReturned = new List<string>();

            const string strSQL = "SELECT FreightCompanyDescription FROM FreightCompany WHERE (FreightCompanyActive = @FreightCompanyActive);";

            using (SqlCommand cmdFreightCompanies = new SqlCommand(strSQL, scConnection))
            {
                cmdFreightCompanies.Parameters.Add("@FreightCompanyActive", System.Data.SqlDbType.Bit).Value = blnIsActive;

                using (SqlDataReader reader = cmdFreightCompanies.ExecuteReader())
                {
                    try
                    {
                        if (reader.HasRows)
                        {
                            while (reader.Read())
                            {
                                lstReturned.Add(reader["FreightCompanyDescription"].ToString());
                            }
                        }
                    }
                    finally
                    {
                        reader.Close();
                    }
                }
            }

            return lstReturned;
        }

        /// <summary>
        /// Opens its own connection and replaces the initial empty list with the result of the
        /// connection overload.
        /// </summary>
        public static List<string> GetFreightCompanies(string strConnection, bool blnIsActive = true)
        {
            List<string> lstReturned = new List<string>();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                lstReturned = GetFreightCompanies(scConnection, blnIsActive);

                scConnection.Close();
            }

            return lstReturned;
        }
    }             
}
