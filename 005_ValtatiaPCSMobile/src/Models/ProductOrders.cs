/*
 * Holds the orders for one product code, both as a list and as a lookup keyed by an integer. Both
 * start out empty.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Models
{
    public class ProductOrders
    {
        public string ProductCode { get; set; } = string.Empty;
        public List<SMSOrder> Orders { get; set; } = new List<SMSOrder>();
        public Dictionary<int, SMSOrder> OrderLookUp = new Dictionary<int, SMSOrder>();
    }
}
