using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// A place where stock is counted (StockTakeLocation table), cached locally.
    /// </summary>
    public class StocktakeLocation
    {
        [PrimaryKey]
        public long StockTakeLocationID { get; set; }
        public string StockTakeLocationDescription { get; set; } = string.Empty;
    }
}
