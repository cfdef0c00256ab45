using System;
using System.Collections.Generic;
using System.Data;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The order list of the fulfilled orders screen (SMS database), read as the other order
    /// lists are.
    /// </summary>
    public partial class DBSQLSMSOrder
    {
        /// <summary>
        /// Every order checked out from dtFrom up to (not including) dtTo, newest first.
        /// </summary>
        public static List<SMSOrder> GetOrdersByCheckoutDates(SqlConnection scConnection, DateTime dtFrom, DateTime dtTo)
        {
            return ReadOrders(scConnection, "WHERE o.[OrderCheckoutDate] >= @From AND o.[OrderCheckoutDate] < @To ORDER BY o.[OrderCheckoutDate] DESC, o.[OrderID] DESC;",
                OrderParam("@From", SqlDbType.DateTime, dtFrom), OrderParam("@To", SqlDbType.DateTime, dtTo));
        }
    }
}
