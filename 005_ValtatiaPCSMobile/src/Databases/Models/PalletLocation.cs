/*
 * Describes pallet storage locations and loads them from the server in two ways: as a table of
 * active locations, or as a list of locations holding stock of a given product. The table path is
 * meant for one Ordinals built from the table, with the row constructor called per row. The stock
 * path reads its rows directly and builds objects with the stock count filled in. Either path is
 * narrowed to one site when a non-blank site name is given.
 */
using System.Data.Common;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PalletLocation : DBSQLGeneral
    {
        public long PalletLocationID { get; set; }
        public string PalletLocationDescription { get; set; }
        public int InStock { get; set; }
        /// <summary>
        /// Display text: with description "A1" and site "North" it yields "A1 (North)"; with a
        /// null, empty or whitespace site it yields just "A1".
        /// </summary>
        public string FullPalletDescription
        {
            get
            {
                if(string.IsNullOrWhiteSpace(this.PalletLocationSite))
                {
                    return this.PalletLocationDescription;
                }

                return this.PalletLocationDescription + " (" + this.PalletLocationSite + ")";
            }
        }
        /// <summary>
        /// These default to empty strings so objects not built from a row still give "" rather than
        /// null.
        /// </summary>
        public string PalletLocationLabel { get; set; } = "";
        public string PalletLocationSite { get; set; } = "";

        public PalletLocation()
        {

        }
        /// <summary>
        /// Fills ID, description, label and site but not InStock, which stays 0 here;
        /// GetPalletLocationInStockAsync is what sets InStock.
        /// </summary>
        public PalletLocation(DataRow drRow, Ordinals oOrds)
        {
            this.PalletLocationID = GetLong(drRow, oOrds.PalletLocationID);
            this.PalletLocationDescription = GetString(drRow, oOrds.PalletLocationDescription);
            this.PalletLocationLabel = GetString(drRow, oOrds.PalletLocationLabel);
            this.PalletLocationSite = GetString(drRow, oOrds.PalletLocationSite);
        }
        public class Ordinals
        {
            public readonly int PalletLocationID;
            public readonly int PalletLocationDescription;
            public readonly int PalletLocationLabel;
            public readonly int PalletLocationSite;

            public Ordinals(System.Data.DataTable dtTable)
            {
                // The database columns carry the fld prefix and the fields do not; the aliases
                // selected by GetPalletLocationTableAsync match these names.
                PalletLocationID = GetOrdinal(dtTable, "fldPalletLocationID");
                PalletLocationDescription = GetOrdinal(dtTable, "fldPalletLocationDescription");
                PalletLocationLabel = GetOrdinal(dtTable, "fldPalletLocationLabel");
                PalletLocationSite = GetOrdinal(dtTable, "fldPalletLocationSite");
            }
        }
        public static async Task<DataTable> GetPalletLocationTableAsync(SqlConnection cnn, string strSite = "")
        {
            DataTable dtTable = new DataTable("PalletLocation");

            // ISNULL turns missing labels and sites into empty strings, so the row constructor
            // receives "" for these columns; only active locations are selected.
            string strSql = "SELECT fldPalletLocationID, fldPalletLocationDescription, ISNULL(fldPalletLocationLabel, '') AS fldPalletLocationLabel, ISNULL(fldPalletLocationSite, '') AS fldPalletLocationSite " +
                        " FROM dbo.PalletLocation WHERE fldPalletLocationActive = 1";

            // The site clause here and the @Site parameter below sit behind the same test, which
            // keeps the SQL text and its parameters in step. A blank site returns locations from
            // every site.
            if (!string.IsNullOrWhiteSpace(strSite))
            {
                strSql += " AND fldPalletLocationSite = @Site";
            }
            using (SqlCommand cmd = new SqlCommand(strSql, cnn))
            {
                if (!string.IsNullOrWhiteSpace(strSite))
                {
                    cmd.Parameters.Add("@Site", strSite);
                }

                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }
        /// <summary>
        /// Takes its SQL from the Xamarin.Forms application resources: the InStockLocationsBySite
        /// entry when a site is given, InStockLocations otherwise. It runs inside the caller's
        /// transaction. Each result row becomes a PalletLocation with ID, description and InStock
        /// set, while label and site keep their "" defaults, so FullPalletDescription shows only
        /// the description.
        /// </summary>
        public static async Task<List<PalletLocation>> GetPalletLocationInStockAsync(SqlConnection cnn, SqlTransaction stTransaction, string strProductCode, int intQty, string strSite = "")
        {
            List<PalletLocation> lstLocations = new List<PalletLocation>();
            string strSql;

            if (!string.IsNullOrWhiteSpace(strSite))
            {
                strSql = global::Xamarin.Forms.Application.Current.Resources["InStockLocationsBySite"].ToString();
            }
            else
            {
                strSql = global::Xamarin.Forms.Application.Current.Resources["InStockLocations"].ToString();
            }
            using (SqlCommand cmd = new SqlCommand(strSql, cnn, stTransaction))
            {
                cmd.Parameters.Add("@ProductCode", strProductCode);
                // @Site is added even when blank, so both resource queries receive the same three
                // parameters.
                cmd.Parameters.Add("@Site", strSite);
                cmd.Parameters.Add("@QtyNeeded", intQty);

                using (SqlDataReader reader = await cmd.ExecuteReaderAsync())
                {
                    // When there are no rows the loop is skipped and an empty list, not null, is
                    // returned.
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            long lngPalletLocationID = GetLong(reader, "fldPalletLocationID");
                            string strPalletLocationDescription = GetString(reader, "fldPalletLocationDescription");
                            int intInStock = GetInt(reader, "InStock");

                            lstLocations.Add(new PalletLocation() { PalletLocationID = lngPalletLocationID, PalletLocationDescription = strPalletLocationDescription, InStock = intInStock });
                        }
                    }
                }
            }

            return lstLocations;
        }
    }
}
