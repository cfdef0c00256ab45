/*
 * Holds one stock transfer record: the product, its weight and quantity, the stocktake location,
 * pallet and order references, and flags for processing and display. Every member is a plain
 * settable property except CustomerOrderReprint, which is worked out from SalesOrderNo on each
 * read.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class StockTransfer
    {
        public Guid StockTransferID { get; set; }
        public DateTime StockTransferDate { get; set; }
        public decimal TransactionID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public decimal StockTransferWeight { get; set; }
        public int StockTransferQuantity { get; set; }
        public decimal StocktakeLocationID { get; set; }
        public string StocktakeLocation { get; set; }
        public string StockTransferType { get; set; }
        public decimal PalletID { get; set; }
        public Guid GroupingID { get; set; }
        public string StockTransferBatchNote { get; set; }
        public Guid TransferID { get; set; }
        public string SalesOrderNo { get; set; }
        public string PurchaseOrderNo { get; set; }
        public bool CustomerOrderReprint
        {
            get
            {
                // Null, empty or all-space SalesOrderNo gives false and any other text, such as
                // "SO100", gives true; there is no setter, so it cannot be assigned.
                return !string.IsNullOrWhiteSpace(SalesOrderNo);
            }
        }

        public long FromPalletLocationID { get; set; }
        public bool Processed { get; set; }
        public bool HideWeight { get; set; }
    }
}
