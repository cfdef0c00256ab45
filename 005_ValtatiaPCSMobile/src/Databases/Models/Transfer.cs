/*
 * Plain data holder for a product transfer between two locations, tied to a sales order, with
 * requested, picked, exported and to-transfer quantities and with completion and export flags; it
 * has no database code, and nothing here keeps the quantities consistent.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Transfer
    {
        public Guid TransferID { get; set; }
        public DateTime TransferDate { get; set; }
        public string ProductCode { get; set; }
        public string SalesOrderNumber { get; set; }
        public string TransferFromLocation { get; set; }
        public string TransferToLocation { get; set; }
        public decimal TransferRequestQty { get; set; }
        public decimal TransferPickedQty { get; set; }
        public decimal TransferExportedQty { get; set; }
        public bool TransferCompleted { get; set; }
        public bool TransferExported { get; set; }
        public decimal QtyToTransfer { get; set; }

        public Transfer()
        {
        }
    }
}
