using System;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The stock transfer insert in the form the stock transfer screen calls.
    /// </summary>
    partial class DBSQLStockTransfer
    {
        /// <summary>
        /// Insert on the caller's connection from plFromPalletLocation, as a transfer of its own (new
        /// TransferID), not complete and with no note, sales order or purchase order.
        /// </summary>
        public static int Insert(SqlConnection scConnection, DateTime dteStockTransferDate, decimal decTransactionID, decimal decStocktakeLocationID, decimal decPalletID, string strStockTransfertype, Guid guidGroupingID, PalletLocation plFromPalletLocation)
        {
            return Insert(scConnection, dteStockTransferDate, decTransactionID, decStocktakeLocationID, decPalletID, strStockTransfertype, guidGroupingID, plFromPalletLocation, Guid.NewGuid());
        }
    }
}
