/*
 * Plain data record for one lot: its long ID, number and date, breed percentage, a hung-method
 * string and yes/no flags such as HGP and saleyard.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Lot
    {
        public long LotID { get; set; }
        public int LotNumber { get; set; }
        public DateTime LotDate { get; set; }
        public int BreedPercentage { get; set; }
        public bool HGP { get; set; }
        public bool Rinse { get; set; }
        public bool MilkFedVealer { get; set; }
        public string HungMethod { get; set; }
        public bool Saleyard { get; set; }
    }
}
