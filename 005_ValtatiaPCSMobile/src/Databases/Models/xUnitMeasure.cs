using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// How many units one order unit of a product holds (xUnitMeasure table), cached by product
    /// code.
    /// </summary>
    public class xUnitMeasure
    {
        [PrimaryKey]
        public string ProductCode { get; set; } = string.Empty;
        public decimal UnitMeasureQty { get; set; }
        /// <summary>
        /// The unit the product is ordered in (e.g. CTN), and its order price.
        /// </summary>
        public string UnitMeasureParent { get; set; } = string.Empty;
        public decimal UnitMeasureOrder { get; set; }
    }
}
