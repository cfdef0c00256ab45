/*
 * Loads active packages from the [PACKAGE] table into a DataTable and maps each row to a Package,
 * whose [PrimaryKey] attribute lets it serve as a local SQLite record keyed by package code.
 * GetDataTable uses the caller's connection as given. An Ordinals built from the filled table
 * locates the three mapped columns once, and the row constructor reads through them.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Represents a Package which can be assigned to a product
    /// </summary>
    public class Package : DBSQLGeneral
    {
        [PrimaryKey]
        public string fldPackageCode { get; set; }
        public string fldPackageDescription { get; set; }
        public bool fldPackageActive { get; set; }

        public Package(){}

        public Package(DataRow drRow, Ordinals oOrds)
        {
            fldPackageCode = GetString(drRow, oOrds.fldPackageCode);
            fldPackageDescription = GetString(drRow, oOrds.fldPackageDescription);
            fldPackageActive = GetBoolean(drRow, oOrds.fldPackageActive, false);
        }

        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            // SELECT * brings back every column of [PACKAGE]; only the three named in Ordinals are
            // read, so extra columns are ignored, but renaming one of those three breaks the
            // lookup. Rows are limited to active packages.
            String strSql = "SELECT * FROM [PACKAGE] WHERE [fldPackageActive] = 1;";
            DataTable dtTable = new DataTable("Package");

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                {
                    await sdaAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }//end method GetDataTable

        public class Ordinals
        {
            public readonly int fldPackageCode;
            public readonly int fldPackageDescription;
            public readonly int fldPackageActive;

            public Ordinals(DataTable dtTable)
            {
                fldPackageCode = GetOrdinal(dtTable, "fldPackageCode");
                fldPackageDescription = GetOrdinal(dtTable, "fldPackageDescription");
                fldPackageActive = GetOrdinal(dtTable, "fldPackageActive");
            }
        }
    }
}
