using System;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// One kill in a batch (BatchDetails table): its size, weights and the kill numbers scanned
    /// for it.
    /// </summary>
    public class BatchDetails
    {
        public long BatchDetailsID { get; set; }
        public DateTime BatchDetailsDate { get; set; }
        public long BatchID { get; set; }
        public long KillNumber { get; set; }
        public int BodyNo { get; set; }
        public long SizeID { get; set; }
        public string SizeDescription { get; set; } = string.Empty;
        public decimal BatchDetailsWeight { get; set; }
        public decimal BatchDetailsLeftWeight { get; set; }
        public decimal BatchDetailsRightWeight { get; set; }
        public string BatchDetailsNote { get; set; } = string.Empty;
        public List<string> ScannedKills { get; set; } = new List<string>();
    }
}
