/*
 * Describes a transaction PC record and loads the active ones. GetTransactionPCsAsync fills a
 * DataTable with every column of the [TransactionPC] rows whose fldTransactionPCActive is 1. A
 * caller then builds one Ordinals from that table and passes it with each row to the row
 * constructor, so column positions are found once per table rather than once per row.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class TransactionPC : DBSQLGeneral
    {
        public string fldTransactionPC { get; set; }
        public string fldTransactionPCName { get; set; }
        public bool fldTransactionPCActive { get; set; }
        public bool fldTransactionPCIsRequestPC { get; set; }
        public bool TransactionPCOrderPickingAdjustLevel { get; set; }
        public bool TransactionPCOverideLock { get; set; }
        public bool TransactionPCEnableOnSplitScreen { get; set; }
        /// <summary>
        /// The empty-string start value holds only for objects made with the parameterless
        /// constructor; the row constructor replaces it with whatever GetString returns for that
        /// column.
        /// </summary>
        public string fldTransactionPCDefaultSite { get; set; } = "";

        public TransactionPC()
        {
        }

        /// <summary>
        /// Column positions come from an Ordinals built on the same table the row belongs to; an
        /// Ordinals built from another table's layout would read the wrong columns. GetBoolean gets
        /// true as its third argument for every flag except TransactionPCOverideLock, which gets
        /// false.
        /// </summary>
        public TransactionPC(DataRow drRow, Ordinals oOrds)
        {
            fldTransactionPC = GetString(drRow, oOrds.fldTransactionPC);
            fldTransactionPCName = GetString(drRow, oOrds.fldTransactionPCName);
            fldTransactionPCActive = GetBoolean(drRow, oOrds.fldTransactionPCActive, true);
            fldTransactionPCIsRequestPC = GetBoolean(drRow, oOrds.fldTransactionPCIsRequestPC, true);
            TransactionPCOrderPickingAdjustLevel = GetBoolean(drRow, oOrds.TransactionPCOrderPickingAdjustLevel, true);
            TransactionPCOverideLock = GetBoolean(drRow, oOrds.TransactionPCOverideLock, false);
            TransactionPCEnableOnSplitScreen = GetBoolean(drRow, oOrds.TransactionPCEnableOnSplitScreen, true);
            fldTransactionPCDefaultSite = GetString(drRow, oOrds.fldTransactionPCDefaultSite);
        }

        public static async Task<DataTable> GetTransactionPCsAsync(SqlConnection scConnection)
        {
            // SELECT * makes the column set follow the server table, which is why Ordinals finds
            // columns by name instead of assuming their order.
            string strQuery = "SELECT * FROM [TransactionPC] WHERE fldTransactionPCActive = 1;";
            DataTable dtTable = new DataTable();
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(scCommand))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }
            return dtTable;
        }

        /// <summary>
        /// Readonly positions found by name among a table's columns, built once and reused for
        /// every row of that table.
        /// </summary>
        public class Ordinals
        {
            public readonly int fldTransactionPC;
            public readonly int fldTransactionPCName;
            public readonly int fldTransactionPCActive;
            public readonly int fldTransactionPCIsRequestPC;
            public readonly int TransactionPCOrderPickingAdjustLevel;
            public readonly int TransactionPCOverideLock;
            public readonly int TransactionPCEnableOnSplitScreen;
            public readonly int fldTransactionPCDefaultSite;

            public Ordinals(DataTable dtTable)
            {
                fldTransactionPC = GetOrdinal(dtTable, "fldTransactionPC");
                fldTransactionPCName = GetOrdinal(dtTable, "fldTransactionPCName");
                fldTransactionPCActive = GetOrdinal(dtTable, "fldTransactionPCActive");
                fldTransactionPCIsRequestPC = GetOrdinal(dtTable, "fldTransactionPCIsRequestPC");
                TransactionPCOrderPickingAdjustLevel = GetOrdinal(dtTable, "TransactionPCOrderPickingAdjustLevel");
                TransactionPCOverideLock = GetOrdinal(dtTable, "TransactionPCOverideLock");
                TransactionPCEnableOnSplitScreen = GetOrdinal(dtTable, "TransactionPCEnableOnSplitScreen");
                fldTransactionPCDefaultSite = GetOrdinal(dtTable, "fldTransactionPCDefaultSite");
            }
        }
    }
}
