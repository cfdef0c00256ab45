/*
 * Maps rows of the TransactionLnk table to objects and back. Each row links a From transaction ID
 * to a To transaction ID, with a creation time and a machine name. Reads go through the reader
 * constructor, which finds column positions with Ordinals. Writes go through Save or SaveAsync,
 * which choose insert or update by whether the key is still Guid.Empty, using command builders
 * inherited from DBSQLGeneral. Static members delete by key, find a link by its From serial, and
 * return a DataTable of one machine's links for one day, with product details for both ends.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class TransactionLnk : DBSQLGeneral
    {
        /// <summary>
        /// Guid.Empty marks an object not yet stored: Save and SaveAsync test this value to choose
        /// between insert and update, and Insert fills it from the value the insert command
        /// returns.
        /// </summary>
        [SqlPrimaryKeyAttribute]
        public Guid TransactionLnkID { get; set; } = Guid.Empty;
        /// <summary>
        /// Both From and To hold transaction IDs: the table query joins each to fldTransactionID of
        /// [TRANSACTION], and Find matches TransactionLnkFrom against a serial.
        /// </summary>
        public decimal TransactionLnkFrom { get; set; }
        public decimal TransactionLnkTo { get; set; }
        public DateTime TransactionLnkCreated { get; set; }
        public string TransactionLnkMachine { get; set; }

        public TransactionLnk()
        {
        }

        /// <summary>
        /// Reads the reader's current row, so the caller must already have advanced it with Read or
        /// ReadAsync; column positions are looked up by name through a new Ordinals for each object
        /// built.
        /// </summary>
        public TransactionLnk(SqlDataReader sdrReader)
        {
            Ordinals oOrds = new Ordinals(sdrReader);
            if (oOrds != null)
            {
                TransactionLnkID = GetGuid(sdrReader, oOrds.TransactionLnkID);
                TransactionLnkFrom = GetDecimal(sdrReader, oOrds.TransactionLnkFrom);
                TransactionLnkTo = GetDecimal(sdrReader, oOrds.TransactionLnkTo);
                TransactionLnkCreated = GetDateTime(sdrReader, oOrds.TransactionLnkCreated);
                TransactionLnkMachine = GetString(sdrReader, oOrds.TransactionLnkMachine);
            }
        }

        /// <summary>
        /// Returns a new object built from the first row of the select command generated for this
        /// type, or null when no row comes back; the current instance itself is left unchanged.
        /// </summary>
        public TransactionLnk Load(SqlConnection scConnection)
        {
            TransactionLnk transactionPC = null;
            using (SqlCommand scCommand = CreateSelectCommand<TransactionLnk>(scConnection))
            {
                using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                {
                    if (sdrReader.Read())
                    {
                        transactionPC = new TransactionLnk(sdrReader);
                    }
                }
            }
            return transactionPC;
        }

        /// <summary>
        /// An empty TransactionLnkID leads to Insert and any other value to Update, so an object
        /// that already has a key is updated rather than inserted again.
        /// </summary>
        public void Save(SqlConnection scConnection)
        {
            if (TransactionLnkID == Guid.Empty)
            {
                Insert(scConnection);
            }
            else
            {
                Update(scConnection);
            }
        }

        public async Task SaveAsync(SqlConnection scConnection)
        {
            if (TransactionLnkID == Guid.Empty)
            {
                await InsertAsync(scConnection);
            }
            else
            {
                await UpdateAsync(scConnection);
            }
        }

        /// <summary>
        /// Asynchronous twin of Insert, with the same key handling.
        /// </summary>
        public async Task InsertAsync(SqlConnection scConnection)
        {
            object oID = null;
            Guid gID = Guid.Empty;
            using(SqlCommand scCommand = CreateInsertCommand<TransactionLnk>(scConnection))
            {
                oID = await scCommand.ExecuteScalarAsync();
                if((oID != null) && Guid.TryParse(oID.ToString(), out gID))
                {
                    TransactionLnkID = gID;
                }
            }
        }

        /// <summary>
        /// The insert command's scalar result becomes the new key only when it is non-null and
        /// parses as a Guid; otherwise TransactionLnkID stays Guid.Empty, so a later Save on this
        /// object takes the insert path again.
        /// </summary>
        public void Insert(SqlConnection scConnection)
        {
            object oID = null;
            Guid gID = Guid.Empty;
            using (SqlCommand scCommand = CreateInsertCommand<TransactionLnk>(scConnection))
            {
                oID = scCommand.ExecuteScalar();
                if ((oID != null) && Guid.TryParse(oID.ToString(), out gID))
                {
                    TransactionLnkID = gID;
                }
            }
        }

        /// <summary>
        /// Returns the affected-row count from ExecuteNonQuery for the update command built from
        /// this object.
        /// </summary>
        public int Update(SqlConnection scConnection)
        {
            int iRtn = 0;
            using (SqlCommand scCommand = CreateUpdateCommand<TransactionLnk>(scConnection))
            {
                iRtn = scCommand.ExecuteNonQuery();
            }
            return iRtn;
        }

        public async Task<int> UpdateAsync(SqlConnection scConnection)
        {
            int iRtn = 0;
            using (SqlCommand scCommand = CreateUpdateCommand<TransactionLnk>(scConnection))
            {
                iRtn = await scCommand.ExecuteNonQueryAsync();
            }
            return iRtn;
        }

        /// <summary>
        /// Deletes through the command built from this instance, while the static overloads below
        /// need only the key, so a row can be removed without loading it first.
        /// </summary>
        public int Delete(SqlConnection scConnection)
        {
            int iRtn = 0;
            using (SqlCommand scCommand = CreateDeleteCommand<TransactionLnk>(scConnection))
            {
                iRtn = scCommand.ExecuteNonQuery();
            }
            return iRtn;
        }

        public static int Delete(SqlConnection scConnection, Guid gID)
        {
            int iRtn = 0;
            using (SqlCommand scCommand = CreateDeleteCommand<TransactionLnk>(scConnection, gID))
            {
                iRtn = scCommand.ExecuteNonQuery();
            }
            return iRtn;
        }

        public static async Task<int> DeleteAsync(SqlConnection scConnection, Guid gID)
        {
            int iRtn = 0;
            using (SqlCommand scCommand = CreateDeleteCommand<TransactionLnk>(scConnection, gID))
            {
                iRtn = await scCommand.ExecuteNonQueryAsync();
            }
            return iRtn;
        }

        /// <summary>
        /// Opens its own connection from the string, runs the connection overload on it and closes
        /// it when done; the other overload does not open the connection it is given.
        /// </summary>
        public static async Task<DataTable> GetTransactionLnkTable(string strConnection, string strMachine, DateTime dteCreated)
        {
            DataTable dtTable = new DataTable();
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                dtTable = await GetTransactionLnkTable(scConnection, strMachine, dteCreated);
                scConnection.Close();
            }
            return dtTable;
        }

        public static async Task<DataTable> GetTransactionLnkTable(SqlConnection scConnection, string strMachine, DateTime dteCreated)
        {
            DataTable dtTable = new DataTable();
            // Each link row is joined twice to [TRANSACTION] and [Product], once for its From side
            // and once for its To side, giving serial, product code and description for both ends;
            // because all joins are inner, a link whose transaction or product row is missing
            // drops out. The date filter compares days only: a link created at 14:35 matches a
            // dteCreated of 09:00 on the same day, since both sides are cut to a date.
            string strQuery = "select tl.TransactionLnkID, " +
                "tFrom.fldTransactionID as [SerialFrom], " +
                "pFrom.fldProductCode as [CodeFrom], " +
                "pFrom.fldProductDescription as [DescriptionFrom], " +
                "tTo.fldTransactionID as [SerialTo], " +
                "pto.fldProductCode as [CodeTo], " +
                "pTo.fldProductDescription as [DescriptionTo] " +
                "from TransactionLnk tl " +
                "inner join [TRANSACTION] tFrom on tFrom.fldTransactionID = tl.TransactionLnkFrom " +
                "inner join [Product] pFrom on pFrom.fldProductCode = tFrom.fldProductCode " +
                "inner join [TRANSACTION] tTo on tTo.fldTransactionID = tl.TransactionLnkTo " +
                "inner join [Product] pTo on pTo.fldProductCode = tTo.fldProductCode " +
                "where tl.TransactionLnkMachine = @TransactionLnkMachine and convert(date, tl.TransactionLnkCreated) = @TransactionLnkCreated";
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.AddWithValue("@TransactionLnkMachine", strMachine);
                scCommand.Parameters.AddWithValue("@TransactionLnkCreated", dteCreated.Date);
                using (SqlDataTableReader sdr = new SqlDataTableReader(scCommand))
                {
                    dtTable = await sdr.GetDataTableAsync();
                }
            }
            return dtTable;
        }

        /// <summary>
        /// Looks up a link by its From serial and returns the first row read, or null if none
        /// matches; with no ORDER BY, which row comes first among several matches is not fixed.
        /// </summary>
        public static async Task<TransactionLnk> Find(SqlConnection scConnection, long lngSerial)
        {
            TransactionLnk tlLink = null;
            string strQuery = "select * from TransactionLnk where TransactionLnkFrom = @TransactionLnkFrom;";
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                scCommand.Parameters.AddWithValue("@TransactionLnkFrom", lngSerial);
                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (await sdrReader.ReadAsync())
                    {
                        tlLink = new TransactionLnk(sdrReader);
                    }
                }
            }
            return tlLink;
        }

        /// <summary>
        /// Holds column positions found by name in the reader, so the constructor can read by
        /// index.
        /// </summary>
        public class Ordinals
        {
            public int TransactionLnkID;
            public int TransactionLnkFrom;
            public int TransactionLnkTo;
            public int TransactionLnkCreated;
            public int TransactionLnkMachine;

            public Ordinals(SqlDataReader rdr)
            {
                TransactionLnkID = DBSQLGeneral.GetOrdinal(rdr, "TransactionLnkID");
                TransactionLnkFrom = DBSQLGeneral.GetOrdinal(rdr, "TransactionLnkFrom");
                TransactionLnkTo = DBSQLGeneral.GetOrdinal(rdr, "TransactionLnkTo");
                TransactionLnkCreated = DBSQLGeneral.GetOrdinal(rdr, "TransactionLnkCreated");
                TransactionLnkMachine = DBSQLGeneral.GetOrdinal(rdr, "TransactionLnkMachine");
            }
        }
    }
}
