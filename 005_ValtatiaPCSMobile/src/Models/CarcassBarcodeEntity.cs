/*
 * A plain data holder for one carcass barcode: the full scanned text alongside the separate values
 * taken from it, with no behaviour of its own.
 */
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Models
{
    public class CarcassBarcodeEntity
    {
        public string FullBarcode { get; set; }
        public string CarcassEANBarcode { get; set; }
        public string CarcassProductCode { get; set; }
        public decimal CarcassWeight { get; set; }

        /// <summary>
        /// Nullable, so a missing date can be stored as null rather than as a default DateTime.
        /// </summary>
        public System.Nullable<System.DateTime> CarcassDate { get; set; }

        public string CarcassKillNumber { get; set; }

        public string GradeCode { get; set; }
    }
}
