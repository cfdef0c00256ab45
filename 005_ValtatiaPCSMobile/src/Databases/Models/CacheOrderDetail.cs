/*
 * Holds one order line cached in local SQLite. It has its own generated key, kept apart from the
 * server's OrderDetailID and OrderID, which it copies along with quantities and location.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class CacheOrderDetail
    {
        /// <summary>
        /// Each new instance gets a fresh GUID, so an insert needs no key set by hand.
        /// </summary>
        [PrimaryKey]
        public Guid CacheOrderDetailID { get; set; } = Guid.NewGuid();
        public Guid OrderDetailID { get; set; }
        public Guid OrderID { get; set; }
        public string ProductCode { get; set; }
        public string OrderDetailItemType { get; set; }
        public decimal OrderDetailQty { get; set; }
        public decimal OrderDetailQtyReceived { get; set; }
        public decimal OrderDetailQtyWeightReceived { get; set; }
        public long LocationID { get; set; }
    }
}
