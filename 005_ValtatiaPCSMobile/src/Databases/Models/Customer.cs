/*
 * Fetches every customer's ID and name from SQL Server into a DataTable and builds Customer
 * objects from its rows. An Ordinals instance finds the two column positions once per table, and
 * the DataRow constructor reads by those positions.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Customer : DBSQLGeneral
    {
        #region Class Properties

        public long CustomerID { get; set; }

        public string CustomerName { get; set; }

        #endregion

        #region Constructors

        public Customer()
        {
        }

        public Customer(DataRow drRow, Ordinals oOrds)
        {
            // The ID column is read as a long, matching the long CustomerID type also used by
            // Delivery.
            this.CustomerID = GetLong(drRow, oOrds.fldCustomerID);
            this.CustomerName = GetString(drRow, oOrds.fldCustomerName);
        }

        #endregion

        public static async Task<DataTable> GetCustomerTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Customer");

            // There is no filter or ordering, so all rows of CUSTOMER are returned.
            string strStatement = "SELECT [fldCustomerID], [fldCustomerName] FROM [CUSTOMER]";

            using (SqlCommand cmd = new SqlCommand(strStatement, cnn))
            using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
            {
                await daAdapter.FillAsync(dtTable);
            }

            return dtTable;
        }

        public class Ordinals
        {
            public readonly int fldCustomerID;

            public readonly int fldCustomerName;

            public Ordinals(DataTable dtTable)
            {
                this.fldCustomerID = DBSQLGeneral.GetOrdinal(dtTable, "fldCustomerID");
                this.fldCustomerName = DBSQLGeneral.GetOrdinal(dtTable, "fldCustomerName");
            }
        }
    }
}
