/*
 * Links a pallet to an order and one of its lines in the local SQLite cache, under its own
 * generated key.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class CachePallet
    {
        [PrimaryKey]
        public Guid CachePalletID { get; set; } = Guid.NewGuid();
        public long PalletID { get; set; }
        public Guid OrderID { get; set; }
        public Guid OrderDetailID { get; set; }
    }
}
