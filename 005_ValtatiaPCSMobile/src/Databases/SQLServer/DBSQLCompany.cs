/*
 * Reads company data from the Company table for pick lists and lookups. Most queries keep only
 * companies with CompanyInactive = 0; the subgroup query and GetCompanyID do not filter on it. The
 * string overloads open and close their own connection, and the overloads that take a connection
 * use it as given. Empty results give empty lists, and GetCompanyID returns -1 when no name
 * matches.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Class that handles the structure of the Company table
    /// </summary>
    public class DBSQLCompany
    {
        /// <summary>
        /// This async table load returns four columns, including code and pricing level, for active
        /// companies sorted by name. It has no try/catch, so errors surface through the task.
        /// </summary>
        public static async Task<DataTable> GetCompanyTableAsync(WebService.SqlConnection cnn)
        {
            var Table = new DataTable("Company");
            string strSelect = @"SELECT CompanyID, CompanyName, CompanyCode, CompanyPricingLevel " +
                               "FROM [Company] WHERE CompanyInactive = 0 ORDER BY CompanyName;";

            using (var cmd = new WebService.SqlCommand(strSelect, cnn))
            using (var daAdapter = new SqlDataTableReader(cmd))
            {
                // The empty Company table created above is replaced by the table that
                // GetDataTableAsync returns.
                Table = await daAdapter.GetDataTableAsync();
            }

            return Table;
        }
        /// <summary>
        /// Retrieves a list of all companies in the current database in alphabetical order
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        public static List<Models.Company> GetCompanies(string strConnection)
        {
            // Only ID and name are selected and mapped here, unlike the table version above, which
            // also reads code and pricing level.
            List<Models.Company> lstCompany = new List<Models.Company>();
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    string strSql = "SELECT CompanyID, CompanyName FROM [Company] " +
                                    "WHERE CompanyInactive = 0 ORDER BY CompanyName;";

                    using (var cmd = new WebService.SqlCommand(strSql, cnn))
                    {
                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                // With no active companies, the loop is skipped and the empty list
                                // is returned.
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        var objCompany = new Models.Company
                                        {
                                            CompanyID = Converters.ConvertToInteger(dr["CompanyID"].ToString()),
                                            CompanyName = dr["CompanyName"].ToString(),
                                        };

                                        lstCompany.Add(objCompany);
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lstCompany;
        }
        /// <summary>
        /// Retrieves a list of all companies in the current database in alphabetical order
        /// </summary>
        /// <param name="scConnection">The open connection</param>
        public static List<Models.Company> GetCompanies(WebService.SqlConnection scConnection)
        {
            // This runs the same query and mapping as the string overload, but on the caller's
            // connection, which stays open afterwards.
            List<Models.Company> lstCompany = new List<Models.Company>();
            try
            {
                string strSql = "SELECT CompanyID, CompanyName FROM [Company] " +
                                "WHERE CompanyInactive = 0 ORDER BY CompanyName;";

                using (var cmd = new WebService.SqlCommand(strSql, scConnection))
                {
                    using (var dr = cmd.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows)
                            {
                                while (dr.Read())
                                {
                                    var objCompany = new Models.Company
                                    {
                                        CompanyID = Converters.ConvertToInteger(dr["CompanyID"].ToString()),
                                        CompanyName = dr["CompanyName"].ToString(),
                                    };

                                    lstCompany.Add(objCompany);
                                }
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return lstCompany;
        }
        ///<summary>
        /// Retrieves a list of active company names
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        public static List<string> GetCompanyNames(string strConnection)
        {
            // Returns names only, in the same alphabetical order. If two active companies share a
            // name, both entries are kept.
            List<string> lstCompany = new List<string>();
            
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    string strSql = "SELECT CompanyName FROM [Company] " +
                                    "WHERE CompanyInactive = 0 ORDER BY CompanyName;";

                    using (var cmd = new WebService.SqlCommand(strSql, cnn))
                    {
                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        lstCompany.Add(dr["CompanyName"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstCompany;
        }
        ///<summary>
        /// Retrieves a list of truck run numbers from companies
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        public static List<int> GetCompanyTruckRunNumbers(string strConnection)
        {
            var lstTruckRun = new List<int>();
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    // GROUP BY returns each run number once, in ascending order. For example,
                    // active companies on runs 3, 1 and 3 give [1, 3].
                    string strSql = "SELECT CompanyTruckRunNo FROM [Company] WHERE (CompanyInactive = 0) " +
                                    "GROUP BY CompanyTruckRunNo " +
                                    "ORDER BY CompanyTruckRunNo";

                    using (var cmd = new WebService.SqlCommand(strSql, cnn))
                    {
                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        // Each run number is read as text and converted back to an
                                        // integer through Converters.
                                        lstTruckRun.Add(Converters.ConvertToInteger(dr["CompanyTruckRunNo"].ToString()));
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstTruckRun;
        }
        ///<summary>
        /// Retrieves a list of company subgroups from company
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        /// <param name="strSubGroupText">The subGroup text</param>
        public static List<string> GetCompanySubGroups(string strConnection, string strSubGroupText)
        {
            // Holds the distinct non-null values of the chosen custom text column.
            List<string> lstCompany = new List<string>();

            // the suffix becomes part of a column name, so only letters and digits are accepted
            if (!string.IsNullOrEmpty(strSubGroupText) && !strSubGroupText.All(char.IsLetterOrDigit))
            {
                // A rejected suffix returns the empty list without touching the database. A null
                // or empty suffix passes the check and queries the base CompanyCustomText column.
                return lstCompany;
            }

            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    // A column name cannot be passed as a parameter, so the suffix is joined into
                    // it; the letter-and-digit check above decides what can appear here. For
                    // example, the suffix "2" reads CompanyCustomText2. GROUP BY with HAVING ...
                    // IS NOT NULL gives each non-null value once, sorted, and includes inactive
                    // companies.
                    string strSql = "SELECT CompanyCustomText" + strSubGroupText + " FROM Company " +
                                    "GROUP BY CompanyCustomText" + strSubGroupText + " HAVING (CompanyCustomText" + strSubGroupText + " IS NOT NULL) " +
                                    "ORDER BY CompanyCustomText" + strSubGroupText + ";";

                    using (var cmd = new WebService.SqlCommand(strSql, cnn))
                    {
                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    while (dr.Read())
                                    {
                                        // The reader column name is rebuilt with the same suffix,
                                        // so it must match the name in the SELECT.
                                        lstCompany.Add(dr["CompanyCustomText" + strSubGroupText].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstCompany;
        }
        /// <summary>
        /// Retrieves the CompanyID from the customer name
        /// </summary>
        /// <param name="strConnection">The connection string</param>
        /// <param name="strCustomer">The customer name</param>
        public static int GetCompanyID(string strConnection, string strCustomer)
        {
            // -1 is the result when no row has this exact CompanyName, as the database's
            // comparison rules decide.
            int iCompanyID = -1;
            try
            {
                using (var cnn = new WebService.SqlConnection(strConnection))
                {
                    cnn.Open();

                    string strSql = "SELECT CompanyID FROM Company WHERE CompanyName = @CompanyName;";

                    using (var cmd = new WebService.SqlCommand(strSql, cnn))
                    {
                        // The name is passed as a parameter, so any text, including quotes, is
                        // compared as a value.
                        cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = strCustomer;

                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (dr.HasRows)
                                {
                                    // Only the first row is read. If several companies share the
                                    // name, which ID comes back is not fixed, because the query
                                    // has no ORDER BY.
                                    if (dr.Read())
                                    {
                                        iCompanyID = Converters.ConvertToInteger(dr["CompanyID"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                // Connection, query and conversion failures all propagate to the caller, and the
                // -1 sentinel is not returned in that case.
                throw ex;
            }
            return iCompanyID;
        }
    }
}
