/*
 * Loads the active product substitute rules from SQL Server into a DataTable named
 * ProductSubstitute. It can use a connection it opens itself from a connection string, or one the
 * caller supplies. Each row pairs a product with a substitute, both shown by their PLU codes,
 * sorted by ascending SubstituteOrder.
 */
using System;
using System.Data;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLProductSubstitute
    {
        public static DataTable GetProductSubstituteTable(string strConnection)
        {
            DataTable dt = new DataTable("ProductSubstitute");

            // Product is joined twice, as p for the product and p2 for the substitute, to get both
            // PLU codes. The inner joins drop rows whose product or substitute is missing, and the
            // WHERE clause leaves out inactive rules.
            string strCommand = "SELECT ps.ProductSubstituteID, ps.ProductID, p.ProductPLUCode AS ProductCode, ps.SubstituteOrder, ps.SubstituteID, p2.ProductPLUCode AS SubstituteCode, ps.ProductSubstituteActive, ps.Created, ps.Modified " +
                                "FROM ProductSubstitute AS ps INNER JOIN Product AS p ON p.ProductID = ps.ProductID INNER JOIN Product AS p2 ON p2.ProductID = ps.SubstituteID " +
                                "WHERE ps.ProductSubstituteActive = 1 ORDER BY ps.SubstituteOrder ASC;";

            try
            {
                //Create object to SQL
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
                    {
                        using (SqlDataAdapter sda = new SqlDataAdapter(scCommand))
                        {
                            sda.Fill(dt);
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return table of substitutes
            return dt;
        }
        /// <summary>
        /// Runs the same query on the caller's connection and never opens or closes it here, so
        /// ownership stays with the caller.
        /// </summary>
        public static DataTable GetProductSubstituteTable(SqlConnection cnn)
        {
            DataTable dt = new DataTable("ProductSubstitute");

            string strCommand = "SELECT ps.ProductSubstituteID, ps.ProductID, p.ProductPLUCode AS ProductCode, ps.SubstituteOrder, ps.SubstituteID, p2.ProductPLUCode AS SubstituteCode, ps.ProductSubstituteActive, ps.Created, ps.Modified " +
                                "FROM ProductSubstitute AS ps INNER JOIN Product AS p ON p.ProductID = ps.ProductID INNER JOIN Product AS p2 ON p2.ProductID = ps.SubstituteID " +
                                "WHERE ps.ProductSubstituteActive = 1 ORDER BY ps.SubstituteOrder ASC;";

            try
            {
                using (SqlCommand scCommand = new SqlCommand(strCommand, cnn))
                {
                    using (SqlDataAdapter sda = new SqlDataAdapter(scCommand))
                    {
                        sda.Fill(dt);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are thrown again to the caller, so no partly filled table is returned.
                throw ex;
            }

            // The rows come back in SubstituteOrder order, lowest first, as the query sorts them.
            return dt;
        }
    }
}
