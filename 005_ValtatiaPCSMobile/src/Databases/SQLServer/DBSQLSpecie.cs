/*
 * Reads every active species (fldSpecieActive = 1) from the SPECIE table over a connection opened
 * from the given string. Each row is mapped to a Specie carrying its integer code and its
 * description. The result is an empty list when nothing matches, and any database error is
 * rethrown to the caller.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLSpecie
    {
        public static List<Specie> GetSpecies(string strConnection)
        {
            List<Specie> lstSpecies = new List<Specie>();

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    // SELECT * returns all columns, but only fldSpecieCode and
                    // fldSpecieDescription are read from each row.
                    using (SqlCommand cmd = new SqlCommand("SELECT * FROM [SPECIE] WHERE [fldSpecieActive] = 1;", cnn, null))
                    {
                        using (SqlDataReader sqlReader = cmd.ExecuteReader())
                        {
                            try
                            {
                                // With no matching rows the loop is skipped and an empty list, not
                                // null, is returned.
                                if (sqlReader.HasRows)
                                {
                                    while (sqlReader.Read())
                                    {
                                        Specie specie = new Specie
                                        {
                                            fldSpecieCode = Converters.ConvertToInteger(sqlReader["fldSpecieCode"].ToString()),
                                            fldSpecieDescription = sqlReader["fldSpecieDescription"].ToString()
                                        };
                                        // The query has no ORDER BY, so list order is whatever
                                        // order the reader returns.
                                        lstSpecies.Add(specie);
                                    }
                                }
                            }
                            finally
                            {
                                // Close data reader
                                sqlReader.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                // Any failure in connecting, reading or converting is rethrown, so callers never
                // get a partly filled list.
                throw ex;
            }
            
            return lstSpecies;
        }
    }
}
