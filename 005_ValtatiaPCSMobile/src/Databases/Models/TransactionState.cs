/*
 * Describes a transaction state and loads the active ones into a DataTable named TRANSACTIONSTATE.
 * Three constructors read the same three columns. Two of them read by name, one from a data reader
 * and one from a DataRow. The third reads a DataRow by positions taken from Ordinals, which suits
 * loops over many rows of one table.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class TransactionState : DBSQLGeneral
    {
        public long fldTransactionStateID { get; set; }
        public string fldTransactionStateDescription { get; set; }
        public bool fldTransactionStateActive { get; set; }

        public TransactionState()
        {
        }

        public TransactionState(SqlDataReader sdrReader)
        {
            fldTransactionStateID = GetLong(sdrReader, "fldTransactionStateID");
            fldTransactionStateDescription = GetString(sdrReader, "fldTransactionStateDescription");
            fldTransactionStateActive = GetBoolean(sdrReader, "fldTransactionStateActive");
        }

        public TransactionState(DataRow drRow)
        {
            fldTransactionStateID = GetLong(drRow, "fldTransactionStateID");
            fldTransactionStateDescription = GetString(drRow, "fldTransactionStateDescription");
            fldTransactionStateActive = GetBoolean(drRow, "fldTransactionStateActive");
        }

        /// <summary>
        /// Unlike the by-name constructors, this one passes false as a third argument to GetBoolean
        /// for the active flag.
        /// </summary>
        public TransactionState(DataRow drRow, Ordinals oOrds)
        {
            fldTransactionStateID = GetLong(drRow, oOrds.fldTransactionStateID);
            fldTransactionStateDescription = GetString(drRow, oOrds.fldTransactionStateDescription);
            fldTransactionStateActive = GetBoolean(drRow, oOrds.fldTransactionStateActive, false);
        }

        public static async Task<DataTable> GetDataTable(SqlConnection scConnection)
        {
            DataTable dtTable = new DataTable("TRANSACTIONSTATE");
            // Only rows with [fldTransactionStateActive] = 1 are fetched, so every state built
            // from this table has that flag set. The columns are named explicitly and match the
            // names Ordinals looks up.
            string strQuery = "SELECT [fldTransactionStateID], [fldTransactionStateDescription], [fldTransactionStateActive] " +
                "FROM [TRANSACTIONSTATE] WHERE [fldTransactionStateActive] = 1;";
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scCommand))
                {
                    await sdaAdapter.FillAsync(dtTable);
                }
            }
            return dtTable;
        }

        /// <summary>
        /// Positions found once per table by column name; keep these names in step with the query
        /// above.
        /// </summary>
        public class Ordinals
        {
            public readonly int fldTransactionStateID;
            public readonly int fldTransactionStateDescription;
            public readonly int fldTransactionStateActive;

            public Ordinals(DataTable dtTable)
            {
                fldTransactionStateID = GetOrdinal(dtTable, "fldTransactionStateID");
                fldTransactionStateDescription = GetOrdinal(dtTable, "fldTransactionStateDescription");
                fldTransactionStateActive = GetOrdinal(dtTable, "fldTransactionStateActive");
            }
        }
    }
}
