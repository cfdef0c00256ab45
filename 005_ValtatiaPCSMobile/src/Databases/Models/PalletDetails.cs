/*
 * Plain data holder linking one pallet to one carton transaction, with its sold flag, timestamp
 * and product code.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PalletDetails
    {
        public Int64 PalletID { get; set; }

        public Int64 TransactionID { get; set; }

        public Boolean PalletCartonSold { get; set; }

        public DateTime PalletDateTime { get; set; }

        public String ProductCode { get; set; }
    }
}
