/*
 * Reads active rows from the Size table, either as raw DataTables or as lists of PCSSize objects.
 * The GetSizeTable overloads mirror the product type loaders: one owns its connection, one uses a
 * caller's connection through SqlDataAdapter, and the async one uses SqlDataTableReader. GetSizes
 * maps every active size. GetCarcassSizes and its async twin keep only sizes whose fldSizeValue is
 * at or above a limit. All three list methods open and close their own connection from a
 * connection string.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLSize
    {
        /// <summary>
        /// Fills a table named "Size" with all active sizes, including the value column, on a
        /// connection it opens and closes itself.
        /// </summary>
        public static DataTable GetSizeTable(string strConnection)
        {
            DataTable dtbl = new DataTable("Size");

            string strQry = "SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE [fldSizeActive] = 1;";


            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                    {
                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            daAdapter.Fill(dtbl);
                        }
                    }

                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }        

            return dtbl;
        }

        /// <summary>
        /// Same query on the caller's connection, which is left in whatever state it was passed in.
        /// </summary>
        public static DataTable GetSizeTable(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Size");

            string strQry = "SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE [fldSizeActive] = 1;";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strQry, cnn))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        daAdapter.Fill(dtbl);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// Async variant on the caller's connection. The returned table is the one built by
        /// SqlDataTableReader.GetDataTableAsync.
        /// </summary>
        public static async Task<DataTable> GetSizeTableAsync(SqlConnection cnn)
        {
            DataTable dtbl = new DataTable("Size");

            string strQry = "SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE [fldSizeActive] = 1;";

            using (SqlCommand cmd = new SqlCommand(strQry, cnn))
            {
                using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                {
                    dtbl = await daAdapter.GetDataTableAsync();
                }
            }

            return dtbl;
        }

        /// <summary>
        /// Returns every active size as a PCSSize. An empty table gives an empty list, not null.
        /// </summary>
        public static List<PCSSize> GetSizes(string strConnection)
        {
            List<PCSSize> lstSizes = new List<PCSSize>();

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand("SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE fldSizeActive = 1;", cnn))
                    {
                        using (SqlDataReader sdrReader = cmd.ExecuteReader())
                        {
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    // Only the ID and description are mapped here. SizeValue is
                                    // left at its default even though the query selects
                                    // fldSizeValue, so callers that need the value use
                                    // GetCarcassSizes.
                                    PCSSize psSize = new PCSSize
                                    {
                                        SizeID = Converters.ConvertToLong(sdrReader["fldSizeID"].ToString()),
                                        SizeDescription = sdrReader["fldSizeDescription"].ToString()
                                    };

                                    lstSizes.Add(psSize);
                                }
                            }

                            sdrReader.Close();
                        }
                    }

                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstSizes;
        }

        /// <summary>
        /// Returns active sizes at or above decSizeLimit, with the value mapped as well. For
        /// example, a limit of 10 keeps sizes valued 10 and 12 and drops one valued 8.
        /// </summary>
        public static List<PCSSize> GetCarcassSizes(string strConnection, decimal decSizeLimit)
        {
            List<PCSSize> lstSizes = new List<PCSSize>();

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand("SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE fldSizeActive = 1 AND [fldSizeValue] >= @fldSizeValue;", cnn))
                    {
                        // The limit is bound as a decimal parameter, so the >= comparison is done
                        // by the database.
                        cmd.Parameters.Add("@fldSizeValue", SqlDbType.Decimal).Value = decSizeLimit;

                        using (SqlDataReader sdrReader = cmd.ExecuteReader())
                        {
                            if (sdrReader.HasRows)
                            {
                                while (sdrReader.Read())
                                {
                                    PCSSize objSizes = new PCSSize
                                    {
                                        SizeID = Converters.ConvertToLong(sdrReader["fldSizeID"].ToString()),
                                        SizeDescription = sdrReader["fldSizeDescription"].ToString(),
                                        SizeValue = Converters.ConvertToDecimal(sdrReader["fldSizeValue"].ToString())
                                    };

                                    lstSizes.Add(objSizes);
                                }
                            }

                            sdrReader.Close();
                        }
                    }

                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstSizes;
        }

        /// <summary>
        /// Async twin of GetCarcassSizes with the same filter and mapping. It opens its own
        /// connection with OpenAsync and reads rows with ReadAsync.
        /// </summary>
        public static async Task<List<PCSSize>> GetCarcassSizesAsync(string strConnection, decimal decSizeLimit)
        {
            List<PCSSize> lstSizes = new List<PCSSize>();

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                string strQry = "SELECT [fldSizeID], [fldSizeDescription], [fldSizeActive], [fldSizeValue] FROM [Size] WHERE fldSizeActive = 1 AND [fldSizeValue] >= @fldSizeValue;";

                using (SqlCommand scCommand = new SqlCommand(strQry, scConnection))
                {
                    scCommand.Parameters.Add("@fldSizeValue", SqlDbType.Decimal).Value = decSizeLimit;

                    using (SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        // When HasRows is false the loop is skipped, and the empty list is
                        // returned.
                        if (drReader.HasRows)
                        {
                            while (await drReader.ReadAsync())
                            {
                                PCSSize objSizes = new PCSSize
                                {
                                    SizeID = Converters.ConvertToLong(drReader["fldSizeID"].ToString()),
                                    SizeDescription = drReader["fldSizeDescription"].ToString(),
                                    SizeValue = Converters.ConvertToDecimal(drReader["fldSizeValue"].ToString())
                                };

                                lstSizes.Add(objSizes);
                            }
                        }

                        drReader.Close();
                    }
                }

                scConnection.Close();
            }

            return lstSizes;
        }
    }
}
