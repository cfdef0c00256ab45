/*
 * Plain record for one kill, keyed by KillNumber. It holds one group of grading values, such as
 * the DNA barcode, hump height, colours and grade code, and another group with the lot, the kill
 * date, and the total, right-side and left-side weights.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Kill
    {
        public long KillNumber { get; set; }
        
        public string DNABarcode { get; set; }
        public int HumpHeight { get; set; }
        public int EMA { get; set; }
        public int OSS { get; set; }
        public decimal AUSMB { get; set; }
        public int MSAMB { get; set; }
        public string MeatColour { get; set; }
        public int FatColour { get; set; }
        public int RibFat { get; set; }
        public int Rib { get; set; }
        public decimal PHU { get; set; }
        public decimal LoinTemp { get; set; }
        public bool FatDist { get; set; }
        public int HidePullerDamage { get; set; }
        public int FailMisc { get; set; }
        public string GradeCode { get; set; }
        public string PBR { get; set; }
        
        public long LotID { get; set; }
        public DateTime KillDate { get; set; }
        public decimal KillWeight { get; set; }
        public decimal KillRightSideWeight { get; set; }
        public decimal KillLeftSideWeight { get; set; }
    }
}
