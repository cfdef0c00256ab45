/*
 * Reads a carcass tag by its trimmed length. 23 characters is the New layout, 7 or 8 is the Old
 * layout, and anything else leaves BarcodeValid false. The parameterless constructor leaves every
 * property at its default (Type New, BarcodeValid false, empty strings, SerialID 0).
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public class ObroTroCarcassParser
    {
        public enum CarcassTagType { Old, New }
        public long SerialID { get; set; }
        public bool BarcodeValid { get; set; }
        public string FullBarcode { get; set; } = string.Empty;
        public string Sex { get; set; } = string.Empty;
        public string ChillerBoxCode { get; set; } = string.Empty;
        public string ShooterID { get; set; } = string.Empty;
        public string UCID { get; set; } = string.Empty;
        public CarcassTagType Type { get; set; } = CarcassTagType.New;

        public ObroTroCarcassParser()
        {
        }

        public ObroTroCarcassParser(string strBarcode)
        {
            ParseBarcode(strBarcode);
        }

        private void ParseBarcode(string strBarcode)
        {

            // The length is taken after trimming, so surrounding spaces do not count toward the
            // format check.
            FullBarcode = strBarcode.Trim();
            int intLength = FullBarcode.Length;

            // New layout: 1 sex character, 5 chiller box digits, 5 shooter digits and a
            // 12-character UCID. Leading zeros and NULs are removed from each field.
            if (intLength == 23)
            {
                // ISN 12 format - 
                Type = CarcassTagType.New;
                BarcodeValid = true;
                // Trim removes '0' on both sides, so a sex character of "0" becomes empty.
                Sex = FullBarcode.Substring(0, 1).Trim(new char[] { '0', '\0' });
                ChillerBoxCode = FullBarcode.Substring(1, 5).TrimStart(new char[] { '0', '\0' });
                ShooterID = FullBarcode.Substring(6, 5).TrimStart(new char[] { '0', '\0' });
                UCID = FullBarcode.Substring(11, 12).TrimStart(new char[] { '\0' });
                // Convert.ToInt64 throws if the UCID holds anything but an integer.
                if (!string.IsNullOrWhiteSpace(UCID))
                    SerialID = Convert.ToInt64(UCID);
            }
            else if (intLength == 7 | intLength == 8)
            {
                // refer to old carcasses
                Type = CarcassTagType.Old;
                BarcodeValid = true;
                // Both old lengths take the chiller box code from the first three characters. The
                // shooter ID is the remaining 4 or 5 characters. Sex, UCID and SerialID keep their
                // defaults.
                if (intLength == 7)
                    ChillerBoxCode = FullBarcode.Substring(0, 3).TrimStart(new char[] { '0' });
                else
                    ChillerBoxCode = FullBarcode.Substring(0, 3).TrimStart(new char[] { '0' });
                if (intLength == 7)
                    ShooterID = FullBarcode.Substring(3, 4).TrimStart(new char[] { '0' });
                else
                    ShooterID = FullBarcode.Substring(3, 5).TrimStart(new char[] { '0' });
            }
            else
            {
                // FullBarcode is still set, so the trimmed input can be shown even when it is
                // invalid.
                BarcodeValid = false;
            }
        }
    }
}
