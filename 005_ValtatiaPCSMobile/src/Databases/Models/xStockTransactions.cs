/*
 * Holds the fields of one xStockTransactions row and inserts such rows over an open connection the
 * caller supplies. Each row carries the StockID of an xStock row, a transaction quantity and
 * weight, a new batch code and batch figures. InsertAsync makes the row key on the client, maps
 * every null argument to SQL NULL and returns the new key. Inserting a transaction here leaves the
 * xStock row's StockQtyUsed and StockWeightUsed untouched, and those two columns are what the
 * remaining-stock queries in xStock read.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Plain property holder; unlike xStock it doesn't derive from DBSQLGeneral and has no reader
    /// constructor, so instances are filled in by hand.
    /// </summary>
    public class xStockTransactions
    {
        #region Properties
        public Guid StockTransactionsID { get; set; }

        /// <summary>
        /// Refers to xStock.StockID; InsertAsync stores whatever value it is given without checking
        /// that such a stock row exists.
        /// </summary>
        public Guid StockID { get; set; }

        public DateTime StockTransactionDate { get; set; }

        public Decimal StockTransactionQty { get; set; }

        public Decimal StockTransactionWgt { get; set; }

        public string StockTransactionNewBatch { get; set; }
        
        public Decimal BatchProductTemplateDetailsID { get; set; }

        public Decimal StockTransactionBatchQty { get; set; }

        public Decimal StockTransactionBatchWgt { get; set; }

        /// <summary>
        /// Held as Decimal, like BatchProductTemplateDetailsID, and sent as SqlDbType.Decimal by
        /// InsertAsync.
        /// </summary>
        public Decimal BatchProductTemplateID { get; set; }
        #endregion


        #region DBClass methods
        /// <summary>
        /// Inserts one transaction row and returns its generated StockTransactionsID. Every
        /// argument but the connection may be null, and a null becomes DBNull.Value, so passing
        /// null for decStockTransactionWgt stores NULL in StockTransactionWgt. Exceptions from the
        /// insert aren't caught and reach the caller.
        /// </summary>
        public static async System.Threading.Tasks.Task<Guid> InsertAsync(SqlConnection scConnection, Guid? guidStockID, DateTime? dtStockTransactionDate, Decimal? decStockTransactionQty, Decimal? decStockTransactionWgt, String strStockTransactionNewBatch, Decimal? decBatchProductTemplateDetailsID, Decimal? decStockTransactionBatchQty, Decimal? decStockTransactionBatchWgt, Decimal? decBatchProductTemplateID)
        {
            const string strSQL = "INSERT INTO [xStockTransactions] ([StockTransactionsID], [StockID], [StockTransactionDate], [StockTransactionQty], [StockTransactionWgt], [StockTransactionNewBatch], [BatchProductTemplateDetailsID], [StockTransactionBatchQty], [StockTransactionBatchWgt], [BatchProductTemplateID]) VALUES (@StockTransactionsID, @StockID, @StockTransactionDate, @StockTransactionQty, @StockTransactionWgt, @StockTransactionNewBatch, @BatchProductTemplateDetailsID, @StockTransactionBatchQty, @StockTransactionBatchWgt, @BatchProductTemplateID)";
            // The key is generated before the insert so it can be returned without reading the row
            // back.
            Guid guidStockTransactionsID = Guid.NewGuid();

            using (var scCommand = new SqlCommand(strSQL, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.Add("@StockTransactionsID", SqlDbType.UniqueIdentifier).Value = guidStockTransactionsID;
                // A null guidStockID writes a transaction row whose StockID is NULL, linked to no
                // stock row.
                if (guidStockID == null)
                {
                    scCommand.Parameters.Add("@StockID", SqlDbType.UniqueIdentifier).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockID", SqlDbType.UniqueIdentifier).Value = guidStockID;
                }
                if (dtStockTransactionDate == null)
                {
                    scCommand.Parameters.Add("@StockTransactionDate", SqlDbType.DateTime).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionDate", SqlDbType.DateTime).Value = dtStockTransactionDate;
                }
                if (decStockTransactionQty == null)
                {
                    scCommand.Parameters.Add("@StockTransactionQty", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionQty", SqlDbType.Decimal).Value = decStockTransactionQty;
                }
                if (decStockTransactionWgt == null)
                {
                    scCommand.Parameters.Add("@StockTransactionWgt", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionWgt", SqlDbType.Decimal).Value = decStockTransactionWgt;
                }
                // The one string argument; null becomes NULL, and any other string is stored as
                // given.
                if (strStockTransactionNewBatch == null)
                {
                    scCommand.Parameters.Add("@StockTransactionNewBatch", SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionNewBatch", SqlDbType.NVarChar).Value = strStockTransactionNewBatch;
                }
                if (decBatchProductTemplateDetailsID == null)
                {
                    scCommand.Parameters.Add("@BatchProductTemplateDetailsID", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@BatchProductTemplateDetailsID", SqlDbType.Decimal).Value = decBatchProductTemplateDetailsID;
                }
                if (decStockTransactionBatchQty == null)
                {
                    scCommand.Parameters.Add("@StockTransactionBatchQty", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionBatchQty", SqlDbType.Decimal).Value = decStockTransactionBatchQty;
                }
                if (decStockTransactionBatchWgt == null)
                {
                    scCommand.Parameters.Add("@StockTransactionBatchWgt", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@StockTransactionBatchWgt", SqlDbType.Decimal).Value = decStockTransactionBatchWgt;
                }
                if (decBatchProductTemplateID == null)
                {
                    scCommand.Parameters.Add("@BatchProductTemplateID", SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@BatchProductTemplateID", SqlDbType.Decimal).Value = decBatchProductTemplateID;
                }

                // Runs on the caller's connection with the timeout of 30 set above.
                await scCommand.ExecuteNonQueryAsync();
            }

            return guidStockTransactionsID;
        }
        #endregion
    }
}
