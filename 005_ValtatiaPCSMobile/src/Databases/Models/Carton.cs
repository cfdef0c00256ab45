/*
 * Holds one carton in local SQLite under a generated GUID, with the product, time, net weight and
 * location copied from a transaction.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Carton
    {
        [PrimaryKey]
        public Guid CartonID { get; set; } = Guid.NewGuid();
        /// <summary>
        /// A numeric transaction ID, separate from the carton's own GUID key.
        /// </summary>
        public long TransactionID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public DateTime TransactionDateTime { get; set; }
        public decimal TransactionNetWeight { get; set; }
        public long LocationID { get; set; }
    }
}
