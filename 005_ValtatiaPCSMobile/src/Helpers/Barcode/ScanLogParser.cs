/*
 * Parses a comma-separated scan log barcode. A single value is read as a GUID. Two values take the
 * first as a GUID and ignore the second. Three or more values are read as order ID, yyMMdd date,
 * machine name and optional type, with HasScanLogID false. Malformed parts make Guid.Parse,
 * Convert.ToInt64 or ParseExact throw instead of setting IsValid false.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public class ScanLogParser
    {
        public bool HasScanLogID { get; set; }
        public string FullBarcode { get; set; }
        public Guid ScanLogID { get; set; }
        public long OrderID { get; set; }
        public DateTime ScanLogDate { get; set; }
        public string MachineName { get; set; }
        public string Type { get; set; }
        public bool IsValid { get; set; }

        public ScanLogParser(string strBarcode)
        {
            ParseBarcode(strBarcode);
        }

        private void ParseBarcode(string strBarcode)
        {
            // Every comma starts a new part, so a value containing a comma shifts the fields that
            // follow it.
            string[] astrValue = strBarcode.Split(new char[] { ',' });
            int intLength = astrValue.Length;
            FullBarcode = strBarcode;

            if (intLength == 1)
            {
                ScanLogID = Guid.Parse(strBarcode);
                HasScanLogID = true;
                IsValid = true;
            }
            else if (intLength == 2)
            {
                ScanLogID = Guid.Parse(astrValue[0]);
                HasScanLogID = true;
                IsValid = true;
            }
            else if (intLength > 2)
            {
                //Can be only valid for Scan Log
                if (intLength > 0)
                    OrderID = Convert.ToInt64(astrValue[0]);

                if (intLength > 1)
                    ScanLogDate = DateTime.ParseExact(astrValue[1], "yyMMdd", null);

                if (intLength > 2)
                    MachineName = astrValue[2];

                // Type stays null when there are only three parts. Parts after the fourth are
                // ignored.
                if (intLength > 3)
                    Type = astrValue[3];

                HasScanLogID = false;
                IsValid = true;
            }
            else
            {
                HasScanLogID = false;
                IsValid = false;
            }
        }
    }
}
