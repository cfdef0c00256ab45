using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Log of returned cartons (PCS database, table ProductReturn): which carton came back, from
    /// which order, when, on which device, and what was done with it.
    /// </summary>
    public class DBSQLProductReturn : DBSQLGeneral
    {
        const string CREATE_TABLE = "CREATE TABLE [ProductReturn] ([ProductReturnID] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, [ProductReturnDateTime] DATETIME NULL, [OrderID] INT NULL, [fldProductCode] NVARCHAR(100) NULL, [fldTransactionID] BIGINT NULL, [ProductReturnNote] NVARCHAR(MAX) NULL, [ProductReturnDevice] NVARCHAR(100) NULL);";

        /// <summary>
        /// Adds one return (intOrderID -1 when the carton came back without an order) and returns
        /// the number of rows added. The table is created the first time.
        /// </summary>
        public static int Insert(SqlConnection scConnection, int intOrderID, string strProductCode, long lngTransactionID, string strNote)
        {
            if (!TableExists(scConnection, "ProductReturn"))
            {
                using (SqlCommand scCommand = new SqlCommand(CREATE_TABLE, scConnection))
                {
                    scCommand.ExecuteNonQuery();
                }
            }

            using (SqlCommand scCommand = new SqlCommand("INSERT INTO [ProductReturn] ([ProductReturnDateTime], [OrderID], [fldProductCode], [fldTransactionID], [ProductReturnNote], [ProductReturnDevice]) VALUES (@DateTime, @OrderID, @ProductCode, @TransactionID, @Note, @Device);", scConnection))
            {
                scCommand.Parameters.Add("@DateTime", SqlDbType.DateTime).Value = DateTime.Now;
                scCommand.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID;
                scCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode ?? string.Empty;
                scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngTransactionID;
                scCommand.Parameters.Add("@Note", SqlDbType.NVarChar).Value = strNote ?? string.Empty;
                scCommand.Parameters.Add("@Device", SqlDbType.NVarChar).Value = AppSettings.Instance.DeviceName ?? string.Empty;
                return scCommand.ExecuteNonQuery();
            }
        }
    }
}
