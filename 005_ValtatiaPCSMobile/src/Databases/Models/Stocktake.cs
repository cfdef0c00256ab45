using System;
using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// One stock count at a location, kept on the device until it is uploaded. Its lines are
    /// StocktakeDetail rows with this ID as StocktakeID.
    /// </summary>
    public class Stocktake
    {
        [PrimaryKey]
        public Guid ID { get; set; }
        public long StocktakeLocationID { get; set; }
        public string StockTakeLocationDescription { get; set; } = string.Empty;
        public int OperatorCode { get; set; }
        public DateTime? DateEntered { get; set; }
        public DateTime DateUploaded { get; set; }
        public DateTime? DateDeleted { get; set; }
        public bool SingleStocktake { get; set; }
        public bool IsDeleted { get; set; }
        public bool IsUploaded { get; set; }
    }
}
