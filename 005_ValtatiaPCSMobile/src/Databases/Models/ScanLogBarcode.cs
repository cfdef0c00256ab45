/*
 * Stores a scanned barcode, keyed by its text, with its scan log and creation time.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ScanLogBarcode
    {
        [PrimaryKey]
        public string Barcode { get; set; }
        public Guid ScanLogID { get; set; }
        public DateTime Timestamp { get; set; } = DateTime.Now;
    }
}
