/*
 * Plain delivery record with a Guid key, delivery and customer identifiers, truck registration,
 * operator, note, despatch date, and totals for quantity and weight.
 */
using SQLite;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Delivery
    {
        public Guid PrimaryKey { get; set; }

        public long DeliveryID { get; set; }

        public string DeliveryTruckRegNo { get; set; }

        public int OperatorCode { get; set; }

        public long CustomerID { get; set; }

        public string CustomerName { get; set; }

        public string DeliveryNote { get; set; }

        public DateTime DeliveryDespatchDate { get; set; }

        public decimal DeliveryQty { get; set; }

        public decimal DeliveryWeight { get; set; }
    }
}
