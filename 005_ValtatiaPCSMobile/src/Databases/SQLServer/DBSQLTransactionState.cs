/*
 * Maps transaction state descriptions to their numeric IDs in the TransactionState table and adds
 * new states. GetID and GetIDAsync only look up and return -1 when nothing matches. Insert always
 * adds a row and returns the identity it generated. CheckTransactionStateID does both in one SQL
 * batch, returning the existing ID or creating the state first. As elsewhere, connection-string
 * overloads own their connection, connection-object overloads expect one already open, and
 * GetIDAsync also runs inside the caller's transaction. Errors are passed on to the caller as
 * exceptions.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLTransactionState
    {
        /// <summary>
        /// Get transaction state id from given state and connection
        /// </summary>
        /// <param name="strConnection"></param> Connection string
        /// <param name="strState"></param> Transaction state
        /// <returns></returns>
        public static int GetID(string strConnection, string strState)
        {
            // -1 means no state description matched.
            int intStateID = -1;

            try
            {
                using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // The description is compared with LIKE, so % and _ in strState act as
                    // wildcards; for example, "Stock%" matches any description starting with
                    // "Stock".
                    var SQLSelect = "SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE (fldTransactionStateDescription LIKE @Stock)";

                    using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection))
                    {
                        scCommand.Parameters.Add("@Stock", SqlDbType.NVarChar).Value = strState;

                        using (var drReader = scCommand.ExecuteReader())
                        {
                            // Only the first row is read. When a pattern matches several states,
                            // the rest are ignored, and with no ORDER BY the query does not fix
                            // which match comes first.
                            if (drReader.HasRows && drReader.Read())
                            {
                                // The ID is converted from its string form.
                                intStateID = Converters.ConvertToInteger(drReader["fldTransactionStateID"].ToString());
                            }
                            drReader.Close();
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intStateID;
        }

        /// <summary>
        /// Get transaction state id from given state and connection
        /// </summary>
        /// <param name="scConnection"></param> Connection string
        /// <param name="strState"></param> Transaction state
        /// <returns></returns>
        public static int GetID(Databases.SQLServer.WebService.SqlConnection scConnection, string strState)
        {
            // Same lookup as the connection-string GetID, on a connection the caller has already
            // opened and still owns.
            int intStateID = -1;

            try
            {
                var SQLSelect = "SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE (fldTransactionStateDescription LIKE @Stock)";

                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection))
                {
                    scCommand.Parameters.Add("@Stock", SqlDbType.NVarChar).Value = strState;

                    using (var drReader = scCommand.ExecuteReader())
                    {
                        if (drReader.HasRows && drReader.Read())
                        {
                            intStateID = Converters.ConvertToInteger(drReader["fldTransactionStateID"].ToString());
                        }
                        drReader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intStateID;
        }

        /// <summary>
        /// Get transaction state id from given state and connection
        /// </summary>
        /// <param name="scConnection"></param>
        /// <param name="stTransaction"></param>
        /// <param name="strState"></param>
        /// <returns></returns>
        public async static Task<int> GetIDAsync(Databases.SQLServer.WebService.SqlConnection scConnection, SqlTransaction stTransaction, string strState)
        {
            // -1 is returned when no description matches.
            int intStateID = -1;

            try
            {
                var SQLSelect = "SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE (fldTransactionStateDescription LIKE @Stock)";

                // The command is created with the caller's transaction, so the lookup runs as part
                // of it and can be used between writes of that transaction.
                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection, stTransaction))
                {
                    scCommand.Parameters.Add("@Stock", SqlDbType.NVarChar).Value = strState;

                    using (var drReader = await scCommand.ExecuteReaderAsync())
                    {
                        // The query runs asynchronously, but the first row is read with the
                        // synchronous Read.
                        if (drReader.HasRows && drReader.Read())
                        {
                            intStateID = Converters.ConvertToInteger(drReader["fldTransactionStateID"].ToString());
                        }
                        drReader.Close();
                    }

                }

            }
            catch (Exception e)
            {
                throw e;
            }
            return intStateID;
        }



        /// <summary>
        /// Insert transaction state
        /// </summary>
        /// <param name="strConnection"></param> Connection string
        /// <param name="strState"></param> State Description
        /// <param name="blnActive"></param> State active
        /// <returns></returns>
        public static int Insert(string strConnection, string strState, bool blnActive)
        {
            // Stays -1 only if nothing is assigned; a failed insert is thrown, not returned.
            int intStateID = -1;

            try
            {
                using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
                {
                    scConnection.Open();

                    // An INSERT followed by SELECT SCOPE_IDENTITY() in one batch, so ExecuteScalar
                    // returns the identity value generated by this insert. No existing row is
                    // checked, so inserting the same description twice creates two states.
                    var SQLInsert = "INSERT INTO [TransactionState] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES (@fldTransactionStateDescription, @fldTransactionStateActive); SELECT SCOPE_IDENTITY();";

                    using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLInsert, scConnection))
                    {
                        scCommand.Parameters.Add("@fldTransactionStateDescription", SqlDbType.NVarChar).Value = strState;
                        // The bool is sent as a SQL bit (true becomes 1).
                        scCommand.Parameters.Add("@fldTransactionStateActive", SqlDbType.Bit).Value = blnActive;

                        // The new identity is read through its string form and converted to int.
                        intStateID = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intStateID;
        }

        /// <summary>
        /// Insert transaction state
        /// </summary>
        /// <param name="scConnection"></param> Connection string
        /// <param name="strState"></param> State Description
        /// <param name="blnActive"></param> State active
        /// <returns></returns>
        public static int Insert(Databases.SQLServer.WebService.SqlConnection scConnection, string strState, bool blnActive)
        {
            int intStateID = -1;

            try
            {

                // Same insert-and-return-identity batch as the connection-string Insert, run on
                // the caller's open connection.
                var SQLInsert = "INSERT INTO [TransactionState] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES (@fldTransactionStateDescription, @fldTransactionStateActive); SELECT SCOPE_IDENTITY();";

                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLInsert, scConnection))
                {
                    scCommand.Parameters.Add("@fldTransactionStateDescription", SqlDbType.NVarChar).Value = strState;
                    scCommand.Parameters.Add("@fldTransactionStateActive", SqlDbType.Bit).Value = blnActive;

                    // The returned identity is the new state's ID.
                    intStateID = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intStateID;
        }

        /// <summary>
        /// Function to check transaction state id, will insert if state description doesn't exists
        /// </summary>
        /// <param name="strConnection"></param> Connection string
        /// <param name="strDesc"></param> Transaction state description
        /// <returns></returns>
        public static int CheckTransactionStateID(string strConnection, string strDesc)
        {
            // Exact equality here, not LIKE as in GetID. If the description exists, its ID is
            // selected; otherwise it is inserted as active (1) and SCOPE_IDENTITY() returns the
            // new ID. For example, an unknown "Picked" is inserted on the first call and its ID is
            // returned, and a second call finds that row and returns the same ID.
            var SQLSelect = @"IF EXISTS (SELECT * FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription = @StateDescription) BEGIN SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE fldTransactionStateDescription = @StateDescription; END ELSE BEGIN INSERT INTO [TRANSACTIONSTATE] ([fldTransactionStateDescription],[fldTransactionStateActive]) VALUES (@StateDescription, 1); SELECT SCOPE_IDENTITY(); END;";
            var intResult = -1;

            try
            {
                using (var scConnection = new Databases.SQLServer.WebService.SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection))
                    {
                        scCommand.Parameters.Add("@StateDescription", SqlDbType.NVarChar).Value = strDesc;

                        // Both branches of the batch end in a single-value SELECT, so
                        // ExecuteScalar yields the ID either way.
                        intResult = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }

        /// <summary>
        /// Function to check transaction state id, will insert if state description doesn't exists
        /// </summary>
        /// <param name="scConnection"></param> Connection string
        /// <param name="strDesc"></param> Transaction state description
        /// <returns></returns>
        public static int CheckTransactionStateID(Databases.SQLServer.WebService.SqlConnection scConnection, string strDesc)
        {
            // Same find-or-insert batch as the connection-string overload, run on a connection the
            // caller has opened and still owns.
            var SQLSelect = @"IF EXISTS (SELECT * FROM [TRANSACTIONSTATE] WHERE fldTransactionStateDescription = @StateDescription) BEGIN SELECT fldTransactionStateID FROM TRANSACTIONSTATE WHERE fldTransactionStateDescription = @StateDescription; END ELSE BEGIN INSERT INTO [TRANSACTIONSTATE] ([fldTransactionStateDescription],[fldTransactionStateActive]) VALUES (@StateDescription, 1); SELECT SCOPE_IDENTITY(); END;";
            var intResult = -1;

            try
            {
                using (var scCommand = new Databases.SQLServer.WebService.SqlCommand(SQLSelect, scConnection))
                {
                    scCommand.Parameters.Add("@StateDescription", SqlDbType.NVarChar).Value = strDesc;

                    // The ID returned is either the existing state's or the newly inserted one's.
                    intResult = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intResult;
        }

    }
}
