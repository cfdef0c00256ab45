/*
 * Loads active companies from SQL Server into a DataTable and turns each row into a Company
 * object. GetCompanyTableAsync fills the table. An Ordinals instance is then built from that table
 * to find each column's position once, and the DataRow constructor reads values by those
 * positions. The ordinals must come from a table with the column names the query returns, or the
 * lookups will not match.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Company : DBSQLGeneral
    {
        public int CompanyID { get; set; }
        public string CompanyName { get; set; }
        public string CompanyCode { get; set; }
        public int CompanyPricingLevel { get; set; }

        public Company()
        {
        }

        /// <summary>
        /// Reads one row by the stored column positions. The numeric fields pass -1 as the fallback
        /// argument to the helpers, and the pricing level is read as a short and widened to int.
        /// </summary>
        public Company(DataRow drRow, Ordinals oOrds)
        {
            CompanyID = DBSQLGeneral.GetInt(drRow, oOrds.CompanyID, -1);
            CompanyName = DBSQLGeneral.GetString(drRow, oOrds.CompanyName);
            CompanyCode = DBSQLGeneral.GetString(drRow, oOrds.CompanyCode);
            CompanyPricingLevel = DBSQLGeneral.GetShort(drRow, oOrds.CompanyPricingLevel, -1);
        }

        public static async Task<DataTable> GetCompanyTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Company");

            string strStatement = "SELECT CompanyID, CompanyName, CompanyCode, CompanyPricingLevel FROM [Company] WHERE CompanyInactive = 0 ORDER BY CompanyName;";

            using (SqlCommand cmd = new SqlCommand(strStatement, cnn))
            using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
            {
                await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }

        public class Ordinals
        {
            public readonly int CompanyID;
            public readonly int CompanyName;
            public readonly int CompanyCode;
            public readonly int CompanyPricingLevel;

            public Ordinals(DataTable dtTable)
            {
                this.CompanyID = DBSQLGeneral.GetOrdinal(dtTable, "CompanyID");
                this.CompanyName = DBSQLGeneral.GetOrdinal(dtTable, "CompanyName");
                this.CompanyCode = DBSQLGeneral.GetOrdinal(dtTable, "CompanyCode");
                this.CompanyPricingLevel = DBSQLGeneral.GetOrdinal(dtTable, "CompanyPricingLevel");
            }
        }
    }
}
