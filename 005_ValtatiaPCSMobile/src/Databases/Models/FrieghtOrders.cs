/*
 * Groups order IDs under one freight company description; the list starts empty, so orders can be
 * added straight away.
 */
using System;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class FrieghtOrders
    {
        public string FreightCompanyDescription { get; set; }
        public List<Int64> Orders { get; set; } = new List<Int64>();
    }
}
