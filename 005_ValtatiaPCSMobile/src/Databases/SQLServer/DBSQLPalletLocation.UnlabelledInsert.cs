using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The pallet location insert in the form the stock transfer screen calls.
    /// </summary>
    partial class DBSQLPalletLocation
    {
        /// <summary>
        /// Insert of a location without a label. Returns its ID.
        /// </summary>
        public static int Insert(SqlConnection scConnection, string strDesc, bool blnActive)
        {
            return Insert(scConnection, strDesc, blnActive, string.Empty);
        }
    }
}
