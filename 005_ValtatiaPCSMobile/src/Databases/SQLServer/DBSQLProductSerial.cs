/*
 * Reads product serial records from SQL Server and turns each row into a ProductSerial. Each
 * record is a row of the TRANSACTION table joined to PRODUCT, and to TRANSACTIONSTATE in the ID
 * lookups. Lookups go by transaction ID, by transaction ID or the end of an external serial, or by
 * pallet through PalletDetails. Most lookups come in pairs: one form takes a connection string and
 * opens and closes its own connection. The other runs on a connection the caller passes in and
 * never opens or closes it, so opening and closing stay with the caller. Single lookups return
 * null when nothing matches, and list lookups return an empty list.
 */
using System;
using System.Collections.Generic;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

using System.Data;
using Valtatia.PCS.Mobile.Helpers;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Static query methods only. No state is kept between calls, so every call builds its own
    /// command and reader.
    /// </summary>
    class DBSQLProductSerial
    {
        //Get Single Product Serial By ID
        public static ProductSerial GetProductSerialByID(string strConnection, string strSerialNo, string strProductPLU)
        {
            // Stays null when no row matches, and that null is what the caller receives.
            ProductSerial newSerial = null;

            // Any failure while connecting, querying or converting a row is caught and thrown
            // again to the caller, so no partial result is returned.
            try
            {
                //Create object to SQL
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    //open db connection
                    scConnection.Open();

                    // Matches a transaction whose ID equals the parsed serial, or whose external
                    // serial ends with the entered text, but only for the given product code. The
                    // LEFT JOIN keeps a transaction whose state ID has no TRANSACTIONSTATE row.
                    // ISNULL turns an unset sold flag or batch ID into 0 before the values are
                    // converted below.
                    using (SqlCommand scCommand =
                        new SqlCommand("SELECT tr.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                        "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                        "ISNULL(tr.[fldBatchID], 0) as [fldBatchID], ts.[fldTransactionStateDescription] " +
                        "FROM [TRANSACTION] AS tr INNER JOIN [PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                        "LEFT JOIN [TRANSACTIONSTATE] AS ts ON tr.[fldTransactionStateID] = ts.[fldTransactionStateID] " +
                        "WHERE (tr.[fldTransactionID] = @TransactionID OR tr.[fldExternalSerial] LIKE @ExternalSerialNo) AND tr.[fldProductCode] = @ProductCode", scConnection))
                    {
                        //supply parameters
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = Converters.ConvertToLong(strSerialNo);
                        // The leading % makes LIKE a suffix match. For example, an entry of 12345
                        // matches external serials 12345 and AB12345 but not 123456. A % or _
                        // typed inside the entry also acts as a LIKE wildcard.
                        scCommand.Parameters.Add("@ExternalSerialNo", SqlDbType.NVarChar).Value = "%" + strSerialNo;
                        // The product code filter keeps a suffix match on another product's
                        // external serial out of the result.
                        scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductPLU;

                        using (SqlDataReader scReader = scCommand.ExecuteReader())
                        {
                            // Closing the reader in finally means it is closed even when
                            // converting a column throws.
                            try
                            {
                                //holds one item
                                if (scReader.Read())
                                {
                                    // Only the first row is mapped. If several transactions match,
                                    // for example one by ID and others by external serial suffix,
                                    // the rest are ignored. With no ORDER BY, which row comes
                                    // first is left to SQL Server. Weight and dates are converted
                                    // from their text form.
                                    newSerial = new ProductSerial()
                                    {
                                        ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                        ProductCode = scReader["fldProductCode"].ToString(),
                                        ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                        ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                        ProductDescription = scReader["fldProductDescription"].ToString(),
                                        TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"] ?? 0),
                                        TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                        BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString()),
                                        TransactionStateDescription = scReader["fldTransactionStateDescription"].ToString()
                                    };
                                }
                            }
                            finally
                            {
                                //always call Close
                                scReader.Close();
                            }
                        }
                    }

                    //close db
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return object
            return newSerial;
        }
        //Get Single Product Serial By ID
        public static ProductSerial GetProductSerialByID(string strConnection, long lngSerialNo)
        {
            // Stays null when no transaction has this ID. It also stays null when the
            // transaction's state ID has no TRANSACTIONSTATE row, because this query joins the
            // state with an INNER JOIN.
            ProductSerial newSerial = null;

            try
            {
                //Create object to SQL
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    //open db connection
                    scConnection.Open();

                    // Exact match on the transaction ID only, with no product code or external
                    // serial test. At most one transaction is expected.
                    using (SqlCommand scCommand =
                        new SqlCommand("SELECT tr.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                        "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                        "ISNULL(tr.[fldBatchID], 0) as [fldBatchID], ts.fldTransactionStateDescription " +
                        "FROM [TRANSACTION] AS tr INNER JOIN [PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                        "INNER JOIN [TRANSACTIONSTATE] ts ON tr.fldTransactionStateID = ts.fldTransactionStateID " +
                        "WHERE (tr.[fldTransactionID] = @TransactionID)", scConnection))
                    {
                        //supply parameters
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngSerialNo;

                        using (SqlDataReader scReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                //holds one item
                                if (scReader.Read())
                                {
                                    // TransactionSold is converted from the column value as read.
                                    // ISNULL in the query makes an unset flag 0, so it maps to
                                    // false.
                                    newSerial = new ProductSerial()
                                    {
                                        ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                        ProductCode = scReader["fldProductCode"].ToString(),
                                        ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                        ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                        ProductDescription = scReader["fldProductDescription"].ToString(),
                                        TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"]),
                                        TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                        BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString()),
                                        TransactionStateDescription = scReader["fldTransactionStateDescription"].ToString()
                                    };
                                }
                            }
                            finally
                            {
                                //always call Close
                                scReader.Close();
                            }
                        }
                    }

                    //close db
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return object
            return newSerial;
        }
        //Get Single Product Serial By ID
        public static ProductSerial GetProductSerialByID(SqlConnection scConnection, long lngSerialNo)
        {
            // Runs on the caller's connection and never opens or closes it. The caller keeps
            // ownership and must hand it over ready for use. The query and mapping are the same as
            // in the connection string overload above.
            ProductSerial newSerial = null;

            try
            {
                using (SqlCommand scCommand =
                    new SqlCommand("SELECT tr.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                    "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                    "ISNULL(tr.[fldBatchID], 0) as [fldBatchID], ts.fldTransactionStateDescription " +
                    "FROM [TRANSACTION] AS tr INNER JOIN [PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                    "INNER JOIN [TRANSACTIONSTATE] ts ON tr.fldTransactionStateID = ts.fldTransactionStateID " +
                    "WHERE (tr.[fldTransactionID] = @TransactionID)", scConnection))
                {
                    //supply parameters
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngSerialNo;

                    using (SqlDataReader scReader = scCommand.ExecuteReader())
                    {
                        // Closing the reader in finally, even when mapping throws, keeps the
                        // caller's connection from being left with an open reader for its next
                        // command.
                        try
                        {
                            //holds one item
                            if (scReader.Read())
                            {
                                newSerial = new ProductSerial()
                                {
                                    ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                    ProductCode = scReader["fldProductCode"].ToString(),
                                    ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                    ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                    ProductDescription = scReader["fldProductDescription"].ToString(),
                                    TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"]),
                                    TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                    BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString()),
                                    TransactionStateDescription = scReader["fldTransactionStateDescription"].ToString()
                                };
                            }
                        }
                        finally
                        {
                            //always call Close
                            scReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return object
            return newSerial;
        }
        //Get Product Serials By ID
        public static List<ProductSerial> GetProductSerialsByID(string strConnection, string strSerialNo)
        {
            // Gets one entry per matching transaction, in the order the reader returns them. It
            // comes back empty when nothing matches.
            List<ProductSerial> lstResults = new List<ProductSerial>();

            try
            {
                //Create object to SQL
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    //open db connection
                    scConnection.Open();

                    // Unlike the single lookups, there is no product code filter, so one entry can
                    // match transactions of different products. This query also reads
                    // fldTransactionDateTime. The INNER JOIN on TRANSACTIONSTATE drops
                    // transactions whose state ID has no matching state row.
                    using (SqlCommand scCommand =
                        new SqlCommand("SELECT tr.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                        "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                        "ISNULL(tr.[fldBatchID], 0) as [fldBatchID], ts.fldTransactionStateDescription, tr.[fldTransactionDateTime] " +
                        "FROM [TRANSACTION] AS tr INNER JOIN [PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                        "INNER JOIN [TRANSACTIONSTATE] ts ON tr.fldTransactionStateID = ts.fldTransactionStateID " +
                        "WHERE (tr.[fldTransactionID] = @TransactionID OR tr.[fldExternalSerial] LIKE @ExternalSerial)", scConnection))
                    {
                        //supply parameters
                        scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = Converters.ConvertToLong(strSerialNo);
                        // This is the same suffix match as the single lookup. An entry of 777
                        // matches external serials 777 and X0777, and its parsed value is also
                        // compared with the transaction ID.
                        scCommand.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value = "%" + strSerialNo;

                        using (SqlDataReader scReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                //holds list of items
                                while (scReader.Read())
                                {
                                    // TransactionDate is set only by the two GetProductSerialsByID
                                    // overloads, because the other queries do not select
                                    // fldTransactionDateTime.
                                    ProductSerial newSerial = new ProductSerial()
                                    {
                                        ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                        ProductCode = scReader["fldProductCode"].ToString(),
                                        ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                        ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                        ProductDescription = scReader["fldProductDescription"].ToString(),
                                        TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"]),
                                        TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                        BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString()),
                                        TransactionStateDescription = scReader["fldTransactionStateDescription"].ToString(),
                                        TransactionDate = Convert.ToDateTime(scReader["fldTransactionDateTime"].ToString())
                                    };

                                    //add to the list
                                    lstResults.Add(newSerial);
                                }
                            }
                            finally
                            {
                                //always call Close
                                scReader.Close();
                            }
                        }
                    }

                    //close db
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return list of ProductSerial
            return lstResults;
        }
        //Get Product Serials By ID
        public static List<ProductSerial> GetProductSerialsByID(SqlConnection scConnection, string strSerialNo)
        {
            // Runs on the caller's connection without opening or closing it. It returns an empty
            // list when nothing matches.
            List<ProductSerial> lstResults = new List<ProductSerial>();

            try
            {
                // This form uses a LEFT JOIN with ISNULL, so a transaction with no matching state
                // row is still returned, with an empty TransactionStateDescription. The connection
                // string overload above leaves such a transaction out.
                using (SqlCommand scCommand =
                    new SqlCommand("SELECT tr.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                    "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                    "ISNULL(tr.[fldBatchID], 0) as [fldBatchID], ISNULL(ts.fldTransactionStateDescription, '') AS [fldTransactionStateDescription], tr.[fldTransactionDateTime] " +
                    "FROM [TRANSACTION] AS tr INNER JOIN [PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                    "LEFT JOIN [TRANSACTIONSTATE] ts ON tr.fldTransactionStateID = ts.fldTransactionStateID " +
                    "WHERE (tr.[fldTransactionID] = @TransactionID OR tr.[fldExternalSerial] LIKE @ExternalSerial)", scConnection))
                {
                    //supply parameters
                    scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = Converters.ConvertToLong(strSerialNo);
                    scCommand.Parameters.Add("@ExternalSerial", SqlDbType.NVarChar).Value = "%" + strSerialNo;

                    using (SqlDataReader scReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            //holds list of items
                            while (scReader.Read())
                            {
                                // Here the weight and sold flag are parsed from their text form
                                // through the Converters helpers. The other methods in this class
                                // use Convert.ToDecimal and Convert.ToBoolean instead.
                                ProductSerial newSerial = new ProductSerial()
                                {
                                    ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                    ProductCode = scReader["fldProductCode"].ToString(),
                                    ProductWeight = Converters.ConvertToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                    ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                    ProductDescription = scReader["fldProductDescription"].ToString(),
                                    TransactionSold = Converters.ConvertToBoolean(scReader["fldTransactionSold"].ToString()),
                                    TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                    BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString()),
                                    TransactionStateDescription = scReader["fldTransactionStateDescription"].ToString(),
                                    TransactionDate = Convert.ToDateTime(scReader["fldTransactionDateTime"].ToString())
                                };

                                //add to the list
                                lstResults.Add(newSerial);
                            }
                        }
                        finally
                        {
                            //always call Close
                            scReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return list of ProductSerial
            return lstResults;
        }
        //Get Pallet Cartons
        public static List<ProductSerial> GetPalletCartonDetails(string strConnection, long palletNo)
        {
            // Gets one ProductSerial per carton recorded on the pallet. It stays empty when the
            // pallet has no PalletDetails rows.
            List<ProductSerial> lstResults = new List<ProductSerial>();

            try
            {
                //Create object to SQL
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    //open db connection
                    scConnection.Open();

                    // The PalletDetails rows for the pallet are joined to their transactions and
                    // products and sorted newest first by PalletDetailDatetime. The inner joins
                    // drop any detail row whose transaction or product is missing. No state or
                    // transaction date is selected, so TransactionStateDescription and
                    // TransactionDate are not assigned for pallet cartons.
                    using (SqlCommand scCommand =
                        new SqlCommand("SELECT fd.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                        "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                        "ISNULL(tr.[fldBatchID], 0) as [fldBatchID] FROM [PalletDetails] as fd INNER JOIN" +
                        "[TRANSACTION] AS tr ON tr.[fldTransactionID] = fd.[fldTransactionID] INNER JOIN" +
                        "[PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                        "WHERE fd.[fldPalletID] = @PalletID " +
                        "ORDER BY fd.[PalletDetailDatetime] DESC", scConnection))
                    {
                        //supply parameters
                        scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                        // The reader yields rows in the query's newest-first order, and the list
                        // keeps that order.
                        using (SqlDataReader scReader = scCommand.ExecuteReader())
                        {
                            try
                            {
                                // With no rows the loop is skipped and the empty list is returned.
                                if (scReader.HasRows)
                                {
                                    //holds list of items
                                    while (scReader.Read())
                                    {
                                        // The serial comes from PalletDetails.fldTransactionID,
                                        // which the join makes equal to the transaction's own ID.
                                        // ISNULL has already turned an unset sold flag into 0,
                                        // which maps to false.
                                        ProductSerial newItem = new ProductSerial()
                                        {
                                            ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                            ProductCode = scReader["fldProductCode"].ToString(),
                                            ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                            ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                            ProductDescription = scReader["fldProductDescription"].ToString(),
                                            TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"] ?? 0),
                                            TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                            BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString())
                                        };

                                        //add to the list
                                        lstResults.Add(newItem);
                                    }
                                }
                            }
                            finally
                            {
                                //always call Close
                                scReader.Close();
                            }
                        }
                    }

                    //close db
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return list of ProductSerial
            return lstResults;
        }
        /// <summary>
        /// Same pallet lookup as above, but on a caller-supplied connection, which this method
        /// neither opens nor closes.
        /// </summary>
        public static List<ProductSerial> GetPalletCartonDetails(SqlConnection scConnection, long palletNo)
        {
            List<ProductSerial> lstResults = new List<ProductSerial>();

            try
            {
                // The query text matches the connection string overload, so both return cartons in
                // the same newest-first order.
                using (SqlCommand scCommand =
                    new SqlCommand("SELECT fd.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                    "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                    "ISNULL(tr.[fldBatchID], 0) as [fldBatchID] FROM [PalletDetails] as fd INNER JOIN" +
                    "[TRANSACTION] AS tr ON tr.[fldTransactionID] = fd.[fldTransactionID] INNER JOIN" +
                    "[PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                    "WHERE fd.[fldPalletID] = @PalletID " +
                    "ORDER BY fd.[PalletDetailDatetime] DESC", scConnection))
                {
                    //supply parameters
                    scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                    using (SqlDataReader scReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            // An empty pallet skips the loop and gives an empty list.
                            if (scReader.HasRows)
                            {
                                //holds list of items
                                while (scReader.Read())
                                {
                                    // Mapping matches the other pallet methods: no state
                                    // description or transaction date is set.
                                    ProductSerial newItem = new ProductSerial()
                                    {
                                        ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                        ProductCode = scReader["fldProductCode"].ToString(),
                                        ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                        ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                        ProductDescription = scReader["fldProductDescription"].ToString(),
                                        TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"] ?? 0),
                                        TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                        BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString())
                                    };

                                    //add to the list
                                    lstResults.Add(newItem);
                                }
                            }
                        }
                        finally
                        {
                            //always call Close
                            scReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                //pass exception up to the Service
                throw ex;
            }

            //return list of ProductSerial
            return lstResults;
        }
        /// <summary>
        /// Asynchronous form of the pallet lookup on a caller-supplied connection. It has no catch
        /// block, so any error reaches the caller through the returned Task when it is awaited.
        /// </summary>
        public async static Task<List<ProductSerial>> GetPalletCartonDetailsAsync(SqlConnection scConnection, long palletNo)
        {
            List<ProductSerial> lstResults = new List<ProductSerial>();
            // Same query as the synchronous pallet methods: cartons on one pallet, newest first,
            // with no state or date columns.
            string strCommand = "SELECT fd.[fldTransactionID], tr.[fldProductCode], tr.[fldTransactionNetWeight], tr.[fldTransactionExpiryDate], " +
                                "p.[fldProductDescription], ISNULL(tr.[fldTransactionSold], 0) as [fldTransactionSold], tr.[fldTransactionCustomer], " +
                                "ISNULL(tr.[fldBatchID], 0) as [fldBatchID] FROM [PalletDetails] as fd INNER JOIN" +
                                "[TRANSACTION] AS tr ON tr.[fldTransactionID] = fd.[fldTransactionID] INNER JOIN" +
                                "[PRODUCT] AS p ON tr.[fldProductCode] = p.[fldProductCode] " +
                                "WHERE fd.[fldPalletID] = @PalletID " +
                                "ORDER BY fd.[PalletDetailDatetime] DESC";

            // The connection is used as passed in, and opening and closing it are left to the
            // caller.
            using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
            {
                scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = palletNo;

                // Only the start of the query is awaited. The rows are then fetched with Read
                // rather than ReadAsync.
                using (SqlDataReader scReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        // With no rows the list is returned empty.
                        if (scReader.HasRows)
                        {
                            while (scReader.Read())
                            {
                                // Each row is mapped the same way as in the synchronous pallet
                                // methods.
                                ProductSerial newItem = new ProductSerial()
                                {
                                    ProductSerialNo = Converters.ConvertToLong(scReader["fldTransactionID"].ToString()),
                                    ProductCode = scReader["fldProductCode"].ToString(),
                                    ProductWeight = Convert.ToDecimal(scReader["fldTransactionNetWeight"].ToString()),
                                    ProductExpiryDate = Convert.ToDateTime(scReader["fldTransactionExpiryDate"].ToString()),
                                    ProductDescription = scReader["fldProductDescription"].ToString(),
                                    TransactionSold = Convert.ToBoolean(scReader["fldTransactionSold"] ?? 0),
                                    TransactionCustomer = scReader["fldTransactionCustomer"].ToString(),
                                    BatchID = Converters.ConvertToLong(scReader["fldBatchID"].ToString())
                                };

                                //add to the list
                                lstResults.Add(newItem);
                            }
                        }
                    }
                    finally
                    {
                        // The reader is closed even when mapping a row throws, before the
                        // exception leaves the method.
                        scReader.Close();
                    }
                }
            }

            // The list holds the cartons newest first, in the order the query sorted them.
            return lstResults;
        }
    }
}
