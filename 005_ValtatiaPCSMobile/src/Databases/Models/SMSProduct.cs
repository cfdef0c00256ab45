/*
 * A plain data class: the SQLite library maps each public property to a column of the same name in
 * the local table.
 */
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// A product of the sales (SMS) database, cached with the columns DBSQLSMSProduct reads.
    /// </summary>
    public class SMSProduct
    {
        /// <summary>
        /// ProductID is the table's primary key, so the cache holds at most one row per product.
        /// </summary>
        [PrimaryKey]
        public int ProductID { get; set; }
        public string ProductPLUCode { get; set; } = string.Empty;
        public string ProductDescription { get; set; } = string.Empty;
        public string ProductEANBarcode { get; set; } = string.Empty;
        public decimal ProductPrice { get; set; }
        public bool ProductInactive { get; set; }
        public bool ProductWeightBased { get; set; }
        public int ProductLocationID { get; set; }
        public decimal ProductWeight { get; set; }
        public string ProductTypeOrder { get; set; } = string.Empty;
        public decimal ProductCost { get; set; }
    }
}
