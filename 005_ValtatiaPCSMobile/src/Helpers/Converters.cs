/*
 * Turns text into numbers, booleans and GUIDs using sentinel results instead of exceptions, and
 * composes barcode strings. The numeric converters return -1 on unparsable input, so a parsed -1
 * cannot be told apart from a failure. The MergetoEANBarcode overloads fill an EAN128 object and
 * return its Compile output, while GenerateAutoBarcode and TempPalletBarcode build their strings
 * by hand. ReturnSerialNumbers extracts numbers from free-text notes, and ToCSVString writes
 * objects as quoted rows using reflection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Valtatia.Barcoding.Parsing;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class Converters
    {
        /// <summary>
        /// Only text accepted by bool.TryParse, such as True or false in any case, is converted;
        /// null, "1" and anything else give false.
        /// </summary>
        public static bool ConvertToBoolean(string strValue)
        {
            if (bool.TryParse(strValue, out bool blnResult))
            {
                return blnResult;
            }

            return false;
        }
        public static decimal ConvertToDecimal(string strValue)
        {
            if (decimal.TryParse(strValue, out decimal decResult))
            {
                return decResult;
            }

            return -1;
        }
        public static int ConvertToInteger(string strValue)
        {
            if (int.TryParse(strValue, out int intResult))
            {
                return intResult;
            }

            return -1;
        }
        public static long ConvertToLong(string strValue)
        {
            if (long.TryParse(strValue, out long lngResult))
            {
                return lngResult;
            }

            return -1;
        }
        /// <summary>
        /// Unlike ConvertToLong, this goes through Convert.ToInt64, and any exception it raises,
        /// such as bad format or overflow, becomes -1.
        /// </summary>
        public static long ToLong(string strValue)
        {
            try
            {
                return Convert.ToInt64(strValue);
            }
            catch (Exception ex)
            {
                return -1;
            }
        }
        public static Guid ConvertToGuid(string strValue)
        {
            if (Guid.TryParse(strValue, out Guid gResult))
            {
                return gResult;
            }

            return Guid.Empty;
        }

        /// <summary>
        /// An empty or whitespace serial number is replaced by a 17-character local timestamp made
        /// of yy dd MM HH mm ss and five fraction digits. A null serial throws at Trim and, like
        /// any EAN128 error, ends up as an empty string.
        /// </summary>
        public static string MergetoEANBarcode(string strBarcode, decimal decWeight, string strSerialNo)
        {
            try
            {
                string strValue = string.Empty;

                if (strSerialNo.Trim().Length == 0)
                {
                    strSerialNo = DateTime.Now.ToString("yyddMMHHmmssfffff");
                }
                EAN128 pEAN = new EAN128
                {
                    GTIN = strBarcode,
                    NetWeight = decWeight,
                    SerialNo = strSerialNo
                };
                if (pEAN is not null)
                {
                    strValue = pEAN.Compile();
                }
                return strValue;
            }
            catch (Exception ex)
            {
                return string.Empty;
            }
        }
        public static string MergetoEANBarcode(string strBarcode, decimal decWeight, DateTime dtPackingDate, string strSerialNo)
        {
            try
            {
                string strValue = string.Empty;

                if (strSerialNo.Trim().Length == 0)
                {
                    strSerialNo = DateTime.Now.ToString("yyddMMHHmmssfffff");
                }
                EAN128 pEAN = new EAN128
                {
                    GTIN = strBarcode,
                    NetWeight = decWeight,
                    PackDate = dtPackingDate,
                    SerialNo = strSerialNo
                };
                if (pEAN is not null)
                {
                    strValue = pEAN.Compile();
                }
                return strValue;
            }
            catch (Exception ex)
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// decQty is cast to int, which truncates toward zero, so 2.9 becomes 2.
        /// </summary>
        public static string MergetoEANBarcode(string strBarcode, decimal decQty, decimal decWeight, string strSerialNo)
        {
            try
            {
                string strValue = string.Empty;

                if (strSerialNo.Trim().Length == 0)
                {
                    strSerialNo = DateTime.Now.ToString("yyddMMHHmmssfffff");
                }
                EAN128 pEAN = new EAN128
                {
                    GTIN = strBarcode,
                    NetWeight = decWeight,
                    Quantity = (int)decQty,
                    SerialNo = strSerialNo
                };
                if (pEAN is not null)
                {
                    strValue = pEAN.Compile();
                }
                return strValue;
            }
            catch (Exception ex)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Builds the text directly instead of going through EAN128. The GTIN is left-padded with
        /// zeros to 12 characters, so 12345 becomes 000000012345, and a longer value stays
        /// unchanged. The date comes from PackedDate, else ProductionDate, else today.
        /// </summary>
        public static string GenerateAutoBarcode(ProductBarcodeEntity pbeBarcode)
        {
            string strGTIN = pbeBarcode.ProductEANBarcode.PadLeft(12, '0');
            string strSerialNo = DateTime.Now.ToString("yyddMMHHmmssfffff");

            strSerialNo = strSerialNo ?? "";

            DateTime dtPackingDate = DateTime.Now;
            DateTime dtTimeNow = DateTime.Now;

            if (pbeBarcode.PackedDate.HasValue)
            {
                DateTime dtTemp = pbeBarcode.PackedDate.Value;
                dtPackingDate = new DateTime(dtTemp.Year, dtTemp.Month, dtTemp.Day, dtTimeNow.Hour, dtTimeNow.Minute, dtTimeNow.Second);
            }
            else if (pbeBarcode.ProductionDate.HasValue)
            {
                DateTime dtTemp = pbeBarcode.ProductionDate.Value;
                dtPackingDate = new DateTime(dtTemp.Year, dtTemp.Month, dtTemp.Day, dtTimeNow.Hour, dtTimeNow.Minute, dtTimeNow.Second);
            }

            // The weight is scaled by 100, truncated and padded to six digits: 12.345 gives 1234
            // and then 001234. A weight of 10000 or more yields seven or more digits, and the
            // field grows past six.
            int intWeight = (int)(pbeBarcode.ProductWeight * 100);
            string strWeight = intWeight.ToString().PadLeft(6, '0');
            string strPackingDate = dtPackingDate.ToString("yyMMdd");

            // The parts follow one another with no separators: literal 019, the 12-character GTIN,
            // literal 03102, the weight, 13, the yyMMdd date, 21 and the timestamp serial.
            return $"019{strGTIN}03102{strWeight}13{strPackingDate}21{strSerialNo}";
        }
        /// <summary>
        /// The fixed 16-character string is shortened from its end by the pallet number's length,
        /// and the number is appended, so the middle is always 16 characters; pallet 1234 keeps the
        /// first 12. A pallet number longer than 16 characters makes Substring throw.
        /// </summary>
        public static string TempPalletBarcode(string strPalletNo)
        {
            string strInvalidPart = "9316458000000000";
            strInvalidPart = strInvalidPart.Substring(0, strInvalidPart.Length - strPalletNo.Length);
            return $"001{strInvalidPart}{strPalletNo}0";
        }
        /// <summary>
        /// Looks for "KEY:" and then "KEYS:" in the trimmed note; if neither is found, the empty
        /// list is returned.
        /// </summary>
        public static List<long> ReturnSerialNumbers(string strKey, string strNote)
        {
            List<long> lstNumber = new List<long>();
            string strValue = strNote.Trim();
            int intIndex = strValue.IndexOf($"{strKey}:");

            if (intIndex < 0)
            {
                intIndex = strValue.IndexOf($"{strKey}S:");
            }

            if (intIndex < 0)
            {
                return lstNumber;
            }

            // The key's section ends where the other label begins, but only when that label comes
            // after the key. Because the cut is always after intIndex, intIndex stays valid for
            // the Substring below.
            if (strKey == "SERIAL NO")
            {
                int intPLTIndex = strValue.IndexOf("PALLET NO");

                if (intPLTIndex > intIndex)
                {
                    strValue = strValue.Remove(intPLTIndex);
                }
            }
            else
            {
                int intSerialIndex = strValue.IndexOf("SERIAL NO");

                if (intSerialIndex > intIndex)
                {
                    strValue = strValue.Remove(intSerialIndex);
                }
            }

            strValue = strValue.Substring(intIndex);
            // These replacements remove the key and every S, E and colon anywhere in the
            // remainder, not just in the label: PALLET NOS: 12, 15 x becomes 12, 15 x.
            strValue = strValue.Trim().Replace(strKey, "");
            strValue = strValue.Trim().Replace("S", "");
            strValue = strValue.Trim().Replace("E", "");
            strValue = strValue.Trim().Replace(":", "");
            strValue = strValue.Trim();

            string[] strEntries = strValue.Split(',');

            // Each comma-separated entry is first parsed whole. If that fails or gives a negative,
            // its first space-separated word is tried instead, so 15 x yields 15, while empty or
            // non-numeric entries and negatives are skipped.
            foreach (string strEntry in strEntries)
            {
                long lngNumber = ConvertToLong(strEntry.Trim());

                if (lngNumber < 0)
                {
                    string[] strWords = strEntry.Trim().Split(' ');

                    if (strWords.Length > 0)
                    {
                        lngNumber = ConvertToLong(strWords[0]);

                        if (lngNumber > -1)
                        {
                            lstNumber.Add(lngNumber);
                        }
                    }
                    else
                    {
                        continue;
                    }
                }
                else
                {
                    lstNumber.Add(lngNumber);
                }
            }

            return lstNumber;
        }

        /// <summary>
        /// Column names and order come from the first item's runtime type and are reused for every
        /// row, so later items must share that type or GetValue throws. Null values become empty
        /// fields, every field is wrapped in single quotes, and an empty list returns an empty
        /// string.
        /// </summary>
        public static string ToCSVString(List<Object> lstData)
        {
            StringBuilder sb = new StringBuilder();

            if (lstData.Count > 0)
            {
                var properties = lstData[0].GetType().GetProperties();

                sb.AppendLine($"'{string.Join("','", properties.Select(p => p.Name))}'");

                foreach (var row in lstData)
                {
                    List<string> lstRowData = new List<string>();
                    foreach (var property in properties)
                    {
                        var objValue = property.GetValue(row);

                        if (objValue is not null)
                        {
                            lstRowData.Add(objValue.ToString());
                        }
                        else
                        {
                            lstRowData.Add("");
                        }
                    }
                    sb.AppendLine($"'{string.Join("','", lstRowData)}'");
                }
            }

            return sb.ToString();
        }
    }
}
