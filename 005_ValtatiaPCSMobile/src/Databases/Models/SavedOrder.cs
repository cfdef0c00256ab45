/*
 * Holds a supplier order's header details as a SQLite row keyed by SavedOrderID. Each new instance
 * gets its own Guid key, an empty note and the local creation time, so a freshly built order
 * already has a unique key and a non-null note.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System;


namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class SavedOrder
    {
        public DateTime OrderDate { get; set; }
        public DateTime OrderRequiredDate { get; set; }
        public DateTime OrderReceivedDate { get; set; }
        public string OrderNumber { get; set; }
        public string OrderInvoiceNumber { get; set; }
        public decimal OrderTemperature { get; set; }
        public string SupplierCode { get; set; }
        public string SupplierName { get; set; }

        #region primary keys
        [PrimaryKey]
        public Guid SavedOrderID { get; set; } = Guid.NewGuid();
        #endregion

        public string OrderNote { get; set; } = "";
        public DateTime DateCreated { get; set; } = DateTime.Now;
    }
}
