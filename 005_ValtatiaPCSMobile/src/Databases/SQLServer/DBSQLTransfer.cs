/*
 * Reads and adjusts rows of the SQL Server [Transfer] table, where each row asks for a quantity of
 * one product to be moved from one location to another. The read methods all select rows that are
 * not completed and still have a positive remaining quantity, computed as TransferRequestQty minus
 * TransferPickedQty minus TransferExportedQty and returned as QtyToTransfer. They filter on an
 * exact product code and on location substrings, and sort by TransferDate from oldest to newest.
 * Each read comes in two forms: one opens and closes its own connection from
 * MyDeclaration.SQLConnectionString, and the other runs on a connection the caller passes in. The
 * two update methods take a caller's connection and raise or lower TransferPickedQty, which moves
 * a row's QtyToTransfer down or up for later reads.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Stateless holder of static query and update methods; the only shared input is the connection
    /// string read from MyDeclaration by the overloads that build their own connection.
    /// </summary>
    public class DBSQLTransfer
    {
        /// <summary>
        /// Returns every open transfer of one product whose from and to locations contain the given
        /// texts, oldest TransferDate first, opening a dedicated connection for the call. An empty
        /// list, never null, comes back when no row qualifies.
        /// </summary>
        public static List<Transfer> GetTransferList(string strProductCode, string strTransferFromLocation, string strTransferToLocation)
        {
            // Stays empty unless the reader yields rows, so callers can test Count instead of
            // checking for null.
            List<Transfer> lstTransfer = new List<Transfer>();
            // A row is included only while work remains: with Request 10, Picked 4 and Exported 3
            // the remaining quantity is 3 and the row appears; with Picked 7 and Exported 3 it is
            // 0 and the row is left out even though TransferCompleted is still 0. ORDER BY without
            // a direction sorts ascending, the same order the other list queries ask for
            // explicitly.
            string strSQL = "SELECT [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation AND  [TransferToLocation] LIKE @TransferToLocation  ORDER BY [TransferDate]";
            try
            {
                // The connection is created and owned here, so it is disposed when the using block
                // ends even if a statement inside throws.
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        // Product code is compared with equality, not LIKE, so only that exact
                        // code matches.
                        scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                        // Wrapping the value in % makes it a contains-match: "A1" becomes "%A1%"
                        // and matches "A1" as well as "BA12". An empty or null argument yields
                        // "%%", which matches any non-null location. Any % or _ typed into the
                        // argument also acts as a LIKE wildcard.
                        scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                        // The destination filter works the same contains-match way, so passing an
                        // empty string drops the destination restriction in practice.
                        scCommand.Parameters.Add(new SqlParameter("@TransferToLocation", "%" + strTransferToLocation + "%"));
                        using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // When the query returns nothing the loop is skipped and the empty
                                // list is returned.
                                if (scDataReader.HasRows)
                                {
                                    while (scDataReader.Read())
                                    {
                                        // Each column is read by name, so the column aliases in
                                        // the SELECT must stay in step with these keys. The ID is
                                        // parsed from the column's text form, so a value whose
                                        // text is not a GUID makes the Guid constructor throw and
                                        // the whole call fail.
                                        Transfer objTransfer = new Transfer
                                        {
                                            TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                            TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                            ProductCode = scDataReader["ProductCode"].ToString(),
                                            SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                            TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                            TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                            TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                            TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                            TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                            TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                            TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                            QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                        };
                                        // Rows are appended in the order the reader returns them,
                                        // which keeps the list oldest first.
                                        lstTransfer.Add(objTransfer);
                                    }
                                }
                            }
                            finally
                            {
                                // The reader is closed in finally so it is released even if
                                // building a Transfer throws partway through the rows.
                                scDataReader.Close();
                            }
                        }
                    }
                    // Redundant with the using block's disposal, but it makes the close happen
                    // before the list is returned.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Any failure is rethrown to the caller; the partly filled list is discarded and
                // nothing is returned.
                throw ex;
            }

            // Reached only when the query and every row conversion succeeded.
            return lstTransfer;
        }

        /// <summary>
        /// Returns the single oldest open transfer for the product and location texts, or null when
        /// none qualifies, using a connection it opens and closes itself.
        /// </summary>
        public static Transfer GetOldestTransfer(string strProductCode, string strTransferFromLocation, string strTransferToLocation)
        {
            // Null is the no-match result, so callers must check for it before use.
            Transfer objTransfer = null;
            // TOP(1) together with ORDER BY [TransferDate] ASC picks the earliest dated open row.
            // If two rows share the earliest date, which of them comes back is not fixed by the
            // query.
            string strSQL = "SELECT TOP(1) [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation AND [TransferToLocation] LIKE @TransferToLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // Opened here because this overload receives no connection from the caller.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                        // Same contains-match as the list methods, so the chosen row can sit at
                        // any location whose name includes the given text.
                        scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                        scCommand.Parameters.Add(new SqlParameter("@TransferToLocation", "%" + strTransferToLocation + "%"));
                        using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // The && short-circuits, so Read is called only when rows exist,
                                // and at most one row is read.
                                if (scDataReader.HasRows && scDataReader.Read())
                                {
                                    // Mapping matches the list methods field for field, so a
                                    // Transfer from either path carries the same values, including
                                    // the computed QtyToTransfer.
                                    objTransfer = new Transfer
                                    {
                                        TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                        TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                        ProductCode = scDataReader["ProductCode"].ToString(),
                                        SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                        TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                        TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                        TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                        TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                        TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                        TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                        TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                        QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                    };
                                }
                            }
                            finally
                            {
                                // Closing the reader before the connection keeps the same cleanup
                                // order as the other methods.
                                scDataReader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Exceptions from opening, querying or converting reach the caller unchanged in
                // type; null is not returned on error.
                throw ex;
            }
            // Either the mapped earliest row or the null set at the start.
            return objTransfer;
        }

        /// <summary>
        /// Returns all open transfers matching product, from and to texts, oldest first, on its own
        /// connection. Its output equals GetTransferList's for the same arguments, since the
        /// filters and the ascending date order are the same.
        /// </summary>
        public static List<Transfer> GetOldestTransfers(string strProductCode, string strTransferFromLocation, string strTransferToLocation)
        {
            List<Transfer> lstTransfer = new List<Transfer>();
            // No TOP here, so every qualifying row is returned; the first element equals what
            // GetOldestTransfer gives for the same arguments, unless dates tie.
            string strSQL = "SELECT [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation AND [TransferToLocation] LIKE @TransferToLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // A fresh connection per call means the rows read here are not tied to any
                    // later update the caller makes on another connection.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                        scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                        // Empty or null destination text becomes "%%" and so accepts every
                        // non-null destination.
                        scCommand.Parameters.Add(new SqlParameter("@TransferToLocation", "%" + strTransferToLocation + "%"));
                        using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // An empty result leaves the list empty rather than null.
                                if (scDataReader.HasRows)
                                {
                                    while (scDataReader.Read())
                                    {
                                        Transfer objTransfer = new Transfer
                                        {
                                            TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                            TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                            ProductCode = scDataReader["ProductCode"].ToString(),
                                            SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                            TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                            TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                            TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                            TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                            TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                            TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                            TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                            QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                        };
                                        // Added in reader order, so index 0 is the oldest matching
                                        // transfer.
                                        lstTransfer.Add(objTransfer);
                                    }
                                }
                            }
                            finally
                            {
                                // Released in finally even when a conversion fails on one of the
                                // rows.
                                scDataReader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Failures propagate; the caller never sees a partial list.
                throw ex;
            }
            return lstTransfer;
        }

        /// <summary>
        /// Same query and result as the three-argument GetOldestTransfers, but it runs on the
        /// caller's connection. This method neither opens nor closes that connection, so it must
        /// already be open and stays open for the caller to reuse.
        /// </summary>
        public static List<Transfer> GetOldestTransfers(SqlConnection cnn, string strProductCode, string strTransferFromLocation, string strTransferToLocation)
        {
            List<Transfer> lstTransfer = new List<Transfer>();
            // Identical text to the self-connecting overload, so both overloads return the same
            // rows for the same arguments when the data is the same.
            string strSQL = "SELECT [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation AND [TransferToLocation] LIKE @TransferToLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                // Only the command is disposed here; the connection belongs to the caller.
                using (SqlCommand scCommand = new SqlCommand(strSQL, cnn))
                {
                    scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                    scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                    scCommand.Parameters.Add(new SqlParameter("@TransferToLocation", "%" + strTransferToLocation + "%"));
                    // Each call opens one reader on the shared connection and closes it before
                    // returning.
                    using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // No rows means an empty list comes back, and the caller's connection
                            // is left as it was.
                            if (scDataReader.HasRows)
                            {
                                while (scDataReader.Read())
                                {
                                    Transfer objTransfer = new Transfer
                                    {
                                        TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                        TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                        ProductCode = scDataReader["ProductCode"].ToString(),
                                        SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                        TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                        TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                        TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                        TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                        TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                        TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                        TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                        QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                    };
                                    // Appended in ascending TransferDate order.
                                    lstTransfer.Add(objTransfer);
                                }
                            }
                        }
                        finally
                        {
                            // The reader must be finished before the caller runs another command,
                            // such as UpdateTransferPickedQty, on the same connection; closing it
                            // in finally ensures that even after an error.
                            scDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Rethrown without touching the connection, so the caller decides whether to keep
                // using it.
                throw ex;
            }
            // Empty list when nothing matched; never null.
            return lstTransfer;
        }

        /// <summary>
        /// Oldest single open transfer for product, from and to texts, run on the caller's already
        /// open connection, returning null when none qualifies. It suits a read-then-update
        /// sequence in which the returned TransferID is passed to UpdateTransferPickedQty on the
        /// same connection.
        /// </summary>
        public static Transfer GetOldestTransfer(SqlConnection scConnection, string strProductCode, string strTransferFromLocation, string strTransferToLocation)
        {
            Transfer objTransfer = null;
            // The same TOP(1) ascending-date query as the self-connecting overload with three
            // filters.
            string strSQL = "SELECT TOP(1) [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation AND [TransferToLocation] LIKE @TransferToLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                // No Open or Close here; the connection's state is the caller's concern.
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                    scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                    scCommand.Parameters.Add(new SqlParameter("@TransferToLocation", "%" + strTransferToLocation + "%"));
                    using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // Reads at most one row; with no rows the result stays null.
                            if (scDataReader.HasRows && scDataReader.Read())
                            {
                                // Built from the one row, with QtyToTransfer showing what was left
                                // before any pick the caller is about to record.
                                objTransfer = new Transfer
                                {
                                    TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                    TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                    ProductCode = scDataReader["ProductCode"].ToString(),
                                    SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                    TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                    TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                    TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                    TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                    TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                    TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                    TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                    QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                };
                            }
                        }
                        finally
                        {
                            // Frees the shared connection for the caller's next command.
                            scDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Propagates failures; objTransfer is not returned in that case.
                throw ex;
            }
            // Null or the oldest qualifying row.
            return objTransfer;
        }

        /// <summary>
        /// Oldest open transfer of the product from a matching source location, with no condition
        /// on the destination, run on the caller's open connection.
        /// </summary>
        public static Transfer GetOldestTransfer(SqlConnection scConnection, string strProductCode, string strTransferFromLocation)
        {
            Transfer objTransfer = null;
            // This query has no TransferToLocation condition at all, so rows with any destination,
            // including a null one, can be chosen; that differs from passing an empty destination
            // to the three-argument form, which needs a non-null destination.
            string strSQL = "SELECT TOP(1) [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                    // Only two parameters are added, matching the two placeholders in this query.
                    scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                    using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // At most one row is read; no rows leave the result null.
                            if (scDataReader.HasRows && scDataReader.Read())
                            {
                                // Same field mapping as the other single-row methods.
                                objTransfer = new Transfer
                                {
                                    TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                    TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                    ProductCode = scDataReader["ProductCode"].ToString(),
                                    SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                    TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                    TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                    TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                    TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                    TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                    TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                    TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                    QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                };
                            }
                        }
                        finally
                        {
                            // Closed so the caller can issue further commands on the connection.
                            scDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors reach the caller; the connection is left to the caller.
                throw ex;
            }
            // Null when nothing qualified.
            return objTransfer;
        }

        /// <summary>
        /// Self-connecting version of the source-only lookup: it opens its own connection, returns
        /// the oldest open row for the product and source text or null, then closes the connection.
        /// </summary>
        public static Transfer GetOldestTransfer(string strProductCode, string strTransferFromLocation)
        {
            Transfer objTransfer = null;
            // Filters on product and source only; the destination is unrestricted.
            string strSQL = "SELECT TOP(1) [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation ORDER BY [TransferDate] ASC;";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // Needed because no connection is passed in to this overload.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                        scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                        using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // Short-circuit keeps Read from running on an empty result.
                                if (scDataReader.HasRows && scDataReader.Read())
                                {
                                    // Populated only when a row was read.
                                    objTransfer = new Transfer
                                    {
                                        TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                        TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                        ProductCode = scDataReader["ProductCode"].ToString(),
                                        SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                        TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                        TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                        TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                        TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                        TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                        TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                        TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                        QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                    };
                                }
                            }
                            finally
                            {
                                // Reader closed before the connection's explicit Close below.
                                scDataReader.Close();
                            }
                        }
                    }
                    // Explicit close before returning; disposal at the end of the using block
                    // would also release it.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Failures propagate instead of yielding null.
                throw ex;
            }

            // Null distinguishes no match from a found transfer.
            return objTransfer;
        }

        /// <summary>
        /// All open transfers for the product from a matching source, any destination, oldest
        /// first, read on the caller's open connection without opening or closing it.
        /// </summary>
        public static List<Transfer> GetOldestTransfers(SqlConnection scConnection, string strProductCode, string strTransferFromLocation)
        {
            List<Transfer> lstTransfer = new List<Transfer>();
            // No TOP and no destination filter, so every open row for the product at a matching
            // source is returned.
            string strSQL = "SELECT [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation  ORDER BY [TransferDate] ASC;";
            try
            {
                // The command borrows the caller's connection; only the command is disposed.
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                    scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                    // One reader at a time on the shared connection; it is closed before return.
                    using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // Empty result gives an empty list.
                            if (scDataReader.HasRows)
                            {
                                while (scDataReader.Read())
                                {
                                    Transfer objTransfer = new Transfer
                                    {
                                        TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                        TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                        ProductCode = scDataReader["ProductCode"].ToString(),
                                        SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                        TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                        TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                        TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                        TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                        TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                        TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                        TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                        QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                    };
                                    // Kept in ascending date order so callers can work through the
                                    // list oldest first.
                                    lstTransfer.Add(objTransfer);
                                }
                            }
                        }
                        finally
                        {
                            // Releases the connection for the caller's next command even on error.
                            scDataReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions pass to the caller and no partial list is returned.
                throw ex;
            }

            // Never null.
            return lstTransfer;
        }

        /// <summary>
        /// Self-connecting form of the source-only list: it opens a connection, collects every open
        /// transfer of the product at a matching source, oldest first, and closes the connection.
        /// </summary>
        public static List<Transfer> GetOldestTransfers(string strProductCode, string strTransferFromLocation)
        {
            List<Transfer> lstTransfer = new List<Transfer>();
            // Same filters as the shared-connection source-only list, so both return the same rows
            // for the same data.
            string strSQL = "SELECT [TransferID], [TransferDate], [ProductCode], [SalesOrderNumber], [TransferFromLocation], [TransferToLocation], [TransferRequestQty], [TransferPickedQty], [TransferExportedQty], [TransferCompleted], [TransferExported], ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) AS [QtyToTransfer] FROM [Transfer] WHERE TransferCompleted=0 AND ([TransferRequestQty]-[TransferPickedQty]-[TransferExportedQty]) > 0 AND [ProductCode]=@ProductCode AND [TransferFromLocation] LIKE @TransferFromLocation ORDER BY [TransferDate] ASC;";
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    // Opened here because no connection is supplied.
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add(new SqlParameter("@ProductCode", strProductCode));
                        scCommand.Parameters.Add(new SqlParameter("@TransferFromLocation", "%" + strTransferFromLocation + "%"));
                        // Rows are streamed one at a time and mapped into the list.
                        using (SqlDataReader scDataReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // With no rows the list stays empty.
                                if (scDataReader.HasRows)
                                {
                                    while (scDataReader.Read())
                                    {
                                        Transfer objTransfer = new Transfer
                                        {
                                            TransferID = new Guid(scDataReader["TransferID"].ToString()),
                                            TransferDate = Convert.ToDateTime(scDataReader["TransferDate"]),
                                            ProductCode = scDataReader["ProductCode"].ToString(),
                                            SalesOrderNumber = scDataReader["SalesOrderNumber"].ToString(),
                                            TransferFromLocation = scDataReader["TransferFromLocation"].ToString(),
                                            TransferToLocation = scDataReader["TransferToLocation"].ToString(),
                                            TransferRequestQty = Converters.ConvertToDecimal(scDataReader["TransferRequestQty"].ToString()),
                                            TransferPickedQty = Converters.ConvertToDecimal(scDataReader["TransferPickedQty"].ToString()),
                                            TransferExportedQty = Converters.ConvertToDecimal(scDataReader["TransferExportedQty"].ToString()),
                                            TransferCompleted = Converters.ConvertToBoolean(scDataReader["TransferCompleted"].ToString()),
                                            TransferExported = Converters.ConvertToBoolean(scDataReader["TransferExported"].ToString()),
                                            QtyToTransfer = Converters.ConvertToDecimal(scDataReader["QtyToTransfer"].ToString())
                                        };
                                        // Appended oldest first.
                                        lstTransfer.Add(objTransfer);
                                    }
                                }
                            }
                            finally
                            {
                                // Closed even if a row fails to convert.
                                scDataReader.Close();
                            }
                        }
                    }
                    // Closed before returning the collected list.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Failures propagate; the caller gets no list.
                throw ex;
            }
            // An empty or filled list, never null.
            return lstTransfer;
        }

        /// <summary>
        /// Adds a picked amount to one transfer's TransferPickedQty on the caller's open connection
        /// and returns the count that ExecuteNonQuery reports, so 0 tells the caller that no row
        /// had that ID.
        /// </summary>
        public static int UpdateTransferPickedQty(SqlConnection scConnection, Guid guidTransferID, decimal decPickedQty)
        {
            try
            {
                // Stays 0 unless the command runs and reports affected rows.
                int intQty = 0;

                // The addition happens inside the UPDATE on the stored value, not on a value read
                // earlier. For example, Picked 4 plus 3 becomes 7, and with Request 10 and
                // Exported 0 the row's QtyToTransfer drops from 6 to 3. Nothing caps the sum, so
                // once Picked plus Exported reaches Request the row no longer appears in any of
                // the read queries. TransferCompleted is not changed by this statement.
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Transfer] SET [TransferPickedQty] = ([TransferPickedQty] + @TransferPickedQty) WHERE TransferID=@TransferID;", scConnection))
                {
                    // The ID is passed as a typed UniqueIdentifier parameter, matching the Guid
                    // the read methods parse from TransferID.
                    scCommand.Parameters.Add("@TransferID", SqlDbType.UniqueIdentifier).Value = guidTransferID;
                    // A negative amount would lower the picked quantity, since it is added as
                    // given.
                    scCommand.Parameters.Add("@TransferPickedQty", SqlDbType.Decimal).Value = decPickedQty;
                    // The affected-row count becomes the method's result.
                    intQty = scCommand.ExecuteNonQuery();
                }

                // Returned only when the command succeeded.
                return intQty;
            }
            catch (Exception ex)
            {
                // Errors are rethrown; the connection is left open for the caller.
                throw ex;
            }
        }

        /// <summary>
        /// Lowers one transfer's TransferPickedQty by the given amount without letting it go below
        /// zero, on the caller's open connection, and returns the count that ExecuteNonQuery
        /// reports.
        /// </summary>
        public static int ReduceTransferPickedQty(SqlConnection scConnection, Guid guidTransferID, decimal decPickedQty)
        {
            try
            {
                // Remains 0 if the command reports no matched row.
                int intQty = 0;

                // IIF clamps at zero: with Picked 5, reducing by 2 stores 3, while reducing by 8
                // computes -3, which is less than 0, so 0 is stored. Lowering Picked raises
                // QtyToTransfer by the same amount, so a row hidden from the read queries can
                // appear again once its remaining quantity becomes positive, as long as
                // TransferCompleted is still 0.
                using (SqlCommand scCommand = new SqlCommand("UPDATE [Transfer] SET [TransferPickedQty] = IIF(([TransferPickedQty] - @TransferPickedQty) < 0, 0, ([TransferPickedQty] - @TransferPickedQty)) WHERE TransferID=@TransferID;", scConnection))
                {
                    // Typed parameters, matching UpdateTransferPickedQty so both can be used on
                    // the same row.
                    scCommand.Parameters.Add("@TransferID", SqlDbType.UniqueIdentifier).Value = guidTransferID;
                    // Subtracted inside the statement, so the clamp applies to the value stored at
                    // update time.
                    scCommand.Parameters.Add("@TransferPickedQty", SqlDbType.Decimal).Value = decPickedQty;
                    // The count of rows whose TransferID matched becomes the result.
                    intQty = scCommand.ExecuteNonQuery();
                }

                // Returned only after the command completes.
                return intQty;
            }
            catch (Exception ex)
            {
                // Failures are rethrown to the caller, which owns the connection.
                throw ex;
            }
        }
    }
}
