/*
 * Reads supplier rows from the Supplier table through the mpe SQL wrapper. GetSupplierTable and
 * GetSupplierTableAsync return the code and name columns of every supplier as a DataTable. They
 * either open and close a connection themselves or run on one the caller supplies. GetShooterName
 * looks up a single supplier name by its code.
 */
using System;
using System.Threading.Tasks;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using mpe = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    class DBSQLSupplier
    {
        /// <summary>
        /// Opens its own connection from the given string, lets the adapter fill the table named
        /// "Supplier", then closes the connection. Exceptions reach the caller.
        /// </summary>
        public static DataTable GetSupplierTable(string strConnection)
        {
            DataTable dtSupplier = new DataTable("Supplier");
            string Qry = "SELECT [fldSupplierCode], [fldSupplierName] FROM [Supplier]";

            try
            {
                using (mpe.SqlConnection cnn = new mpe.SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (mpe.SqlCommand cmd = new mpe.SqlCommand(Qry, cnn))
                    {
                        using (mpe.SqlDataAdapter daAdapter = new mpe.SqlDataAdapter(cmd))
                        {
                            daAdapter.Fill(dtSupplier);
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtSupplier;
        }

        /// <summary>
        /// Uses the caller's connection as given and neither opens nor closes it, so the
        /// connection's state is left to the caller.
        /// </summary>
        public static DataTable GetSupplierTable(mpe.SqlConnection cnn)
        {
            DataTable dtSupplier = new DataTable("Supplier");
            string Qry = "SELECT [fldSupplierCode], [fldSupplierName] FROM [Supplier]";

            try
            {
                using (mpe.SqlCommand cmd = new mpe.SqlCommand(Qry, cnn))
                {
                    using (mpe.SqlDataAdapter daAdapter = new mpe.SqlDataAdapter(cmd))
                    {
                        daAdapter.Fill(dtSupplier);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return dtSupplier;
        }

        /// <summary>
        /// Reads through SqlDataTableReader instead of a data adapter and returns the table it
        /// produces in place of the one created above.
        /// </summary>
        public static async Task<DataTable> GetSupplierTableAsync(mpe.SqlConnection cnn)
        {
            DataTable dtSupplier = new DataTable("Supplier");
            string strSqlCommand = "SELECT [fldSupplierCode], [fldSupplierName] FROM [Supplier]";
            using (mpe.SqlCommand cmd = new mpe.SqlCommand(strSqlCommand, cnn))
            {
                using (var daAdapter = new SqlDataTableReader(cmd))
                {
                    dtSupplier = await daAdapter.GetDataTableAsync();
                    return dtSupplier;
                }
            }
        }

        /// <summary>
        /// Looks up the name stored for a supplier code, with the code passed in as a shooter code
        /// and bound as an NVarChar parameter.
        /// </summary>
        public static async Task<string> GetShooterName(mpe.SqlConnection scConnection, string strShooterCode)
        {
            string strShooterName = string.Empty;
            try
            {
                string strSqlCommand = "SELECT TOP(1) s.[fldSupplierName] FROM [Supplier] s WHERE s.[fldSupplierCode] = @ShooterCode;";
                using (mpe.SqlCommand scCommand = new mpe.SqlCommand(strSqlCommand, scConnection))
                {
                    scCommand.Parameters.Add("@ShooterCode", SqlDbType.NVarChar).Value = strShooterCode;
                    using (mpe.SqlDataReader drReader = await scCommand.ExecuteReaderAsync())
                    {
                        try
                        {
                            // Only the first row is read. When no supplier matches, the method
                            // returns string.Empty rather than null.
                            if (await drReader.ReadAsync())
                            {
                                if (drReader.HasRows)
                                {
                                    strShooterName = drReader["fldSupplierName"].ToString();
                                }
                            }
                        }
                        finally
                        {
                            drReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return strShooterName;
        }
    }
}
