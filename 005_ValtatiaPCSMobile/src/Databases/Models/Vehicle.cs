/*
 * Describes a vehicle and loads the vehicles not marked inactive from [Vehicle] into a DataTable
 * named Vehicle. Callers build one Ordinals from that table and pass it with each row to the row
 * constructor. Every column the query selects has a matching property and a matching position in
 * Ordinals.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Vehicle : DBSQLGeneral
    {
        public int VehicleID { get; set; }
        public string CarPlate { get; set; }
        public string VehicleModel { get; set; }
        public string VehicleNote { get; set; }
        public bool VehicleInactive { get; set; }
        public int VehicleCapacity { get; set; }
        public bool Modified { get; set; }

        public Vehicle()
        {
        }

        /// <summary>
        /// Reads by the positions in oOrds, which must come from the table this row belongs to;
        /// integer columns go through GetInt and flags through GetBoolean.
        /// </summary>
        public Vehicle(DataRow drRow, Ordinals oOrds)
        {
            VehicleID = GetInt(drRow, oOrds.VehicleID, -1);
            CarPlate = GetString(drRow, oOrds.CarPlate);
            VehicleModel = GetString(drRow, oOrds.VehicleModel);
            VehicleNote = GetString(drRow, oOrds.VehicleNote);
            VehicleInactive = GetBoolean(drRow, oOrds.VehicleInactive, false);
            VehicleCapacity = GetInt(drRow, oOrds.VehicleCapacity, -1);
            Modified = GetBoolean(drRow, oOrds.Modified, false);
        }
        public static async Task<DataTable> GetVehicleTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Vehicle");
            // Filters on [VehicleInactive] = 0, so every object built from this table has
            // VehicleInactive false; the seven columns selected are exactly the ones Ordinals
            // looks up.
            string strQuery = "SELECT [VehicleID],[CarPlate],[VehicleModel],[VehicleNote],[VehicleInactive],[VehicleCapacity],[Modified] " +
                "FROM [Vehicle] WHERE [VehicleInactive] = 0;";
            using (SqlCommand cmd = new SqlCommand(strQuery, cnn))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }
            return dtTable;
        }

        /// <summary>
        /// Column positions found once by name among the table's columns and reused for each row.
        /// </summary>
        public class Ordinals
        {
            public readonly int VehicleID;
            public readonly int CarPlate;
            public readonly int VehicleModel;
            public readonly int VehicleNote;
            public readonly int VehicleInactive;
            public readonly int VehicleCapacity;
            public readonly int Modified;

            public Ordinals(DataTable dtTable)
            {
                VehicleID = GetOrdinal(dtTable, "VehicleID");
                CarPlate = GetOrdinal(dtTable, "CarPlate");
                VehicleModel = GetOrdinal(dtTable, "VehicleModel");
                VehicleNote = GetOrdinal(dtTable, "VehicleNote");
                VehicleInactive = GetOrdinal(dtTable, "VehicleInactive");
                VehicleCapacity = GetOrdinal(dtTable, "VehicleCapacity");
                Modified = GetOrdinal(dtTable, "Modified");
            }
        }
    }
}
