/*
 * Creates non-traceable stock records in bulk, and runs single-record lookups, updates and deletes
 * against the TRANSACTION table. The two insert methods follow one pattern. They read the
 * TRANSACTION and TransactionAdditional schemas and gather the product, expiry, default-batch and
 * "stock" state values once. Then they build one row per requested copy, bulk insert those rows,
 * and use the IDs read back from that insert to bulk insert matching TransactionAdditional rows
 * that carry the location. Every step of the inserts receives the caller's SqlTransaction, so the
 * caller decides whether both tables commit or roll back together. The async helpers and Transfer
 * take no SqlTransaction argument.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLTransaction
    {
        /// <summary>
        /// Insert non traceable transactions
        /// </summary>
        /// <param name="scConnection">Sql Connection</param>
        /// <param name="stTransaction">Sql Transaction to use during the method</param>
        /// <param name="strProductCode">Product code</param>
        /// <param name="lngLocationID">Location</param>
        /// <param name="intQty">Number of copies</param>
        /// <returns>List of inserted transactionIDs</returns>
        public static List<long> InsertNonTraceablePerTransaction(SqlConnection scConnection, SqlTransaction stTransaction,  string strProductCode, long lngLocationID, int intQty, int intPieces)
        {
            List<long> lstTransactionIDs;
            DataRow drRow;
            // Checked once before any rows are built; the result decides below whether any
            // TransactionAdditional rows are written at all.
            bool   blnAdditionalTableExists = DBSQLGeneral.TableExists(scConnection, stTransaction, "TransactionAdditional");
            DataTable dtTransactions  = DBSQLGeneral.GetTableSchema(scConnection, stTransaction, "TRANSACTION");
            DataTable dtTransactionsAdditionals  = DBSQLGeneral.GetTableSchema(scConnection, stTransaction, "TransactionAdditional");
            Product prProduct = App.Database.GetProduct(strProductCode,true);
            // Captured once so every row written by this call shares the same transaction time and
            // the same expiry date.
            DateTime dtTransaction = DateTime.Now;
            DateTime dtTransactionExpiry = dtTransaction;

            // Only a positive offset moves the expiry: offset 3 with a transaction at 09:00 on day
            // D gives an expiry at 09:00 on day D+3. An offset of zero or less leaves the expiry
            // equal to the transaction time, while the raw offset is still stored in each row.
            int intExpiryOffset = DBSQLProductExpiry.GetOffset(scConnection, stTransaction, strProductCode, false);

            if (intExpiryOffset > 0)
            {
                dtTransactionExpiry = dtTransaction.AddDays(intExpiryOffset);
            }

            // Products without a fixed weight are recorded with a net weight of 0.
            decimal decFixedWeight = 0M;

            if (prProduct.ProductFixWeight.HasValue)
            {
                decFixedWeight = prProduct.ProductFixWeight.Value;
            }

            // Looked up once, inside the caller's transaction, and shared by every row built
            // below.
            long lngDefaultBatchID  = DBSQLBatch.CheckForDefaultBatch(scConnection, stTransaction);

            long lngTransactionStateID = App.Database.GetTransactionStateID("stock");

            // One row per copy; when intQty is zero or less the loop adds no rows.
            for (int intCount = 0; intCount < intQty; intCount++)
            {
                drRow = dtTransactions.NewRow();

                drRow["fldProductCode"]             = strProductCode;
                drRow["fldGradeCode"]               = prProduct.ProductGrade;
                drRow["fldTransactionFresh"]        = !prProduct.ProductFrozen;
                // A null package code is stored as an empty string; the other product fields are
                // copied as they are.
                drRow["fldPackageCode"]             = prProduct.ProductPackage ?? "";
                drRow["fldTransactionDateTime"]     = dtTransaction;
                drRow["fldTransactionExpiryOffset"] = intExpiryOffset;
                drRow["fldTransactionExpiryDate"]   = dtTransactionExpiry;
                // Pieces come from the caller here, whereas InsertNonTraceable always writes 1.
                drRow["fldTransactionPieces"]          = intPieces;
                drRow["fldTransactionExport"]       = prProduct.ProductExport;
                drRow["fldTransactionCarton"]       = true;
                drRow["fldProductEAN"]              = prProduct.ProductEANBarcode;
                drRow["fldOperatorCode"]            = AppSettings.Instance.Operator.OperatorCode;
                drRow["fldTransactionNetWeight"]    = decFixedWeight;
                drRow["fldTransactionPC"]           = AppSettings.Instance.DeviceName;
                drRow["fldBatchID"]                 = lngDefaultBatchID;
                drRow["fldTransactionSold"]         = false;
                drRow["fldExternalSerial"]          = "";
                drRow["fldTransactionCustomer"]     = "";
                drRow["fldTransactionTareWeight"]   = 0;
                drRow["fldTrasnactionNote"]         = "";
                drRow["fldTransactionStateID"]      = lngTransactionStateID;
                drRow["fldTransactionPrice"]        = prProduct.ProductPrice;
                drRow["fldTransactionSupplier"]     = "";


                dtTransactions.Rows.Add(drRow);
            }

           // All rows are written in one bulk call. The returned table supplies the generated
           // fldTransactionID values that the additional rows must reference, so this insert has
           // to run before they are built.
           DataTable dtinserted= SqlBulkOperations.BulkInsert(scConnection, 
                                stTransaction,
                                "TRANSACTION",new string[] { "fldTransactionID" },
                                new string[] { "fldTransactionID" },
                                dtTransactions, false);

            lstTransactionIDs = new List<long>();
            //Insert TransactionAdditional
            if (blnAdditionalTableExists)
            {
                foreach (DataRow dr in dtinserted.Rows)
                {
                    var transactionid = Converters.ConvertToLong(dr["fldTransactionID"].ToString());

                    drRow = dtTransactionsAdditionals.NewRow();

                    drRow["fldTransactionID"]       = transactionid;
                    // A new record starts at the given location, so its current and previous
                    // locations are the same.
                    drRow["fldPalletLocationID"]    = lngLocationID;
                    // These timestamps read the clock per row, not the shared dtTransaction, so
                    // they can differ slightly from the transaction time and from each other.
                    drRow["CreatedDateTime"]        = DateTime.Now;
                    drRow["ModifiedDateTime"]       = DateTime.Now;
                    drRow["fldPreviousLocationID"]  = lngLocationID;
                    drRow["fldOperatorCode"]        = AppSettings.Instance.Operator.OperatorCode;
                    drRow["TransactionAdditionalStatus"] = "Created";

                    dtTransactionsAdditionals.Rows.Add(drRow);
                    // IDs are collected in the order of the rows returned by the bulk insert.
                    lstTransactionIDs.Add(transactionid);
                }

                // All additional rows go in with one bulk call, under the same SqlTransaction as
                // the TRANSACTION rows.
                SqlBulkOperations.BulkInsert(scConnection, stTransaction,
                                    "TransactionAdditional", new string[] { "TransactionAdditionalID" },
                                    new string[] { "TransactionAdditionalID" },
                                    dtTransactionsAdditionals, false);
            }


            return lstTransactionIDs;
        }

        /// <summary>
        /// Insert non traceable transactions
        /// </summary>
        /// <param name="scConnection">Sql Connection</param>
        /// <param name="stTransaction">Sql Transaction to use during the method</param>
        /// <param name="strProductCode">Product code</param>
        /// <param name="lngLocationID">Location</param>
        /// <param name="intQty">Number of copies</param>
        public static void InsertNonTraceable(SqlConnection scConnection, SqlTransaction stTransaction,  string strProductCode, long lngLocationID, int intQty)
        {
            // Follows the same steps as InsertNonTraceablePerTransaction, but returns nothing,
            // fixes pieces at 1 and also fills the stock quantity columns.
            DataRow drRow;
            bool   blnAdditionalTableExists = DBSQLGeneral.TableExists(scConnection, stTransaction, "TransactionAdditional");
            DataTable dtTransactions  = DBSQLGeneral.GetTableSchema(scConnection, stTransaction, "TRANSACTION");
            DataTable dtTransactionsAdditionals  = DBSQLGeneral.GetTableSchema(scConnection, stTransaction, "TransactionAdditional");
            Product prProduct = App.Database.GetProduct(strProductCode,true);
            DateTime dtTransaction = DateTime.Now;
            DateTime dtTransactionExpiry = dtTransaction;

            int intExpiryOffset = DBSQLProductExpiry.GetOffset(scConnection, stTransaction, strProductCode, false);

            if (intExpiryOffset > 0)
            {
                dtTransactionExpiry = dtTransaction.AddDays(intExpiryOffset);
            }

            decimal decFixedWeight = 0M;

            if (prProduct.ProductFixWeight.HasValue)
            {
                decFixedWeight = prProduct.ProductFixWeight.Value;
            }

            long lngDefaultBatchID  = DBSQLBatch.CheckForDefaultBatch(scConnection, stTransaction);

            long lngTransactionStateID = App.Database.GetTransactionStateID("stock");

            for (int intCount = 0; intCount < intQty; intCount++)
            {
                drRow = dtTransactions.NewRow();

                drRow["fldProductCode"]             = strProductCode;
                drRow["fldGradeCode"]               = prProduct.ProductGrade;
                drRow["fldTransactionFresh"]        = !prProduct.ProductFrozen;
                drRow["fldPackageCode"]             = prProduct.ProductPackage ?? "";
                drRow["fldTransactionDateTime"]     = dtTransaction;
                drRow["fldTransactionExpiryOffset"] = intExpiryOffset;
                drRow["fldTransactionExpiryDate"]   = dtTransactionExpiry;
                drRow["fldTransactionPieces"]          = 1;
                drRow["fldTransactionExport"]       = prProduct.ProductExport;
                drRow["fldTransactionCarton"]       = true;
                drRow["fldProductEAN"]              = prProduct.ProductEANBarcode;
                drRow["fldOperatorCode"]            = AppSettings.Instance.Operator.OperatorCode;
                drRow["fldTransactionNetWeight"]    = decFixedWeight;
                drRow["fldTransactionPC"]           = AppSettings.Instance.DeviceName;
                drRow["fldBatchID"]                 = lngDefaultBatchID;
                drRow["fldTransactionSold"]         = false;
                drRow["fldExternalSerial"]          = "";
                drRow["fldTransactionCustomer"]     = "";
                drRow["fldTransactionTareWeight"]   = 0;
                drRow["fldTrasnactionNote"]         = "";
                drRow["fldTransactionStateID"]      = lngTransactionStateID;
                drRow["fldTransactionPrice"]        = prProduct.ProductPrice;
                drRow["fldTransactionSupplier"]     = "";

                // Each copy stands for one unit of stock, with nothing consumed yet.
                drRow["StockQty"]                   = 1;
                drRow["StockConsumed"]              = 0;

                dtTransactions.Rows.Add(drRow);
            }

            // Same ordering rule as above: the generated IDs must exist before the additional rows
            // can point to them.
            DataTable dtinserted = SqlBulkOperations.BulkInsert(scConnection,
                                    stTransaction,
                                    "TRANSACTION", new string[] { "fldTransactionID" },
                                    new string[] { "fldTransactionID" },
                                    dtTransactions, false);

            //Insert TransactionAdditional
            if (blnAdditionalTableExists)
            {
                foreach (DataRow dr in dtinserted.Rows)
                {
                    var transactionid = Converters.ConvertToLong(dr["fldTransactionID"].ToString());

                    drRow = dtTransactionsAdditionals.NewRow();

                    drRow["fldTransactionID"]       = transactionid;
                    drRow["fldPalletLocationID"]    = lngLocationID;
                    drRow["CreatedDateTime"]        = DateTime.Now;
                    drRow["ModifiedDateTime"]       = DateTime.Now;
                    drRow["fldPreviousLocationID"]  = lngLocationID;
                    drRow["fldOperatorCode"]        = AppSettings.Instance.Operator.OperatorCode;
                    drRow["TransactionAdditionalStatus"] = "Created";

                    dtTransactionsAdditionals.Rows.Add(drRow);
                }

                SqlBulkOperations.BulkInsert(scConnection, stTransaction,
                                    "TransactionAdditional", new string[] { "TransactionAdditionalID" },
                                    new string[] { "TransactionAdditionalID" },
                                    dtTransactionsAdditionals, false);
            }
        }

        /// <summary>
        /// Returns the batch ID produced by DBSQLBatch.DefaultBatchSql, or 0 when the query yields
        /// no value.
        /// </summary>
        public static async Task<long> CheckForDefaultBatchAsync(SqlConnection scConnection)
        {
			long lngBatchID = 0;

			// Batch 0, else an earlier 'Default' batch, else a newly inserted one (DBSQLBatch.DefaultBatchSql).
			// No SqlTransaction is passed, so this command runs on its own rather than inside a
			// caller's transaction.
			using (SqlCommand scCommand = new SqlCommand(DBSQLBatch.DefaultBatchSql, scConnection, null))
			{
				scCommand.Parameters.Add("@OperatorCode", SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;

				// ExecuteScalarAsync reads the first column of the first row; a null result means
				// no row came back, and the ID stays at 0.
				object scResult = await scCommand.ExecuteScalarAsync();

				if (scResult != null)
				{
					lngBatchID = Converters.ConvertToLong(scResult.ToString());
				}
			}

			return lngBatchID;
        }

        /// <summary>
        /// Calls MarkTransactionAsUnSold, then sets the supplier text, then updates the location in
        /// TransactionAdditional, as three separate calls. None of them is given an SqlTransaction
        /// here.
        /// </summary>
        public static void Transfer(SqlConnection scConnection, long lngTransactionID, long lngLocationID, string strSupplier, string strOrderNo)
        {
            MarkTransactionAsUnSold(scConnection, lngTransactionID);

            // The supplier text joins both values: supplier "North" and order "42" become
            // "North(42)". A null part becomes empty in the concatenation.
            Update(scConnection, lngTransactionID, new[]
            {
                new SqlParameter("@fldTransactionSupplier", strSupplier+"("+strOrderNo+")")
            });

            DBSQLTransactionAdditional.UpdateLocation(scConnection, lngTransactionID, lngLocationID);
            
        }

        /// <summary>
        /// Returns the description of the pallet location linked through TransactionAdditional, or
        /// an empty string when no linked row is found.
        /// </summary>
        public static async Task<string> GetPalletLocationAsync(SqlConnection scConnection, long lngTransactionID)
        {
            string strLocation = "";

            // TOP(1) keeps a single value when several additional rows match; the query has no
            // ORDER BY to choose among them.
            string strSelect = @"SELECT TOP(1) pl.fldPalletLocationDescription " +
                                    "FROM TransactionAdditional ta " +
                                                "INNER JOIN [PalletLocation] pl ON pl.fldPalletLocationID = ta.fldPalletLocationID " +
                                    "WHERE ta.fldTransactionID = @fldTransactionID;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection, null))
            {
                scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;

                object scResult = await scCommand.ExecuteScalarAsync();

                if (scResult != null)
                {
                    // A NULL description comes back as DBNull, whose text form is empty, so the
                    // result is still an empty string.
                    strLocation = scResult.ToString();
                }
            }

            return strLocation;
        }
		/// <summary>
		/// Deletes by ID and returns the affected row count, which is 0 when no row has that ID.
		/// Only the TRANSACTION table is touched by this statement.
		/// </summary>
		public static async Task<int> DeleteAsync(SqlConnection scConnection, long lngTransactionID)
		{
			string strDelete;
			int intRowsAffected = 0;

			strDelete = "DELETE FROM [TRANSACTION] " +
							"WHERE fldTransactionID = @fldTransactionID;";



			using (SqlCommand scCommand = new SqlCommand(strDelete, scConnection, null))
			{
				scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngTransactionID;

				intRowsAffected = await scCommand.ExecuteNonQueryAsync();
			}

			return intRowsAffected;
		}
	}
}
