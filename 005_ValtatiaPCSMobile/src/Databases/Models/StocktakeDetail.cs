/*
 * Kept as a local SQLite row keyed by its own Guid and tied to its count through StocktakeID;
 * Clone gives a copy that can be changed without touching this object.
 */
using System;
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// One scanned line of a Stocktake.
    /// </summary>
    public class StocktakeDetail
    {
        [PrimaryKey]
        public Guid ID { get; set; }
        /// <summary>
        /// Holds the ID of the Stocktake this line belongs to.
        /// </summary>
        public Guid StocktakeID { get; set; }
        public string BarcodeScanned { get; set; } = string.Empty;
        public string OriginalBarcode { get; set; } = string.Empty;
        public string ProductCode { get; set; } = string.Empty;
        public string ProductBarcode { get; set; } = string.Empty;
        public string ProductDescription { get; set; } = string.Empty;
        public decimal Qty { get; set; }
        public decimal Weight { get; set; }
        public string SerialNo { get; set; } = string.Empty;
        public DateTime DateEntered { get; set; }
        public DateTime BarcodeDate { get; set; }
        public bool IsPallet { get; set; }
        public bool AllowEdit { get; set; }
        public bool BrokenCarton { get; set; }

        /// <summary>
        /// Every field is a value type or an immutable string, so the member-wise copy shares
        /// nothing mutable with the original.
        /// </summary>
        public StocktakeDetail Clone()
        {
            return (StocktakeDetail)MemberwiseClone();
        }
    }
}
