using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Class use to store the inforamtion captured when the PO is taking in stock
    /// </summary>
    public class OrderLineDetails
    {
        /// <summary>
        /// A plain holder with no change notification, so views bound to it do not refresh when
        /// these values are set.
        /// </summary>
        public Batch SelectedBatch  { get; set; } //Batch Details
        public decimal Temperature { get; set; } //Temp
        public DateTime ProdDate { get; set; } //Production Date
        public DateTime ExpDate { get; set; }//Expiry Date
        /// <summary>
        ///Flag if the order line is currently locked
        /// </summary>
        public bool IsOrderLocked { get; set; }

        public OrderLineDetails(){}

    }//end class OrderLineDetails
}
