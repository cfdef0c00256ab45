/*
 * Finds a product's best-before offset. A frozen product takes the frozen offset from AppSettings
 * without any query; otherwise the offset comes from the ProductExpiry row that matches the
 * product's code, its fresh/frozen state and its package. The three worker overloads differ only
 * in where the connection comes from: a connection string opened and closed here, an open
 * connection from the caller, or the caller's connection plus a transaction. The last overload
 * chooses between the transaction form and the connection-string form. When no expiry row matches,
 * the offset is 0.
 */
using System.Data;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Establishes the db connection with the Product Expiry table
    /// </summary>
    public class DBSQLProductExpiry
    {
        #region methods
        #region best before offset
        /// <summary>
        /// Gets the best before offset
        /// </summary>
        /// <param name="strConnection">Represents the db connection string</param>
        /// <param name="strProductCode">Represents the product code (ean barcode)</param>
        /// <param name="blnIsFrozen">Indicates if the product is frozen</param>
        public static int GetOffset(string strConnection, string strProductCode, bool blnIsFrozen = false)
        {
            // 0 is returned when no expiry row matches.
            int intOffset = 0;

            // A frozen product gets the configured offset straight away, and the database is not
            // touched.
            if (blnIsFrozen)
            {
                return AppSettings.Instance.PurchaseOrderFrozenExpiryOffset;
            }

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();

                // In T-SQL, ^ is bitwise XOR, so fldProductFrozen ^ 1 flips a 0/1 flag: a frozen
                // product (1) matches expiry rows with fldProductFresh 0, and a non-frozen product
                // (0) matches rows with fldProductFresh 1. The package code must match too, so one
                // product code can carry different offsets per package and state.
                using (SqlCommand scCommand = new SqlCommand("SELECT fldProductBestBeforeOffset FROM ProductExpiry INNER JOIN PRODUCT ON ProductExpiry.fldProductCode = PRODUCT.fldProductCode AND ProductExpiry.fldProductFresh = PRODUCT.fldProductFrozen ^ 1 AND ProductExpiry.fldPackageCode = PRODUCT.fldProductPackage WHERE (ProductExpiry.fldProductCode = @ProductCode);", scConnection))
                {
                    scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                    using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                    {
                        try
                        {
                            if (sqlDataReader.HasRows)
                            {
                                if (sqlDataReader.Read())
                                {
                                    // Only the first matching row is used; the stored offset is
                                    // read as text and then converted to an integer by
                                    // Converters.ConvertToInteger.
                                    intOffset = Converters.ConvertToInteger(sqlDataReader["fldProductBestBeforeOffset"].ToString());
                                }
                            }
                        }
                        finally
                        {
                            sqlDataReader.Close();
                        }
                    }
                }

                scConnection.Close();
            }

            return intOffset;
        }

        /// <summary>
        /// Gets the best before offset
        /// </summary>
        /// <param name="scConnection">Represents the sql data connection</param>
        /// <param name="strProductCode">Represents the product code (ean barcode)</param>
        /// <param name="blnIsFrozen">Indicates if the product is frozen</param>
        public static int GetOffset(SqlConnection scConnection, string strProductCode, bool blnIsFrozen = false)
        {
            // Same lookup on a connection the caller owns; it is neither opened nor closed here.
            int intOffset = 0;

            if (blnIsFrozen)
            {
                return AppSettings.Instance.PurchaseOrderFrozenExpiryOffset;
            }

            using (SqlCommand scCommand = new SqlCommand("SELECT fldProductBestBeforeOffset FROM ProductExpiry INNER JOIN PRODUCT ON ProductExpiry.fldProductCode = PRODUCT.fldProductCode AND ProductExpiry.fldProductFresh = PRODUCT.fldProductFrozen ^ 1 AND ProductExpiry.fldPackageCode = PRODUCT.fldProductPackage WHERE (ProductExpiry.fldProductCode = @ProductCode);", scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sqlDataReader.HasRows)
                        {
                            if (sqlDataReader.Read())
                            {
                                intOffset = Converters.ConvertToInteger(sqlDataReader["fldProductBestBeforeOffset"].ToString());
                            }
                        }
                    }
                    finally
                    {
                        sqlDataReader.Close();
                    }
                }
            }

            return intOffset;
        }
        /// <summary>
        /// Same lookup, but the command is enlisted in stTransaction, so it runs as part of the
        /// caller's open transaction on scConnection and can see rows that transaction has written
        /// but not yet committed.
        /// </summary>
        public static int GetOffset(SqlConnection scConnection, SqlTransaction stTransaction, string strProductCode, bool blnIsFrozen = false)
        {
            int intOffset = 0;

            if (blnIsFrozen)
            {
                return AppSettings.Instance.PurchaseOrderFrozenExpiryOffset;
            }

            using (SqlCommand scCommand = new SqlCommand("SELECT fldProductBestBeforeOffset FROM ProductExpiry INNER JOIN PRODUCT ON ProductExpiry.fldProductCode = PRODUCT.fldProductCode AND ProductExpiry.fldProductFresh = PRODUCT.fldProductFrozen ^ 1 AND ProductExpiry.fldPackageCode = PRODUCT.fldProductPackage WHERE (ProductExpiry.fldProductCode = @ProductCode);", scConnection, stTransaction))
            {
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode;

                using (SqlDataReader sqlDataReader = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sqlDataReader.HasRows)
                        {
                            if (sqlDataReader.Read())
                            {
                                // As in the other overloads, only the first matching row sets the
                                // offset.
                                intOffset = Converters.ConvertToInteger(sqlDataReader["fldProductBestBeforeOffset"].ToString());
                            }
                        }
                    }
                    finally
                    {
                        sqlDataReader.Close();
                    }
                }
            }

            return intOffset;
        }
        /// <summary>
        /// Gets the best before offset
        /// </summary>
        /// <param name="strProductCode">Represents the product code (ean barcode)</param>
        /// <param name="blnIsFrozen">Indicates if the product is frozen</param>
        /// <param name="scConnection">Represents the sql data connection</param>
        /// <param name="stTransaction">Represents the sql data transaction</param>
        public static int GetOffset(string strProductCode, bool blnIsFrozen = false, SqlConnection scConnection = null, SqlTransaction stTransaction = null)
        {
            // The transaction form is used only when both arguments are present. A connection
            // passed without a transaction is ignored, and a new connection is opened from the
            // configured connection string.
            if (scConnection != null && stTransaction != null) //insert opration
            {
                return GetOffset(scConnection, stTransaction, strProductCode, blnIsFrozen);
            }
            else //read operation
            {
                // Passing two strings and a bool binds to the connection-string overload, so this
                // call does not come back to the current method.
                return GetOffset(AppSettings.Instance.SQLConnectionString, strProductCode, blnIsFrozen);
            }
        }
        #endregion
        #endregion
    }
}
