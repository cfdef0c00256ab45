/*
 * Reads stocktake locations (ID and description) into DataTables and resolves a location
 * description to its ID. The static methods share no state: each builds its own query and command.
 * The connection-string methods create, open and close their own connection, while the connection
 * overloads leave the connection's state to the caller. CheckStocktakeLocationID returns the ID
 * for a description, inserting a new row first when none matches.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Threading.Tasks;
using System.Data;
using Valtatia.PCS.Mobile.Helpers;


namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLStocktakeLocation
    {

        public static DataTable GetStocktakeLocationTable(string strConnection)
        {
            DataTable dtInventoryTable = new DataTable("StockTakeLocation");
            string strSQL = "SELECT fldStockTakeLocationID, fldStockTakeLocationDescription "
                + " FROM dbo.StockTakeLocation";

            try
            {
                // The connection exists only inside this block, so each call opens its own
                // connection and nothing is kept between calls.
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                    {
                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            daAdapter.Fill(dtInventoryTable);
                        }
                    }
                    cnn.Close();
                }

                return dtInventoryTable;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// This overload neither opens nor closes cnn, so the caller controls the connection's
        /// state before and after the query.
        /// </summary>
        public static DataTable GetStocktakeLocationTable(SqlConnection cnn)
        {
            DataTable dtInventoryTable = new DataTable("StockTakeLocation");
            string strSQL = "SELECT fldStockTakeLocationID, fldStockTakeLocationDescription "
                + " FROM dbo.StockTakeLocation";

            try
            {
                using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                {
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        daAdapter.Fill(dtInventoryTable);
                    }
                }


                return dtInventoryTable;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// There is no try/catch here, so any failure from the command or the reader reaches the
        /// awaiting caller directly.
        /// </summary>
        public static async Task<DataTable> GetStocktakeLocationTableAsync(SqlConnection cnn)
        {
            DataTable dtInventoryTable = new DataTable("StockTakeLocation");
            string strSQL = "SELECT fldStockTakeLocationID, fldStockTakeLocationDescription "
                + " FROM dbo.StockTakeLocation";

            using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
            {
                using (var daAdapter = new SqlDataTableReader(cmd))
                {
                    // The returned table is the one produced by GetDataTableAsync, which replaces
                    // the table created above.
                    dtInventoryTable = await daAdapter.GetDataTableAsync();
                }
            }


            return dtInventoryTable;
        }


        public static DataTable GetStocktakePalletLocationTable(string strConnection)
        {
            DataTable dtInventoryTable = new DataTable("StockTakeLocation");
            // The inner join keeps only stocktake locations whose description equals the
            // description of an active pallet location. A location with no matching active pallet
            // location is left out, and if two active pallet locations share a description such as
            // "A", the stocktake location "A" appears twice.
            string strSQL = "SELECT fldStockTakeLocationID, fldStockTakeLocationDescription "
                + " FROM StockTakeLocation "
                + " INNER JOIN PalletLocation On fldStockTakeLocationDescription = fldPalletLocationDescription"
                + " WHERE fldPalletLocationActive = 1";

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                    {
                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            daAdapter.Fill(dtInventoryTable);
                        }
                    }
                    cnn.Close();
                }

                return dtInventoryTable;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        public static int CheckStocktakeLocationID(string strConnection, string strDesc)
        {
            int rtnID = -1;

            try
            {
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    // Check if  exist
                    string strSQL = "IF EXISTS (SELECT * FROM [StockTakeLocation] "
                        + " WHERE fldStockTakeLocationDescription = @StocktakeDescription) " 
                        + " BEGIN SELECT fldStockTakeLocationID FROM StockTakeLocation WHERE fldStockTakeLocationDescription = @StocktakeDescription; " 
                        + " END ELSE BEGIN INSERT INTO [StockTakeLocation] "
                        + " ([fldStockTakeLocationDescription]) " 
                        + " VALUES (@StocktakeDescription); SELECT SCOPE_IDENTITY(); END;";

                    using (SqlCommand cmd = new SqlCommand(strSQL, cnn))
                    {
                        // Passing the description as a parameter keeps it out of the SQL text;
                        // both @StocktakeDescription references use this one value.
                        cmd.Parameters.Add("@StocktakeDescription", SqlDbType.NVarChar).Value = strDesc;

                        // The scalar is turned into a string and then into an integer, so the -1
                        // set above is replaced by whatever ConvertToInteger returns.
                        rtnID = Converters.ConvertToInteger(cmd.ExecuteScalar().ToString());
                    }

                    cnn.Close();
                }


                return rtnID;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }

}
