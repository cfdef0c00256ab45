/*
 * Reads and writes rows of the SUBOPERATION table on a SQL Server database through parameterised
 * SQL text, grouped into create, update, read and delete helpers plus a few pallet and stock
 * lookups. Every method is static and the class keeps no state of its own. Overloads that take no
 * connection open one from MyDeclaration.SQLConnectionString and close it themselves. Overloads
 * that receive a connection, and sometimes a transaction, run on it as given and leave opening,
 * committing and closing to the caller. Lookups return a DataTable, a list of tuples or a single
 * value, with -1 or an empty string meaning no row was found.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Contains all functions to be used for subop table.
    /// </summary>
    public class DBSQLSubOperation
    {
        #region CREATE
        /// <summary>
        /// Insert subop data using SQL connection and update table flags.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="decWgt">Decimal value representing weight.</param>
        /// <param name="decQty">Decimal value representing quantity.</param>
        /// <param name="intProductTypeID">Integer value representing product type ID.</param>
        /// <param name="lngTransactionID">Long value representing transaction ID.</param>
        /// <param name="strEAN">String value representing the product barcode.</param>
        /// <param name="strCode">String value representing the product code.</param>
        public static async Task InsertAsync(
            SqlConnection scConnection, Decimal decWgt, Decimal decQty,
            Int32 intProductTypeID, Int64 lngTransactionID, String strEAN, String strCode)
        {
            // The seventh listed column, fldSubOperationProcessed, is written as the literal 1
            // rather than a parameter, so each row inserted here starts out flagged as processed;
            // the other eight values are bound below from the arguments and from the shared
            // settings.
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProcessed,"
                + " SubOperationMachineName,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " 1,"
                + " @SubOperationMachineName,"
                + " @fldSubOperationProductCode"
                + " )";

            // No transaction is attached to this command, and the method never opens or closes
            // scConnection, so the connection must already be open and its lifetime is the
            // caller's concern.
            using (SqlCommand cmd = new SqlCommand (insert, scConnection))
            {
                // Weight and quantity both arrive as Decimal values; quantity is stored in
                // fldSubOperationCount, the column the UPDATE methods also treat as the count.
                cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", decWgt));
                cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", decQty));
                // Operator code is not an argument: it is read from the shared
                // AppSettings.Instance singleton at the moment of the call, so whichever operator
                // is current then is recorded on the row.
                cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", Helpers.AppSettings.Instance.Operator.OperatorCode));
                cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", intProductTypeID));
                // lngTransactionID fills fldSubOperationTransactionID, the column that
                // CheckSerialNoIsSubOp, GetSubOpID and DeleteSubOpByTransactonID search on to find
                // a serial's subop row.
                cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", lngTransactionID));
                cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", strEAN));
                // The machine name also comes from AppSettings.Instance (its DeviceName), whereas
                // the entity-based inserts below take it from SubOperationEntity.DeviceName.
                cmd.Parameters.Add(new SqlParameter("@SubOperationMachineName", Helpers.AppSettings.Instance.DeviceName));
                cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", strCode));

                // The awaited result is discarded, so the caller learns nothing about how many
                // rows were written and sees a failure only as an exception.
                await cmd.ExecuteNonQueryAsync();
            }
        }

        /// <summary>
        /// Insert subop data using a new SQL connection.
        /// </summary>
        public static void InsertSubOp(SubOperationEntity objSubOperation)
        {
            // Unlike every other insert in this class, this column list leaves out
            // fldSubOperationProcessed and SubOperationMachineName, so those two columns receive
            // whatever the table itself supplies for a row that omits them.
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " @fldSubOperationProductCode"
                + " )";


            // The catch below only rethrows, so any connection or SQL error still reaches the
            // caller as the same exception type.
            try
            {
                // Opens its own connection from the shared MyDeclaration.SQLConnectionString, so
                // this insert stands alone and cannot join a transaction the caller holds; the
                // using block disposes the connection even when the insert throws.
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    // Created without a transaction, matching the private connection opened just
                    // above.
                    using (SqlCommand cmd = new SqlCommand(insert, cnn))
                    {
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                        // Here the operator code comes from the entity rather than from
                        // AppSettings as in InsertAsync, so the caller decides which operator is
                        // recorded.
                        cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                        cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                        // The entity's SerialNo is what fills fldSubOperationTransactionID, so in
                        // this table serial number and transaction ID are the same value.
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", objSubOperation.SerialNo));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                        cmd.ExecuteNonQuery();
                    }
                    // On an exception this line is skipped and only the disposal at the end of the
                    // using block runs.
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Insert subop data using SQL connection and SQL transaction to be associated with.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="objSubOperation">Entity object that contains subop table data.</param>
        public static void InsertSubOp(
            SqlConnection scConnection, SqlTransaction stTransaction,
            SubOperationEntity objSubOperation)
        {
            // Same nine columns as InsertAsync, again writing 1 as the processed flag, but every
            // bound value, including operator code and machine name, is taken from the entity.
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProcessed,"
                + " SubOperationMachineName,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " 1,"
                + " @SubOperationMachineName,"
                + " @fldSubOperationProductCode"
                + " )";

            try
            {
                // Passing stTransaction enlists the insert in the caller's transaction on the
                // caller's open connection, so it is kept or rolled back together with the
                // caller's other work; nothing is opened, committed or closed here.
                using (SqlCommand cmd = new SqlCommand(insert, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", objSubOperation.SerialNo));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    // Machine name is taken from the entity's DeviceName, so a caller can record a
                    // device other than the one in AppSettings.
                    cmd.Parameters.Add(new SqlParameter("@SubOperationMachineName", objSubOperation.DeviceName));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    // The affected-row count is not read; as in the other inserts, only an
                    // exception signals failure.
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Insert subop data using SQL connection and SQL transaction to be associated with.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="objSubOperation">Entity object that contains subop table data.</param>
        public static async Task InsertSubOpAsync(
            SqlConnection scConnection, SqlTransaction stTransaction,
            SubOperationEntity objSubOperation)
        {
            // Asynchronous twin of the transactional InsertSubOp above: same SQL text, same
            // bindings, differing only in that the execution is awaited.
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProcessed,"
                + " SubOperationMachineName,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " 1,"
                + " @SubOperationMachineName,"
                + " @fldSubOperationProductCode"
                + " )";

            try
            {
                // The caller's connection and transaction are used as given, so this awaited
                // insert commits or rolls back with whatever else the caller runs in
                // stTransaction.
                using (SqlCommand cmd = new SqlCommand(insert, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", objSubOperation.SerialNo));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    cmd.Parameters.Add(new SqlParameter("@SubOperationMachineName", objSubOperation.DeviceName));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    // The returned row count is ignored; failure surfaces only as the exception
                    // rethrown by the catch below.
                    await cmd.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Insert subop data using SQL connection and SQL transaction to be associated with and get the last inserted row's primary ID.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="objSubOperation">Entity object that contains subop table data.</param>
        /// <returns>Long value representing primary ID for new row.</returns>
        public static Int64 InsertSubOpReturnID(
            SqlConnection scConnection, SqlTransaction stTransaction,
            SubOperationEntity objSubOperation)
        {
            // -1 is only the starting value; on success it is overwritten by the converted
            // identity, and on failure the exception is rethrown before the return, so the caller
            // sees either what ConvertToLong makes of the scalar or an exception.
            Int64 lngInsertedID = -1;
            // Two statements in one batch: the INSERT, then SELECT SCOPE_IDENTITY(), which in SQL
            // Server yields the identity value generated by this INSERT in the same scope, so a
            // trigger inserting into another table does not change it.
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProcessed,"
                + " SubOperationMachineName,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " 1,"
                + " @SubOperationMachineName,"
                + " @fldSubOperationProductCode"
                + " ); SELECT SCOPE_IDENTITY();";

            try
            {
                // Runs inside the caller's transaction, so the returned ID refers to a row that
                // exists for others only once the caller commits, and disappears if the caller
                // rolls back.
                using (SqlCommand cmd = new SqlCommand(insert, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", objSubOperation.SerialNo));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    cmd.Parameters.Add(new SqlParameter("@SubOperationMachineName", objSubOperation.DeviceName));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    // The scalar is the SCOPE_IDENTITY() value, a numeric that is turned into text
                    // and then parsed, e.g. 1234 becomes "1234" and then the long 1234; a null
                    // scalar would throw on ToString before any conversion.
                    lngInsertedID = Converters.ConvertToLong(cmd.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngInsertedID;
        }

        /// <summary>
        /// Insert subop data using SQL connection and SQL transaction to be associated with and get the last inserted row's primary ID.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="objSubOperation">Entity object that contains subop table data.</param>
        /// <returns>Long value representing primary ID for new row.</returns>
        public static async Task<Int64> InsertSubOpReturnIDAsync(
            SqlConnection scConnection, SqlTransaction stTransaction,
            SubOperationEntity objSubOperation)
        {
            // Async counterpart of InsertSubOpReturnID, with the same -1 starting value and the
            // same INSERT plus SCOPE_IDENTITY() batch.
            Int64 lngInsertedID = -1;
            String insert = "INSERT INTO SUBOPERATION("
                + " fldSubOperationWeight,"
                + " fldSubOperationCount,"
                + " fldOperatorCode,"
                + " fldProductTypeID,"
                + " fldSubOperationTransactionID,"
                + " fldSubOperationProductEAN,"
                + " fldSubOperationProcessed,"
                + " SubOperationMachineName,"
                + " fldSubOperationProductCode "
                + " ) "
                + " VALUES ("
                + " @fldSubOperationWeight,"
                + " @fldSubOperationCount,"
                + " @fldOperatorCode,"
                + " @fldProductTypeID,"
                + " @fldSubOperationTransactionID,"
                + " @fldSubOperationProductEAN,"
                + " 1,"
                + " @SubOperationMachineName,"
                + " @fldSubOperationProductCode"
                + " ); SELECT SCOPE_IDENTITY();";

            try
            {
                // The caller's open connection and its transaction are used as given; neither is
                // committed or closed here.
                using (SqlCommand cmd = new SqlCommand(insert, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", objSubOperation.SerialNo));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    cmd.Parameters.Add(new SqlParameter("@SubOperationMachineName", objSubOperation.DeviceName));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    // The awaited result is wrapped in parentheses so ToString applies to the
                    // scalar, not to the Task; as in the synchronous version, a null scalar would
                    // throw here before conversion.
                    lngInsertedID = Converters.ConvertToLong((await cmd.ExecuteScalarAsync()).ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lngInsertedID;
        }
        #endregion

        #region UPDATE
        /// <summary>
        /// Update existing subop details.
        /// </summary>
        /// <param name="lngSubOpID">Long value representing subop PK.</param>
        /// <param name="objSubOperation">Entity object containing subop fields.</param>
        public static void UpdateSubOp(Int64 lngSubOpID, SubOperationEntity objSubOperation)
        {
            // Rewrites the editable columns of one row chosen by primary key. The transaction ID,
            // processed flag and machine name stay untouched, and fldSubOperationDate is reset to
            // the database server's current time through GETDATE(), not to the device clock.
            String update = "UPDATE SUBOPERATION"
                + " SET"
                + " fldSubOperationWeight=@fldSubOperationWeight"
                + " ,fldSubOperationCount=@fldSubOperationCount"
                + " ,fldOperatorCode=@fldOperatorCode"
                + " ,fldProductTypeID=@fldProductTypeID"
                + " ,fldSubOperationProductEAN=@fldSubOperationProductEAN"
                + " ,fldSubOperationProductCode=@fldSubOperationProductCode"
                + " ,fldSubOperationDate= GETDATE()"
                + " WHERE fldSubOperationID=@fldSubOperationID";

            try
            {
                // Own connection again, so the update takes effect independently of any
                // transaction the caller might hold.
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(update, cnn))
                    {
                        // Parameters are matched by name in SQL Server, so adding
                        // @fldSubOperationID first, ahead of the SET values, has no effect on the
                        // result.
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationID", lngSubOpID));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                        cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                        cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                        // If no row has this ID the UPDATE changes nothing and raises no error;
                        // the count is not read, so the caller gets no signal for an unknown ID.
                        cmd.ExecuteNonQuery();
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Update existing subop details with SQL connection and transaction to be associated with.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="lngSubOpID">Long value representing subop PK.</param>
        /// <param name="objSubOperation">Entity object containing subop fields.</param>
        public static void UpdateSubOp(
            SqlConnection scConnection, SqlTransaction stTransaction,
            Int64 lngSubOpID, SubOperationEntity objSubOperation)
        {
            // Same statement as the connection-owning overload, but run on the caller's connection
            // inside stTransaction, so both the field changes and the new date stamp commit or
            // roll back with the caller's other work.
            String update = "UPDATE SUBOPERATION"
                + " SET"
                + " fldSubOperationWeight=@fldSubOperationWeight"
                + " ,fldSubOperationCount=@fldSubOperationCount"
                + " ,fldOperatorCode=@fldOperatorCode"
                + " ,fldProductTypeID=@fldProductTypeID"
                + " ,fldSubOperationProductEAN=@fldSubOperationProductEAN"
                + " ,fldSubOperationProductCode=@fldSubOperationProductCode"
                + " ,fldSubOperationDate= GETDATE()"
                + " WHERE fldSubOperationID=@fldSubOperationID";

            try
            {
                // The caller supplies both connection and transaction; this method only builds and
                // runs the command.
                using (SqlCommand cmd = new SqlCommand(update, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationID", lngSubOpID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Update existing subop details with SQL connection and transaction to be associated with.
        /// </summary>
        /// <param name="scConnection">SQL Connection object that will be used when executing the query.</param>
        /// <param name="stTransaction">SQL Transaction object used to associate the query with.</param>
        /// <param name="lngSubOpID">Long value representing subop PK.</param>
        /// <param name="objSubOperation">Entity object containing subop fields.</param>
        public static async Task UpdateSubOpAsync(
            SqlConnection scConnection, SqlTransaction stTransaction,
            Int64 lngSubOpID, SubOperationEntity objSubOperation)
        {
            // Awaitable form of the transactional UpdateSubOp, with identical SQL text and
            // bindings.
            String update = "UPDATE SUBOPERATION"
                + " SET"
                + " fldSubOperationWeight=@fldSubOperationWeight"
                + " ,fldSubOperationCount=@fldSubOperationCount"
                + " ,fldOperatorCode=@fldOperatorCode"
                + " ,fldProductTypeID=@fldProductTypeID"
                + " ,fldSubOperationProductEAN=@fldSubOperationProductEAN"
                + " ,fldSubOperationProductCode=@fldSubOperationProductCode"
                + " ,fldSubOperationDate= GETDATE()"
                + " WHERE fldSubOperationID=@fldSubOperationID";

            try
            {
                using (SqlCommand cmd = new SqlCommand(update, scConnection, stTransaction))
                {
                    // The key parameter is bound first here as well; order does not matter because
                    // SQL Server matches the parameters by name.
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationID", lngSubOpID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationWeight", objSubOperation.Weight));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationCount", objSubOperation.Qty));
                    cmd.Parameters.Add(new SqlParameter("@fldOperatorCode", objSubOperation.OperatorCode));
                    cmd.Parameters.Add(new SqlParameter("@fldProductTypeID", objSubOperation.ProductTypeID));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductEAN", objSubOperation.ProductBarcode));
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationProductCode", objSubOperation.ProductCode));

                    // The affected-row count is ignored, as in the synchronous version, so an
                    // unknown ID completes silently.
                    await cmd.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region READ
        /// <summary>
        /// Check if Transaction ID is already inserted.
        /// </summary>
        public static DataTable CheckSerialNoIsSubOp(String strTransactionID)
        {
            // The table is named SubOperation; when the transaction ID has no subop, Fill adds no
            // rows, and callers can read that as "not yet inserted".
            DataTable dtDetails = new DataTable("SubOperation");

            // The INNER JOIN to PRODUCTTYPE means a subop row whose fldProductTypeID has no
            // matching product type is not returned, so such a serial would look as though it had
            // no subop at all.
            String Select = "SELECT s.fldSubOperationID, pt.fldProductTypeDescription, s.fldSubOperationDate "
                            + "FROM [SUBOPERATION] AS s "
                            + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                            + "WHERE s.fldSubOperationTransactionID=@fldSubOperationTransactionID";
            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // Opens a private connection for this one query and closes it below, so the
                    // check cannot see rows that another connection has inserted but not yet
                    // committed.
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(Select, cnn))
                    {
                        // The transaction ID is bound as the string passed in with no type set on
                        // the parameter, unlike the list overloads below, which bind each ID as
                        // BigInt.
                        cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", strTransactionID));
                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            // Fill loads every matching row, so more than one row means the same
                            // transaction ID has several subop entries.
                            daAdapter.Fill(dtDetails);
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }

        /// <summary>
        /// Check if Transaction ID is already inserted with SQLConnection to be passed.
        /// </summary>
        public static DataTable CheckSerialNoIsSubOp(SqlConnection cnn, String strTransactionID)
        {
            // Same query as the overload above, but on the caller's connection with no
            // transaction; the connection is left open for the caller.
            DataTable dtDetails = new DataTable("SubOperation");

            String Select = "SELECT s.fldSubOperationID, pt.fldProductTypeDescription, s.fldSubOperationDate "
                            + "FROM [SUBOPERATION] AS s "
                            + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                            + "WHERE s.fldSubOperationTransactionID=@fldSubOperationTransactionID";
            try
            {
                using (SqlCommand cmd = new SqlCommand(Select, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", strTransactionID));
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        // The adapter uses the caller's connection, which this method neither
                        // opens nor closes.
                        daAdapter.Fill(dtDetails);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }

        /// <summary>
        /// Check if Transaction ID is already inserted with SQLConnection to be passed.
        /// </summary>
        public static async Task<DataTable> CheckSerialNoIsSubOpAsync(SqlConnection cnn, String strTransactionID)
        {
            DataTable dtDetails = new DataTable("SubOperation");

            String Select = "SELECT s.fldSubOperationID, pt.fldProductTypeDescription, s.fldSubOperationDate "
                            + "FROM [SUBOPERATION] AS s "
                            + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                            + "WHERE s.fldSubOperationTransactionID=@fldSubOperationTransactionID";
            try
            {
                using (SqlCommand cmd = new SqlCommand(Select, cnn))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", strTransactionID));
                    // SqlDataTableReader takes the place of the data adapter used by the
                    // synchronous overloads, and its GetDataTableAsync result becomes the returned
                    // table.
                    using (SqlDataTableReader daAdapter = new SqlDataTableReader(cmd))
                    {
                        dtDetails = await daAdapter.GetDataTableAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }

        /// <summary>
        /// Check if Transaction ID is already inserted with SQL connection to be passed and supporting SQL transaction.
        /// </summary>
        /// <param name="scConnection">Sql connection object</param>
        /// <param name="stTransaction">Sql Transaction object</param>
        /// <param name="strTransactionID">String value representing the transaction ID to check.</param>
        /// <returns>Datatable of query results.</returns>
        public static DataTable CheckSerialNoIsSubOp(SqlConnection scConnection, SqlTransaction stTransaction, String strTransactionID)
        {
            // Transactional overload: because the SELECT runs inside stTransaction, it sees rows
            // the caller has inserted but not yet committed in that same transaction.
            DataTable dtDetails = new DataTable("SubOperation");

            String Select = "SELECT s.fldSubOperationID, pt.fldProductTypeDescription, s.fldSubOperationDate "
                            + "FROM [SUBOPERATION] AS s "
                            + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                            + "WHERE s.fldSubOperationTransactionID=@fldSubOperationTransactionID";
            try
            {
                using (SqlCommand cmd = new SqlCommand(Select, scConnection, stTransaction))
                {
                    cmd.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", strTransactionID));
                    using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                    {
                        // Results accumulate in dtDetails, which is returned with no rows if the
                        // transaction ID is unknown.
                        daAdapter.Fill(dtDetails);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }

        /// <summary>
        /// Check if Transaction IDs are already inserted.
        /// </summary>
        /// <param name="lstTransactionIDs">List of long values representing transaction IDs.</param>
        /// <returns>DataTable containing query results.</returns>
        public static DataTable CheckSerialNosAreSubOp(List<Int64> lstTransactionIDs)
        {
            DataTable dtDetails = new DataTable("SubOperation");

            #region PREPARE PARAMETERS AND QUERIES
            // One placeholder is built per ID from its position, ignoring the value: for [101,
            // 205, 309] this yields "@t0", "@t1", "@t2", later joined into IN (@t0, @t1, @t2). The
            // list needs at least one ID, since an empty list leaves IN () with nothing inside,
            // and SQL Server allows at most 2100 parameters in one request.
            String[] astrParams = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();

            // Only placeholder names are concatenated into the SQL text; the ID values are bound
            // as parameters below. This query also returns fldSubOperationTransactionID, so
            // callers can tell which requested ID each row belongs to.
            string sqlQ =
                "SELECT s.[fldSubOperationID], s.[fldSubOperationTransactionID], pt.[fldProductTypeDescription], s.[fldSubOperationDate] "
                + "FROM [SUBOPERATION] AS s "
                + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                + "WHERE s.[fldSubOperationTransactionID] IN (" + string.Join(", ", astrParams) + ")";
            #endregion

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();

                    using (SqlCommand cmd = new SqlCommand(sqlQ, cnn))
                    {
                        // Placeholder i receives the i-th ID as BigInt, so names and values stay
                        // aligned by index; a repeated ID just gets a second placeholder and its
                        // rows still match only once, since IN tests membership.
                        for (int i = 0; i < lstTransactionIDs.Count; i++)
                        {
                            cmd.Parameters.Add(astrParams[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                        }

                        using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                        {
                            // The result holds one row per matching subop, and IDs with no subop
                            // produce no row, so callers compare the returned transaction IDs
                            // against the list they passed.
                            daAdapter.Fill(dtDetails);
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }

        /// <summary>
        /// Check if Transaction IDs are already inserted.
        /// </summary>
        /// <param name="lstTransactionIDs">List of long values representing transaction IDs.</param>
        /// <returns>DataTable containing query results.</returns>
        public static async Task<DataTable> CheckSerialNosAreSubOpAsync(List<Int64> lstTransactionIDs)
        {
            DataTable dtDetails = new DataTable("SubOperation");

            #region PREPARE PARAMETERS AND QUERIES
            // Same positional placeholders as CheckSerialNosAreSubOp, e.g. two IDs give "@t0" and
            // "@t1", with the same need for a non-empty list.
            String[] astrParams = lstTransactionIDs.Select((s, i) => "@t" + i.ToString()).ToArray();
            #endregion

            try
            {
                // Opens its own connection asynchronously; the inner finally closes it even when
                // the query throws, before the using block disposes it.
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // Same SELECT as the synchronous version, including the transaction ID
                        // column needed to map rows back to the requested IDs.
                        string sqlQ =
                            "SELECT s.[fldSubOperationID], s.[fldSubOperationTransactionID], pt.[fldProductTypeDescription], s.[fldSubOperationDate] "
                            + "FROM [SUBOPERATION] AS s "
                            + " INNER JOIN [PRODUCTTYPE] AS pt ON s.[fldProductTypeID]=pt.[fldProductTypeID] "
                            + "WHERE s.[fldSubOperationTransactionID] IN (" + string.Join(", ", astrParams) + ")";

                        using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection))
                        {
                            for (int i = 0; i < lstTransactionIDs.Count; i++)
                            {
                                // Each ID is bound with an explicit BigInt type, keyed by the
                                // placeholder built from the same index.
                                scCommand.Parameters.Add(astrParams[i], SqlDbType.BigInt).Value = lstTransactionIDs[i];
                            }

                            using (SqlDataTableReader daAdapter = new SqlDataTableReader(scCommand))
                            {
                                // The reader's table replaces the empty one created above and is
                                // what the method returns.
                                dtDetails = await daAdapter.GetDataTableAsync();
                            }
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtDetails;
        }
        #endregion

        #region DELETE
        /// <summary>
        /// Delete SubOp record
        /// </summary>
        /// <param name="lngSubOperationID">Serial number being inserted.</param>
        public static Int32 DeleteSubOp(Int64 lngSubOperationID)
        {
            // Starts at 0, then receives the affected-row count from ExecuteNonQuery, which is 0
            // when no row has this ID.
            Int32 intDeleted = 0;

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // Private connection, so the delete takes effect on its own and outside any
                    // caller transaction.
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand("DELETE FROM [SubOperation] WHERE fldSubOperationID = @SubOperationID;", cnn))
                    {
                        // The primary key is bound explicitly as BigInt to match the Int64
                        // argument.
                        cmd.Parameters.Add("@SubOperationID", SqlDbType.BigInt).Value = lngSubOperationID;
                        intDeleted = cmd.ExecuteNonQuery();
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intDeleted;
        }

        /// <summary>
        /// Delete SubOp record
        /// </summary>
        /// <param name="scConnection">SqlConnection that the query should be associated with.</param>
        /// <param name="stTransaction">SqlTransaction that the query should be associated with.</param>
        /// <param name="lngSubOperationID">Serial number being inserted.</param>
        public static async Task<Int32> DeleteSubOpAsync(
            SqlConnection scConnection, SqlTransaction stTransaction, Int64 lngSubOperationID)
        {
            // No try/catch in this overload, so exceptions from the delete propagate to the caller
            // directly.
            Int32 intDeleted = 0;
            string sqlQ = "DELETE FROM [SubOperation] WHERE fldSubOperationID = @SubOperationID;";
            // Runs inside the caller's transaction, so the deletion is undone if the caller rolls
            // back.
            using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@SubOperationID", SqlDbType.BigInt).Value = lngSubOperationID;
                // The awaited result is the number of rows removed, 0 when the ID is unknown.
                intDeleted = await scCommand.ExecuteNonQueryAsync();
            }
            return intDeleted;
        }

        /// <summary>
        /// Deletes multiple subop table records using SQL Connection.
        /// </summary>
        /// <param name="scConnection">SqlConnection object that the query/command will be associated with.</param>
        /// <param name="lstSubOperationIDs">List of long values representing subop PKs.</param>
        /// <returns>Integer value containing the number of affected rows.</returns>
        public static Int32 DeleteSubOps(SqlConnection scConnection, List<Int64> lstSubOperationIDs)
        {
            Int32 intDeleted = 0;

            try
            {
                // The IDs are joined into the SQL text itself; as Int64 values each one renders as
                // digits, e.g. [5, 9, 12] gives IN (5, 9, 12). An empty list leaves IN () with
                // nothing inside, so at least one ID is needed.
                using (SqlCommand cmd = new SqlCommand("DELETE FROM [SubOperation] WHERE fldSubOperationID IN (" + string.Join(", ", lstSubOperationIDs) + ");", scConnection))
                {
                    // Returns how many of the listed rows were removed; IDs with no row, or
                    // repeated IDs, simply add nothing to the count.
                    intDeleted = cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intDeleted;
        }

        /// <summary>
        /// Deletes multiple subop table records using SQL Connection and associating it with a SQL transaction.
        /// </summary>
        /// <param name="scConnection">SqlConnection object that the query/command will be associated with.</param>
        /// <param name="stTransaction">SqlTransaction object that the query/command will be associated with.</param>
        /// <param name="lstSubOperationIDs">List of long values representing subop PKs.</param>
        /// <returns>Integer value containing the number of affected rows.</returns>
        public static Int32 DeleteSubOps(SqlConnection scConnection, SqlTransaction stTransaction, List<Int64> lstSubOperationIDs)
        {
            Int32 intDeleted = 0;

            try
            {
                // Same text-built IN list as the other DeleteSubOps, but enlisted in
                // stTransaction, so the whole batch of deletions commits or rolls back as one with
                // the caller's work.
                using (SqlCommand cmd = new SqlCommand("DELETE FROM [SubOperation] WHERE fldSubOperationID IN (" + string.Join(", ", lstSubOperationIDs) + ");", scConnection, stTransaction))
                {
                    intDeleted = cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intDeleted;
        }

        /// <summary>
        /// Delete SubOp record by transactionID
        /// </summary>
        /// <param name="lngTransactionID">Transaction ID of the subop to be deleted.</param>
        public static Int32 DeleteSubOpByTransactonID(Int64 lngTransactionID)
        {
            Int32 intDeleted = 0;

            try
            {
                using (SqlConnection cnn = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    cnn.Open();
                    // Deletes by transaction ID rather than by primary key, so every subop row
                    // carrying this transaction ID is removed, and the count can exceed 1.
                    using (SqlCommand cmd = new SqlCommand("DELETE FROM [SubOperation] WHERE fldSubOperationTransactionID = @TransactionID;", cnn))
                    {
                        cmd.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                        // The count returned is the number of subop rows that carried the
                        // transaction ID, 0 when there were none.
                        intDeleted = cmd.ExecuteNonQuery();
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intDeleted;
        }

        /// <summary>
        /// Delete SubOp record by transactionID with custom SqlConnection.
        /// </summary>
        /// <param name="scConnection">SqlConnection that the query should be associated with.</param>
        /// <param name="lngTransactionID">Transaction ID of the subop to be deleted.</param>
        public static Int32 DeleteSubOpByTransactonID(SqlConnection scConnection, Int64 lngTransactionID)
        {
            Int32 intDeleted = 0;

            try
            {
                // Runs on the caller's connection with no transaction; the connection is neither
                // opened nor closed here.
                using (SqlCommand cmd = new SqlCommand("DELETE FROM [SubOperation] WHERE fldSubOperationTransactionID = @TransactionID;", scConnection))
                {
                    cmd.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                    intDeleted = cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intDeleted;
        }

        /// <summary>
        /// Delete SubOp record by transactionID with custom SqlConnection.
        /// </summary>
        /// <param name="scConnection">SqlConnection that the query should be associated with.</param>
        /// <param name="lngTransactionID">Transaction ID of the subop to be deleted.</param>
        public static async Task<Int32> DeleteSubOpByTransactonIDAsync(SqlConnection scConnection, Int64 lngTransactionID)
        {
            Int32 intDeleted = 0;
            string sqlQ = "DELETE FROM [SubOperation] WHERE fldSubOperationTransactionID = @TransactionID;";
            // Async version of the connection overload above, again with no transaction attached;
            // it has no try/catch, so errors reach the caller directly.
            using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection))
            {
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                intDeleted = await scCommand.ExecuteNonQueryAsync();
            }
            return intDeleted;
        }
        #endregion

        #region USER DEFINED
        /// <summary>
        /// Get product type description from subop given the serial number from a pallet.
        /// </summary>
        /// <param name="strConnection">SQL Connection string.</param>
        /// <param name="lngPalletNo">Pallet number to determine product type description from.</param>
        /// <returns>String that contains the product type description of the first serial number inside the pallet.</returns>
        public static String GetProductTypeFromPallet(string strConnection, long lngPalletNo)
        {
            // The empty string is the not-found result, returned when the pallet has no matching
            // row.
            String strProductType = "";

            try
            {
                // Unlike the other methods, the connection string is a parameter, so this lookup
                // can target a database other than MyDeclaration.SQLConnectionString.
                using (SqlConnection cnn = new SqlConnection(strConnection))
                {
                    cnn.Open();
                    // Path through the tables: PalletDetails rows for the pallet give transaction
                    // IDs, each is matched to its SubOperation row, and that row's product type ID
                    // to a description. TOP(1) keeps a single row, and with no ORDER BY the query
                    // does not fix which matching row that is.
                    using (SqlCommand cmd = new SqlCommand("SELECT TOP(1) PRODUCTTYPE.fldProductTypeDescription FROM SubOperation INNER JOIN PalletDetails ON PalletDetails.fldTransactionID = SubOperation.fldSubOperationTransactionID INNER JOIN PRODUCTTYPE ON PRODUCTTYPE.fldProductTypeID = SubOperation.fldProductTypeID WHERE PalletDetails.fldPalletID = @PalletID;", cnn))
                    {
                        // The pallet number is compared with PalletDetails.fldPalletID as a
                        // BigInt.
                        cmd.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngPalletNo;

                        using (SqlDataReader scReader = cmd.ExecuteReader())
                        {
                            try
                            {
                                // HasRows is checked before Read, and only one row is read, in
                                // line with TOP(1).
                                if (scReader.HasRows)
                                {
                                    if (scReader.Read())
                                    {
                                        // The description is taken as text, so whatever the column
                                        // holds is returned as is.
                                        strProductType = scReader["fldProductTypeDescription"].ToString();
                                    }
                                }
                            }
                            finally
                            {
                                scReader.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return strProductType;
        }
        #endregion

        /// <summary>
        /// Get the oldest serial with sub operation ID inside a pallet for stock reading purposes.
        /// </summary>
        /// <param name="scConnection">Sql connection object.</param>
        /// <param name="stTransaction">Sql transaction object.</param>
        /// <param name="strProductCode">String value representing the product code.</param>
        /// <param name="lngPalletLocationID">Long value representing pallet location ID.</param>
        /// <param name="intProductQty">Integer value representing the product qty set inside a pallet.</param>
        /// <returns>List of tuples containing subop ID, transaction ID and net weight.</returns>
        public static List<Tuple<Int64, Int64, Decimal>> GetOldestSerialSubOpID(SqlConnection scConnection, SqlTransaction stTransaction, String strProductCode, Int64 lngPalletLocationID, Int32 intProductQty)
        {
            // Each tuple holds, in order, the subop ID, the transaction ID and the net weight of
            // one qualifying transaction.
            List<Tuple<Int64, Int64, Decimal>> lstValues = new List<Tuple<Int64, Int64, Decimal>>();
            // These three locals are overwritten for every row before being packed into a tuple,
            // so their starting values never reach the list.
            Int64 lngSubOpID = -1;
            Int64 lngTransactionID = -1;
            decimal decWeight = default(Decimal);

            // intProductQty is written into the SQL text as TOP(n): with 3 it becomes SELECT
            // TOP(3), returning at most three rows, with 0 it returns none, and a negative value
            // is not a valid TOP count for SQL Server. Ordering by ascending fldTransactionID puts
            // the lowest IDs, treated here as the oldest, first.
            string sqlQ = "SELECT TOP(" + intProductQty.ToString() + ") " +
            "so.[fldSubOperationID], " +
            "t.[fldTransactionID], " +
            "t.[fldTransactionNetWeight] " +
            "FROM [TRANSACTION] t " +
            "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
            "INNER JOIN [SubOperation] so ON so.[fldSubOperationTransactionID] = t.[fldTransactionID]" +
            " WHERE t.[fldProductCode] = @ProductCode " +
            "AND t.[fldTransactionSold] = 1 " +
			"AND ISNULL(t.[StockQty], 0) = 0 " +
            "AND ta.[fldPalletLocationID] = @PalletLocationID " +
            "ORDER BY t.[fldTransactionID] ASC;";

            try
            {
                // Runs inside the caller's transaction, so the rows picked reflect changes the
                // caller has made but not yet committed.
                using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection, stTransaction))
                {
                    // The bound values select product code and pallet location, while the sold
                    // flag and the null-or-zero StockQty test are fixed in the text. Because of
                    // the INNER JOINs, a transaction with no TransactionAdditional or SubOperation
                    // row is never returned, and one with several SubOperation rows appears once
                    // for each.
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                    scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;
                    using (SqlDataReader scReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (scReader.HasRows)
                            {
                                // Rows are added in the query's ascending transaction ID order, so
                                // the first tuple is always the lowest transaction ID.
                                while (scReader.Read())
                                {
                                    // Each column is read as text and parsed by the Converters
                                    // helpers; the subop ID is the key that DeleteSubOp and
                                    // UpdateSubOp accept.
                                    lngSubOpID = Helpers.Converters.ConvertToLong(scReader["fldSubOperationID"].ToString());
                                    lngTransactionID = Helpers.Converters.ConvertToLong(scReader["fldTransactionID"].ToString());
                                    // The weight is the transaction's net weight from TRANSACTION,
                                    // not the subop's own fldSubOperationWeight.
                                    decWeight = Helpers.Converters.ConvertToDecimal(scReader["fldTransactionNetWeight"].ToString());
                                    lstValues.Add(new Tuple<Int64, Int64, decimal>(lngSubOpID, lngTransactionID, decWeight));
                                }
                            }
                        }
                        finally
                        {
                            scReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstValues;
        }

        /// <summary>
        /// Get the oldest serial with sub operation ID inside a pallet for stock reading purposes.
        /// </summary>
        /// <param name="scConnection">Sql connection object.</param>
        /// <param name="stTransaction">Sql transaction object.</param>
        /// <param name="strProductCode">String value representing the product code.</param>
        /// <param name="lngPalletLocationID">Long value representing pallet location ID.</param>
        /// <param name="intProductQty">Integer value representing the product qty set inside a pallet.</param>
        /// <returns>List of tuples containing sub op ID, transaction ID and net weight.</returns>
        public static async Task<List<Tuple<Int64, Int64, Decimal>>> GetOldestTransactionsSubOpIDAsync(SqlConnection scConnection, SqlTransaction stTransaction, String strProductCode, Int64 lngPalletLocationID, Int32 intProductQty)
        {
            List<Tuple<Int64, Int64, Decimal>> lstValues = new List<Tuple<Int64, Int64, Decimal>>();
            Int64 lngSubOpID = -1;
            Int64 lngTransactionID = -1;
            decimal decWeight = default(Decimal);

            // Same TOP(n) text and joins as GetOldestSerialSubOpID, but without the
            // ISNULL(StockQty, 0) = 0 condition, so sold transactions at the location are returned
            // whatever their StockQty.
            string sqlQ = "SELECT TOP(" + intProductQty.ToString() + ") " +
                        "so.[fldSubOperationID], " +
                        "t.[fldTransactionID], " +
                        "t.[fldTransactionNetWeight] " +
                        "FROM [TRANSACTION] t " +
                        "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
                        "INNER JOIN [SubOperation] so ON so.[fldSubOperationTransactionID] = t.[fldTransactionID]" +
                        " WHERE t.[fldProductCode] = @ProductCode " +
                        "AND t.[fldTransactionSold] = 1 " +
                        "AND ta.[fldPalletLocationID] = @PalletLocationID " +
                        "ORDER BY t.[fldTransactionID] ASC;";

            // No try/catch in this method, so errors from the command or the reader reach the
            // caller directly.
            using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;
                // Only opening the reader is awaited; the rows are then pulled with the
                // synchronous Read().
                using (SqlDataReader scReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (scReader.HasRows)
                        {
                            while (scReader.Read())
                            {
                                // The tuple order matches the other two lookups: subop ID,
                                // transaction ID, net weight.
                                lngSubOpID = Helpers.Converters.ConvertToLong(scReader["fldSubOperationID"].ToString());
                                lngTransactionID = Helpers.Converters.ConvertToLong(scReader["fldTransactionID"].ToString());
                                decWeight = Helpers.Converters.ConvertToDecimal(scReader["fldTransactionNetWeight"].ToString());
                                lstValues.Add(new Tuple<Int64, Int64, decimal>(lngSubOpID, lngTransactionID, decWeight));
                            }
                        }
                    }
                    finally
                    {
                        scReader.Close();
                    }
                }
            }

            return lstValues;
        }

        /// <summary>
        /// Get the oldest serial with sub operation ID inside a pallet for stock reading purposes.
        /// </summary>
        /// <param name="scConnection">Sql connection object.</param>
        /// <param name="stTransaction">Sql transaction object.</param>
        /// <param name="strProductCode">String value representing the product code.</param>
        /// <param name="lngPalletLocationID">Long value representing pallet location ID.</param>
        /// <param name="intProductQty">Integer value representing the product qty set inside a pallet.</param>
        /// <returns>List of tuples containing subop ID, transaction ID and net weight.</returns>
        public static async Task<List<Tuple<Int64, Int64, Decimal>>> GetOldestSerialSubOpIDAsync(SqlConnection scConnection, SqlTransaction stTransaction, String strProductCode, Int64 lngPalletLocationID, Int32 intProductQty)
        {
            List<Tuple<Int64, Int64, Decimal>> lstValues = new List<Tuple<Int64, Int64, Decimal>>();
            Int64 lngSubOpID = -1;
            Int64 lngTransactionID = -1;
            decimal decWeight = default(Decimal);

            // Identical query to GetOldestSerialSubOpID, including the StockQty filter; e.g.
            // intProductQty 5 yields SELECT TOP(5) and at most five tuples.
            string sqlQ = "SELECT TOP(" + intProductQty.ToString() + ") " +
            "so.[fldSubOperationID], " +
            "t.[fldTransactionID], " +
            "t.[fldTransactionNetWeight] " +
            "FROM [TRANSACTION] t " +
            "INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] " +
            "INNER JOIN [SubOperation] so ON so.[fldSubOperationTransactionID] = t.[fldTransactionID]" +
            " WHERE t.[fldProductCode] = @ProductCode " +
            "AND t.[fldTransactionSold] = 1 " +
			"AND ISNULL(t.[StockQty], 0) = 0 " +
            "AND ta.[fldPalletLocationID] = @PalletLocationID " +
            "ORDER BY t.[fldTransactionID] ASC;";

            // Caller's connection and transaction, neither opened, committed nor closed here, and
            // no try/catch around the work.
            using (SqlCommand scCommand = new SqlCommand(sqlQ, scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;
                scCommand.Parameters.Add("@PalletLocationID", SqlDbType.BigInt).Value = lngPalletLocationID;
                using (SqlDataReader scReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (scReader.HasRows)
                        {
                            // Rows are read synchronously after the awaited open, in ascending
                            // transaction ID order.
                            while (scReader.Read())
                            {
                                lngSubOpID = Helpers.Converters.ConvertToLong(scReader["fldSubOperationID"].ToString());
                                lngTransactionID = Helpers.Converters.ConvertToLong(scReader["fldTransactionID"].ToString());
                                decWeight = Helpers.Converters.ConvertToDecimal(scReader["fldTransactionNetWeight"].ToString());
                                lstValues.Add(new Tuple<Int64, Int64, Decimal>(lngSubOpID, lngTransactionID, decWeight));
                            }
                        }
                    }
                    finally
                    {
                        scReader.Close();
                    }
                }
            }

            return lstValues;
        }

        /// <summary>
        /// Get subop ID of a serial number.
        /// </summary>
        /// <param name="scConnection">SQL connection object</param>
        /// <param name="strTransactionID">Transaction ID or serial number</param>
        /// <returns>Long value representing sub op ID</returns>
        public static Int64 GetSubOpID(SqlConnection scConnection, string strTransactionID)
        {
            // -1 is returned when no SubOperation row carries this transaction ID.
            Int64 lngSubOpID = -1;

            // Runs on the caller's connection with no transaction; if several rows share the
            // transaction ID, only the first one the reader returns is used, and with no ORDER BY
            // the query does not fix which.
            using (SqlCommand scCommand = new SqlCommand("SELECT fldSubOperationID FROM [SubOperation] WHERE fldSubOperationTransactionID = @fldSubOperationTransactionID", scConnection))
            {
                // The transaction ID is bound as the string passed in, as in CheckSerialNoIsSubOp.
                scCommand.Parameters.Add(new SqlParameter("@fldSubOperationTransactionID", strTransactionID));
                using (SqlDataReader scReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (scReader.HasRows)
                        {
                            if (scReader.Read())
                            {
                                // The key is read as text and parsed by Converters.ConvertToLong
                                // into the returned value.
                                lngSubOpID = Helpers.Converters.ConvertToLong(scReader["fldSubOperationID"].ToString());
                            }
                        }
                    }
                    finally
                    {
                        scReader.Close();
                    }
                }
            }

            return lngSubOpID;
        }

        /// <summary>
        /// Runs a SQL statement kept as a string in the Xamarin.Forms application resources under
        /// the key SubopWasteDefault, on the caller's connection with no transaction, and returns
        /// the affected-row count. What the statement changes is defined where that resource is
        /// set, not in this class.
        /// </summary>
        public static async Task<int> SetSubopWasteDefaultAsync(SqlConnection scConnection)
        {
            int affected = 0;
            // Application.Current must exist, as it does in a running app, and the resource must
            // be present before this lookup works; its value is turned into text with ToString.
            string strQuery = global::Xamarin.Forms.Application.Current.Resources["SubopWasteDefault"].ToString();
            using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
            {
                // The count comes back as whatever the resource statement reports as affected
                // rows, which can be 0 when it changes nothing.
                affected = await scCommand.ExecuteNonQueryAsync();
            }
            return affected;
        }
    }
}
