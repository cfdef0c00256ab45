/*
 * Loads active order locations from the [OrdersLocation] table and turns each row into an object.
 * GetOrdersLocationTableAsync fills a DataTable on a connection supplied by the caller, which it
 * neither opens nor closes. An Ordinals built from that table finds each column's position once,
 * and the row constructor reads the ID, description and active flag through those positions.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
namespace Valtatia.PCS.Mobile.Databases.Models

{
    public class OrdersLocation : DBSQLGeneral
    {
        public int OrdersLocationID { get; set; }
        public string OrdersLocationDescription { get; set; }
        public bool OrdersLocationActive { get; set; }

        public OrdersLocation(){}

        public OrdersLocation(System.Data.DataRow drRow, Ordinals oOrds)
        {
            OrdersLocationID = GetInt(drRow, oOrds.OrdersLocationID, -1);
            OrdersLocationDescription = GetString(drRow, oOrds.OrdersLocationDescription);
            OrdersLocationActive = GetBoolean(drRow, oOrds.OrdersLocationActive, false);
        }

        public static async Task<DataTable> GetOrdersLocationTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("OrdersLocation");
            // Only rows with [OrdersLocationActive] = 1 come back, so objects built from this
            // table always have OrdersLocationActive true; ordering by ID keeps the list in a
            // fixed order.
            String cmdText = "SELECT [OrdersLocationID],[OrdersLocationDescription],[OrdersLocationActive] FROM [OrdersLocation] WHERE [OrdersLocationActive] = 1 ORDER BY [OrdersLocationID];";
            using (SqlCommand cmd = new SqlCommand(cmdText, cnn))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }


        public class Ordinals
        {
            public readonly int OrdersLocationID;
            public readonly int OrdersLocationDescription;
            public readonly int OrdersLocationActive;

            /// <summary>
            /// Names must match the columns selected in GetOrdersLocationTableAsync.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                OrdersLocationID = GetOrdinal(dtTable, "OrdersLocationID");
                OrdersLocationDescription = GetOrdinal(dtTable, "OrdersLocationDescription");
                OrdersLocationActive = GetOrdinal(dtTable, "OrdersLocationActive");
            }

        }//end class Ordinals
    }//end class OrdersLocation
}
