/*
 * Parses a GS1-128 scan into typed fields. The constructor removes a leading symbology prefix,
 * then ParseBarcode walks the string element by element. At each position it skips FNC1 separators
 * (0x1D), asks GetDataBlockLength how long the element is, cuts it out and hands it to ParseEntry,
 * which sets the matching Has flag and value. Elements whose AI ParseEntry does not handle are
 * consumed without setting anything. Dates pass through GetDate, and weights and amounts through
 * GetDecimal. Every property is set only during construction.
 */
using System;
using System.Globalization;
using Valtatia.PCS.Mobile.Databases;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public class EAN128Parser
    {
        #region "Property Methods"

        /// <summary>
        /// Each Has flag tells whether its matching Value property was filled. When the flag is
        /// false, the value keeps its default.
        /// </summary>
        public bool HasGTIN { get; private set; }
        public bool HasProductionDate { get; private set; }
        public bool HasPackDate { get; private set; }
        public bool HasUseBy { get; private set; }
        public bool HasNetWeight { get; private set; }
        public bool HasAmountPayable { get; private set; }
        public bool HasSerialNo { get; private set; }
        public bool HasCount { get; private set; }

        public string ValueGTIN { get; private set; }
        public string ValueBarcode { get; private set; }
        public string ValueBarcodeWOCheckDigit { get; private set; }
        public DateTime ValueProductionDate { get; private set; }
        public DateTime ValuePackDate { get; private set; }
        public DateTime ValueUseBy { get; private set; }
        public decimal ValueNetWeight { get; private set; }
        public decimal ValueAmountPayable { get; private set; }
        /// <summary>
        /// Stays empty unless an AI 21 element is found.
        /// </summary>
        public string SerialNo { get; private set; } = "";
        public int Count { get; private set; }

        #endregion

        #region "Contructors are here"

        /// <summary>
        /// strData must not be null. A leading "]" marks a three-character symbology identifier
        /// such as "]C1", which is not part of the data.
        /// </summary>
        public EAN128Parser(string strData)
        {
            if (strData.StartsWith("]"))
            {
                strData = strData.Substring(3);
            }
            ParseBarcode(strData);
        }

        #endregion

        #region "Barcode Functions are here"
        private void ParseBarcode(string strData)
        {
            // The GS1 group separator (FNC1 when transmitted), which ends variable-length
            // elements.
            string strFNC1 = "" + (char)(0x1d);

            int intIndex = 0;
            int intBlockLength;

            while (intIndex < strData.Length)
            {
                while ((intIndex < strData.Length) && (strData[intIndex] == (char)(0x1d)))
                {
                    // We need to eat any FNC1 before the next datablock.
                    intIndex++;
                }
                if (intIndex >= strData.Length)
                    break;

                // The returned length includes the AI digits themselves.
                intBlockLength = GetDataBlockLength(strData, intIndex);
                // 0 means too few characters remain to identify the element. Stepping one
                // character lets the loop finish, so a trailing fragment of two characters or
                // fewer is dropped.
                if (intBlockLength == 0)
                {
                    intIndex++;
                }
                else if (intBlockLength == -1)
                {
                    // Variable length field found!
                    // Strip out to end of string or FNC1
                    int intEnd = strData.IndexOf(strFNC1[0], intIndex);
                    if (intEnd >= 0)
                    {
                        ParseEntry(strData.Substring(intIndex, intEnd - intIndex));
                        intIndex = intEnd + 1;
                    }
                    else
                    {
                        ParseEntry(strData.Substring(intIndex));
                        intIndex = strData.Length;
                    }
                }
                else
                {
                    // The data must hold the full fixed length. A truncated element makes
                    // Substring throw ArgumentOutOfRangeException.
                    ParseEntry(strData.Substring(intIndex, intBlockLength));
                    intIndex = intIndex + intBlockLength;
                }
            }
        }

        /// <summary>
        /// strData is one element starting with its AI. Only the first two digits choose the case,
        /// so AIs sharing a prefix share a branch.
        /// </summary>
        private void ParseEntry(string strData)
        {
            switch (strData.Substring(0, 2))
            {
                case "01":
                case "02":
                    HasGTIN = true;
                    ValueGTIN = strData.Substring(2);
                    // "01"/"02" elements are fixed at 16 characters, so the GTIN here has 14
                    // digits. For "0101234567890128", ValueGTIN is "01234567890128", ValueBarcode
                    // is "1234567890128", and ValueBarcodeWOCheckDigit is "123456789012".
                    if (ValueGTIN.Length == 14)
                    {
                        ValueBarcode = ValueGTIN.Substring(1);    // Remove leading indicator digit
                    }
                    else
                    {
                        ValueBarcode = ValueGTIN;
                    }

                    //Remove Check Digit
                    if (ValueBarcode.Length == 13)
                        ValueBarcodeWOCheckDigit = ValueBarcode.Substring(0, 12);
                    else
                        ValueBarcodeWOCheckDigit = ValueBarcode;
                    break;
                // AIs 15 and 17 both fill ValueUseBy, so a later one overwrites an earlier one.
                case "15":
                case "17":
                    HasUseBy = true;
                    ValueUseBy = GetDate(strData.Substring(2));
                    break;
                case "11":
                    HasProductionDate = true;
                    ValueProductionDate = GetDate(strData.Substring(2));
                    break;
                case "13":
                    HasPackDate = true;
                    ValuePackDate = GetDate(strData.Substring(2));
                    break;
                case "21":
                    HasSerialNo = true;
                    SerialNo = strData.Substring(2);
                    break;
                // Neither AI has a fixed length here ("30" falls to the default variable length),
                // so the count runs to the next FNC1. int.Parse throws on non-digits or values
                // beyond the int range.
                case "37":
                case "30":
                    // Do the first one only

                    if (!HasCount)
                    {
                        HasCount = true;
                        Count = int.Parse(strData.Substring(2));
                    }
                    break;
                // Covers 310n–319n. Only 310n is used, where n is the number of decimals. For
                // "3102001250", Substring(3) is "2001250", which GetDecimal reads as 12.50.
                case "31":
                    // Parse weight - only interested in Net Weight KGs
                    if (strData.Substring(2, 1) == "0")   // Third Number is 0 for KGs.
                    {
                        HasNetWeight = true;
                        ValueNetWeight = GetDecimal(strData.Substring(3));
                    }
                    break;
                case "39":  // Parse Amount Payable
                    // Accepts AIs 390n and 392n. For "39221234", Substring(3) is "21234", which
                    // gives 12.34.
                    if (strData.Substring(2, 1) == "0" | strData.Substring(2, 1) == "2")
                    {
                        HasAmountPayable = true;
                        ValueAmountPayable = GetDecimal(strData.Substring(3));
                    }

                    break;
            }
        }

        /// <summary>
        /// Reads YYMMDD. A YY below 70 becomes 20YY; 70 and above becomes 19YY. An out-of-range
        /// month or day makes the DateTime constructor throw.
        /// </summary>
        private DateTime GetDate(string strData)
        {
            int iYear = Convert.ToInt32(strData.Substring(0, 2));

            if (iYear < 70)
            {
                iYear = iYear + 2000;
            }
            else
            {
                iYear = iYear + 1900;
            }
            // A day of 00 means the last day of that month. DaysInMonth resolves it, so leap years
            // are handled.
            if (Convert.ToInt32(strData.Substring(4, 2)) == 0)
            {
                // Set day to last day of month
                return new DateTime(iYear, Convert.ToInt32(strData.Substring(2, 2)), DateTime.DaysInMonth(iYear, Convert.ToInt32(strData.Substring(2, 2))));
            }

            return new DateTime(iYear, Convert.ToInt32(strData.Substring(2, 2)), Convert.ToInt32(strData.Substring(4, 2)));
        }

        /// <summary>
        /// The first digit gives the number of decimal places and the rest are the digits. For
        /// "2001250": 2 places, integer part "0012", fraction "50", giving 12.50.
        /// </summary>
        private decimal GetDecimal(string strData)
        {
            // First number is number formatted EAN decimal places
            int iDecimalPlaces;

            iDecimalPlaces = Convert.ToInt32(strData.Substring(0, 1));

            // Assembling the string with a "." and parsing with the invariant culture keeps the
            // result independent of the device locale.
            return decimal.Parse(strData.Substring(1, strData.Length - iDecimalPlaces - 1) + "." + strData.Substring(strData.Length - iDecimalPlaces, iDecimalPlaces), CultureInfo.InvariantCulture);
        }

        private int GetDataBlockLength(string strData, int intIndex)
        {
            // Gets datablock length.
            // Returns :-
            // Length of fixed datablock (positive int)
            // 0 = Incomplete datablock
            // -1 = Variable length datablock

            string strAIPrefix;

            // Insufficient information to reliably decode - return 0!
            if (strData.Length - intIndex <= 2)
            {
                // At least the two AI digits plus one data character must remain.
                return 0;
            }

            strAIPrefix = strData.Substring(intIndex, 2);

            switch (strAIPrefix)
            {
                // Fixed lengths include the AI. For example, AI 00 is 2 + 18 digits = 20, and AI
                // 01 is 2 + 14 = 16.
                case "00":
                    return 20;
                case "01":
                case "02":
                case "03":
                    return 16;

                case "04":
                    return 18;

                case "11":
                case "12":
                case "13":
                case "14":
                case "15":
                case "16":
                case "17":
                case "18":
                case "19":
                    // Date AIs 11–19 are 2 + YYMMDD = 8 characters.
                    return 8;

                case "20":
                    return 4;

                case "21":
                    // Variable Length
                    return -1;

                case "31":
                case "32":
                case "33":
                case "34":
                case "35":
                case "36":
                    // AIs 31–36 are four-digit measure AIs (AI + decimal digit) plus six digits =
                    // 10.
                    return 10;

                case "37":
                    // An FNC1 within the first 10 characters marks the 37 count as variable
                    // length. Without one it is taken as 6 characters: "37" plus four digits,
                    // unless it is the last field, which then runs to the end of the data.
                    if (strData.Substring(intIndex, Math.Min(strData.Length - intIndex, 10)).IndexOf((char)(0x1d)) > 0
                        || strData.Length - intIndex <= 10)
                    // Variable Length Indicator
                    {
                        // IndexOf cannot find FNC1 at position 0, because ParseBarcode skips
                        // separators before calling here.
                        return -1;
                    }
                    else
                    {
                        return 6;
                    }

                case "39":
                    // Variable Length
                    return -1;

                case "40":
                    // Only AI 402 is fixed (20 characters). Every other 40x AI runs to the next
                    // FNC1. Three characters are guaranteed by the check above.
                    return strData.Substring(intIndex, 3) == "402" ? 20 : -1;

                case "41":
                    return 16;

                // Three-digit AIs need more than three characters left, otherwise 0 is returned.
                // 422, 423, 425 and 426 take 6 characters: the AI plus a three-digit code.
                case "42":
                    if (strData.Length - intIndex > 3)
                    {
                        string strAI = strData.Substring(intIndex, 3);
                        // And this is why everybody should use Australian Bar Codes
                        if (strAI == "422" | strAI == "423" | strAI == "425" | strAI == "426")
                        {
                            return 6;
                        }
                        else
                        {
                            return -1;
                        }
                    }
                    else
                    {
                        return 0;
                    }

                case "70":
                    // Four-digit AIs in the 70 range need more than four characters left. Only
                    // 7001 and 7003 are fixed.
                    if (strData.Length - intIndex > 4)
                    {
                        string strAI = strData.Substring(intIndex, 4);
                        switch (strAI)
                        {
                            case "7001":
                                return 17;

                            case "7003":
                                return 14;

                            default:
                                return -1;
                        }
                    }
                    else
                    {
                        return 0;
                    }

                case "80":
                    // Same rule for the 80 range: 8001, 8005, 8006 and 8018 have fixed lengths,
                    // and the rest are variable.
                    if (strData.Length - intIndex > 4)
                    {
                        string strAI = strData.Substring(intIndex, 4);
                        switch (strAI)
                        {
                            case "8001":
                                return 18;
                            case "8005":
                                return 10;
                            case "8006":
                                return 22;
                            case "8018":
                                return 22;
                            default:
                                return -1;
                        }
                    }
                    else
                    {
                        return 0;
                    }

                case "81":
                    // And the API Code along with the fun 81 set.
                    if (strData.Length - intIndex > 4)
                    {
                        string strAI = strData.Substring(intIndex, 4);
                        switch (strAI)
                        {
                            case "8100":
                                return 10;

                            case "8101":
                                return 14;

                            case "8102":
                                return 6;

                            default:
                                return -1;
                        }
                    }
                    else
                    {
                        return 0;
                    }

                default:
                    // Any AI not listed is read up to the next FNC1 or the end of the data.
                    return -1;
            }
        }
        #endregion
    }
}
