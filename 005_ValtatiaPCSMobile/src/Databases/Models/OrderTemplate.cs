/*
 * Maps rows of the [OrderTemplate] table, each with its supplier's name, into objects that can
 * also be stored locally through SQLite. GetOrderTemplateTableAsync fills a DataTable on the
 * caller's connection, which it neither opens nor closes. An Ordinals built from that table
 * resolves every column's position once, and the row constructor then reads each field by those
 * positions. Column names in the query, the Ordinals lookups and the properties must stay in step,
 * or a field is read from the wrong place or not found.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using SQLite;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class OrderTemplate : DBSQLGeneral
    {
        /// <summary>
        /// SQLite attribute making the template ID the key of the local table, so each ID may
        /// appear only once there.
        /// </summary>
        [PrimaryKey]
        public Guid OrderTemplateID { get; set; }
        public string OrderTemplateSupplierCode { get; set; }
        public string OrderTemplateProductCode { get; set; }
        public decimal OrderTemplateQtyWgt { get; set; }
        public string OrderTemplateItemType { get; set; }
        public bool OrderTemplateItemWeightBase { get; set; }
        public int OrderTemplateDisplayOrder { get; set; }
        public string OrderTemplateName { get; set; }
        public decimal OrderTemplateUnitPrice { get; set; }
        public decimal OrderTemplateEstUnit { get; set; }
        public string OrderTemplateNote { get; set; }
        public string OrderTemplateSupplierName { get; set; }

        public OrderTemplate(){}

        /// <summary>
        /// Reads each property by its resolved position; oOrds must come from the table drRow
        /// belongs to, or the positions point at other columns.
        /// </summary>
        public OrderTemplate(DataRow drRow, Ordinals oOrds)
        {
            OrderTemplateID = GetGuid(drRow, oOrds.OrderTemplateID);
            OrderTemplateSupplierCode = GetString(drRow, oOrds.OrderTemplateSupplierCode);
            OrderTemplateProductCode = GetString(drRow, oOrds.OrderTemplateProductCode);
            OrderTemplateQtyWgt = GetDecimal(drRow, oOrds.OrderTemplateQtyWgt);
            OrderTemplateItemType = GetString(drRow, oOrds.OrderTemplateItemType);
            OrderTemplateItemWeightBase = GetBoolean(drRow, oOrds.OrderTemplateItemWeightBase, false);
            OrderTemplateDisplayOrder = GetInt(drRow, oOrds.OrderTemplateDisplayOrder, -1);
            OrderTemplateName = GetString(drRow, oOrds.OrderTemplateName);
            OrderTemplateUnitPrice = GetDecimal(drRow, oOrds.OrderTemplateUnitPrice);
            OrderTemplateEstUnit = GetDecimal(drRow, oOrds.OrderTemplateEstUnit);
            OrderTemplateNote = GetString(drRow, oOrds.OrderTemplateNote);
            OrderTemplateSupplierName = GetString(drRow, oOrds.OrderTemplateSupplierName);
        }

        /// <summary>
        /// Retrieves all order Templates from the PCS Database
        /// </summary>
        public static async Task<DataTable> GetOrderTemplateTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("OrderTemplate");
            // The LEFT JOIN keeps templates whose supplier code has no [Supplier] row, and ISNULL
            // then gives them an empty supplier name rather than NULL. The alias
            // OrderTemplateSupplierName is the name Ordinals looks up.
            String cmdText = "SELECT [OrderTemplateID],[OrderTemplateSupplierCode],[OrderTemplateProductCode],[OrderTemplateQtyWgt],[OrderTemplateItemType],[OrderTemplateItemWeightBase],[OrderTemplateDisplayOrder],[OrderTemplateName],[OrderTemplateUnitPrice],[OrderTemplateEstUnit],[OrderTemplateNote], ISNULL([fldSupplierName], '') AS [OrderTemplateSupplierName] FROM [OrderTemplate] LEFT JOIN [Supplier] ON [fldSupplierCode] = [OrderTemplateSupplierCode];";
            using (SqlCommand cmd = new SqlCommand(cmdText, cnn))
            {
                // This query sets its own timeout, while the other loaders in this folder keep the
                // command's default.
                cmd.CommandTimeout = 60;

                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            return dtTable;
        }


        /// <summary>
        /// Caches column positions so that reading many rows doesn't repeat a lookup by name for
        /// every field; build it once per filled table and reuse it for all of that table's rows.
        /// </summary>
        public class Ordinals
        {
            public readonly int OrderTemplateID;
            public readonly int OrderTemplateSupplierCode;
            public readonly int OrderTemplateProductCode;
            public readonly int OrderTemplateQtyWgt;
            public readonly int OrderTemplateItemType;
            public readonly int OrderTemplateItemWeightBase;
            public readonly int OrderTemplateDisplayOrder;
            public readonly int OrderTemplateName;
            public readonly int OrderTemplateUnitPrice;
            public readonly int OrderTemplateEstUnit;
            public readonly int OrderTemplateNote;
            public readonly int OrderTemplateSupplierName;

            /// <summary>
            /// Each lookup uses the exact column name or alias from GetOrderTemplateTableAsync;
            /// renaming either side alone breaks the mapping.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                OrderTemplateID = GetOrdinal(dtTable, "OrderTemplateID");
                OrderTemplateSupplierCode = GetOrdinal(dtTable, "OrderTemplateSupplierCode");
                OrderTemplateProductCode = GetOrdinal(dtTable, "OrderTemplateProductCode");
                OrderTemplateQtyWgt = GetOrdinal(dtTable, "OrderTemplateQtyWgt");
                OrderTemplateItemType = GetOrdinal(dtTable, "OrderTemplateItemType");
                OrderTemplateItemWeightBase = GetOrdinal(dtTable, "OrderTemplateItemWeightBase");
                OrderTemplateDisplayOrder = GetOrdinal(dtTable, "OrderTemplateDisplayOrder");
                OrderTemplateName = GetOrdinal(dtTable, "OrderTemplateName");
                OrderTemplateUnitPrice = GetOrdinal(dtTable, "OrderTemplateUnitPrice");
                OrderTemplateEstUnit = GetOrdinal(dtTable, "OrderTemplateEstUnit");
                OrderTemplateNote = GetOrdinal(dtTable, "OrderTemplateNote");
                OrderTemplateSupplierName = GetOrdinal(dtTable, "OrderTemplateSupplierName");
            }
        }//end class Ordinals
    }//end class OrderTemplate
}
