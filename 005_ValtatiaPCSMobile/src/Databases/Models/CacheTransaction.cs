/*
 * Stores one scanned transaction in the local SQLite cache. The fld-prefixed fields hold the
 * transaction details, and the last fields tie the record to an order, to a cached order line and
 * to a pallet.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class CacheTransaction
    {
        /// <summary>
        /// Each new instance gets a fresh GUID as its SQLite key.
        /// </summary>
        [PrimaryKey]
        public Guid CacheTransactionID { get; set; } = Guid.NewGuid();
        public string fldProductCode { get; set; }
        public string fldGradeCode { get; set; }
        public bool fldTransactionFresh { get; set; }
        public string fldPackageCode { get; set; }
        public DateTime fldTransactionDateTime { get; set; }
        public int fldTransactionExpiryOffset { get; set; }
        public DateTime fldTransactionExpiryDate { get; set; }
        public int fldTransactionPieces { get; set; }
        public bool fldTransactionExport { get; set; }
        public bool fldTransactionCarton { get; set; }
        public string fldProductEAN { get; set; }
        public int fldOperatorCode { get; set; }
        public decimal fldTransactionNetWeight { get; set; }
        public string fldTransactionPC { get; set; }
        public long fldBatchID { get; set; }
        public bool fldTransactionSold { get; set; }
        public string fldExternalSerial { get; set; }
        public string fldTransactionCustomer { get; set; }
        public decimal fldTransactionTareWeight { get; set; }
        public string fldTrasnactionNote { get; set; }
        public long fldTransactionStateID { get; set; }
        public decimal fldTransactionPrice { get; set; }
        public string fldTransactionSupplier { get; set; }
        public Guid OrderID { get; set; }
        /// <summary>
        /// This holds the generated key of a CacheOrderDetail, not the OrderDetailID that the
        /// cached line copies.
        /// </summary>
        public Guid CacheOrderDetailID { get; set; }
        public long PalletID { get; set; }
        /// <summary>
        /// A record made without an explicit quantity counts as one item.
        /// </summary>
        public int ProductQty { get; set; } = 1;
        public int ScanOrder { get; set; }
        /// <summary>
        /// This starts false and is set only when a caller asks for it.
        /// </summary>
        public bool RemotePallet { get; set; } = false;
    }
}
