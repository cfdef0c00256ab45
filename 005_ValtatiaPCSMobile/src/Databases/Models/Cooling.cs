/*
 * SQLite record for one cooling log entry. It holds a cook and batch number, the product, the
 * times and operators for each temperature checkpoint, temperatures at 12 and 24 hours, and two
 * signature images.
 */
using SQLite;
using System;
using System.ComponentModel;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Cooling
    {
        /// <summary>
        /// A fresh Guid is assigned when the object is created, so a new record has a unique key
        /// without further setup; rows loaded from SQLite overwrite it.
        /// </summary>
        [PrimaryKey]
        public Guid CoolingID { get; set; } = Guid.NewGuid();

        [DisplayName("Cook Number")]
        public long CookNumber { get; set; }
        public long BatchNumber{ get; set; }
        public string Product { get; set; }
        public DateTime StartCCP_70C { get; set; }
        public DateTime EndCCP_70C { get; set; }
        public string OperatorProduction { get; set; }
        public byte[] Signature { get; set; }
        public decimal Temp_12h { get; set; }
        public DateTime Time_12h { get; set; }
        public decimal Temp_24h { get; set; }
        public DateTime Time_24h { get; set; }
        public DateTime CCP_52C { get; set; }
        public DateTime CCP_12C{ get; set; }
        public string OperatorPacking { get; set; }
        public byte[] Signature_18 { get; set; }
        public decimal HoldingTime { get; set; }
        public DateTime Time_CCP_52_12C { get; set; }


    }
}
