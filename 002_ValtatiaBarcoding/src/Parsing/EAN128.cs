using System;
using System.Collections.Generic;
using System.Text;

namespace Valtatia.Barcoding.Parsing
{
    // This class implements a bar code of the GS1-128 (EAN-128) symbology. Barcodes can be
    // parsed from a string or generated and output as one long string.

    public class EAN128
    {
        /// <summary>
        /// ASCII 29, the group separator that ends variable-length fields.
        /// </summary>
        private const char FIELD_DELIM = (char)29;

        /// <summary>
        /// The default GTIN indiceting digit, used to construct new Barcodes
        /// </summary>
        public static char GTINIndicatorDigit { get; set; } = '9';

        // Internal data storage, every member is defined as Nullable, with no initial
        // value, and the parser shouldl actually use the Nullable properties to determine
        // they've even been assigned in a parsed barcode.

        // We're using a standardized naming system, that cannot be changed by use. If you
        // want to customize names, create wrapper classes in your own code.

        /// <summary>
        /// Global Trade Identification Number. The main ID used to track the actual item.
        /// </summary>
        public string GTIN { get; set; }

        /// <summary>
        /// Global Trade Identification Number, the form that would be typical in a UPC scanner
        /// </summary>
        public string GTINBarcode
        {
            get
            {
                // A 14-digit GTIN loses its first digit, the indicator; other lengths are returned
                // unchanged.
                if (GTIN?.Length == 14)
                {
                    return GTIN.Substring(1);
                }
                return GTIN;
            }
        }

        public string GTINBarcodeWOCheckDigit
        {
            get
            {
                // Drops the last digit only when 13 digits remain, which is taken as the check
                // digit.
                if (GTINBarcode?.Length == 13)
                {
                    return GTINBarcode.Substring(0, 12);
                }
                return GTINBarcode;
            }
        }

        /// <summary>
        /// You can optionally have multiple GTIN pari (primary and contained), one
        /// is in [0], the other should be in [1], indentified by AI(02)
        /// </summary>
        public string GTINContained { get; set; }

        /// <summary>
        /// Global Trade Identification Number, the form that would be typical in a UPC scanner
        /// </summary>
        public string GTINContainedBarcode => GTINContained?.Length == 14 ? GTINContained.Substring(1) : GTINContained;

        /// <summary>
        /// Global Trade Identification Number, the form that would be typical in a UPC scanner
        /// </summary>
        public string GTINContainedBarcodeWOCheckDigit => GTINContainedBarcode?.Length == 13 ? GTINContainedBarcode.Substring(0, 12) : GTINContainedBarcode;

        /// <summary>
        /// Optional Batch Id Number
        /// </summary>
        public string BatchNumber { get; set; }

        /// <summary>
        /// Items manufacture date, (6) digits, with overrun Julian dates supported.
        /// </summary>
        public DateTime? ProductionDate { get; set; }

        /// <summary>
        /// Items paid-by date, (6) digits, with overrun Julian dates supported.
        /// </summary>
        public DateTime? DueDate { get; set; }

        /// <summary>
        /// Items packing date, (6) digits, with overrun Julian dates supported.
        /// </summary>
        public DateTime? PackDate { get; set; }

        /// <summary>
        /// Items expiration date, (6) digits, with overrun Julian dates supported.
        /// </summary>
        public DateTime? BestBeforeDate { get; set; }

        /// <summary>
        /// Items discard-after date, (6) digits, with overrun Julian dates supported.
        /// </summary>
        public DateTime? UseBy { get; set; }

        /// <summary>
        /// Optional Serial Id Number
        /// </summary>
        public string SerialNo { get; set; }

        /// <summary>
        /// Secondary Lot ID Number, used with HIBC instead of Batch Number
        /// </summary>
        public string LotNumber0 { get; set; }

        /// <summary>
        /// Pieces in a case, same field as Quantity, but only one can be used.
        /// </summary>
        public int? Count { get; set; }

        /// <summary>
        /// Weight in KGs ( / 10^point) of items in a case
        /// </summary>
        public decimal? NetWeight { get; set; }

        /// <summary>
        /// Number of pieces in a case which are coupons, same field as Count, but
        /// only one can be used.
        /// </summary>
        public int? Quantity { get; set; }

        /// <summary>
        /// Total amount payable ( / 10^point), unknown issue is besides the decimal
        /// point mess is why this is in a different AI Group, as the multiple of 10^
        /// are different
        /// </summary>
        public decimal? AmountPayable { get; set; }

        /// <summary>
        /// Price per unit, when the documents are in a monetary area that uses one
        /// currency type ( / 10^point), unknown issue is besides the decimal
        /// point mess is why this is in a different AI Group, as the multiple of
        /// 10^are different
        /// </summary>
        public decimal? PricePerUnitSingleMonetaryArea { get; set; }

        /// <summary>
        /// Price per unit, when the documents are in a monetary area that uses multiple
        /// currency types ( / 10^point), unknown issue is besides the decimal
        /// point mess is why this is in a different AI Group, as the multiple of
        /// 10^are different
        /// </summary>
        public decimal? PricePerUnit { get; set; }

        // Exists methods

        public bool HasGTIN => GTIN != null;
        public bool HasGTINContained => GTINContained != null;
        public bool HasBatchNumber => BatchNumber != null;
        public bool HasProductionDate => ProductionDate.HasValue;
        public bool HasDueDate => DueDate.HasValue;
        public bool HasPackDate => PackDate.HasValue;
        public bool HasBestBeforeDate => BestBeforeDate.HasValue;
        public bool HasUseBy => UseBy.HasValue;
        public bool HasSerialNo => SerialNo != null;
        public bool HasLotNumber0 => LotNumber0 != null;
        public bool HasCount => Count.HasValue;
        public bool HasNetWeight => NetWeight.HasValue;
        public bool HasQuantity => Quantity.HasValue;
        public bool HasAmountPayable =>AmountPayable.HasValue;
        public bool HasPricePerUnitSingleMonetaryArea =>PricePerUnitSingleMonetaryArea.HasValue;
        public bool HasPricePerUnit => PricePerUnit.HasValue;

        // Value methods

        public string ValueGTIN => GTIN;
        public string ValueGTINBarcode => GTINBarcode;
        public string ValueBarcodeWOCheckDigit => GTINBarcodeWOCheckDigit;
        public string ValueGTINContained => GTINContained;
        public string ValueGTINContainedBarcode => GTINContainedBarcode;
        public string ValueGTINContainedBarcodeWOCheckDigit => GTINContainedBarcodeWOCheckDigit;
        public string ValueBatchNumber => BatchNumber;
        /// <summary>
        /// The Value properties throw InvalidOperationException when the field was not set; check
        /// the matching Has property first.
        /// </summary>
        public DateTime ValueProductionDate => ProductionDate.Value;
        public DateTime ValueDueDate => DueDate.Value;
        public DateTime ValuePackDate => PackDate.Value;
        public DateTime ValueBestBeforeDate => BestBeforeDate.Value;
        public DateTime ValueUseBy => UseBy.Value;
        public string ValueSerialNo => SerialNo;
        public string ValueLotNumber0 => LotNumber0;
        public int ValueCount => Count.Value;
        public decimal ValueNetWeight => NetWeight.Value;
        public int ValueQuantity => Quantity.Value;
        public decimal ValueAmountPayable => AmountPayable.Value;
        public decimal ValuePricePerUnitSingleMonetaryArea => PricePerUnitSingleMonetaryArea.Value;
        public decimal ValuePricePerUnit => PricePerUnit.Value;

        /// <summary>
        /// Parse the datastream in to the Barcode object. Unknown codes are skipped; bad data where a
        /// number or date is expected either throws an exception (by default) or is ignored.
        /// </summary>
        /// <param name="strData">Scanned/Decoded Barcode Data, without the symbology prefix</param>
        /// <param name="blnIgnoreBadData">Ignore garbage data where a number format is expected</param>
        private void ParseBarcode(string strData, bool blnIgnoreBadData)
        {
            StringBuilder sbData = new StringBuilder(strData);

            // Discard any leading ASCII 29 field delimiters
            while (sbData.Length > 0 && sbData[0] == FIELD_DELIM)
            {
                sbData.Remove(0, 1);
            }

            // Parse until we wind up at the end of the input data
            while (sbData.Length > 0)
            {
                strData = sbData.ToString();

                // Returns the first known identifier that is a prefix of the remaining text, so
                // the list order decides which AI wins when one code is a prefix of another.
                var section = GetApplicationIdentifier(strData);

                // Remove unknown codes up to the next recognizable block
                if (section == null)
                {
                    // Remove the offending data that we didn't know how to parse.
                    sbData.Remove(0, 1);
                    continue;
                }

                int intDataLength;
                int intDelimLength;

                // Fixed-length AIs take exactly MaxLength data characters and never consume a
                // delimiter, even if one follows; a following delimiter is skipped as an unknown
                // character on the next pass.
                if (!section.IsVariable)
                {
                    intDataLength = section.MaxLength;
                    intDelimLength = 0;
                }
                else
                {
                    // Found a data-section with a variable length... find the delimiter or end of the data stream.
                    intDataLength = strData.IndexOf(FIELD_DELIM);
                    if (intDataLength < 0)
                    {
                        intDataLength = strData.Length;
                        intDelimLength = 0;
                    }
                    else
                    {
                        // Counts the delimiter so that it is removed together with the field.
                        intDelimLength = 1;
                    }

                    // Subtact code length as it's included in the delimited distance, but we
                    // only need the data's length
                    intDataLength -= section.CodeLength;

                    // If the string is longer than the understood max length, trim it down, again
                    // we only need the data
                    if (intDataLength > section.MaxLength)
                    {
                        intDataLength = section.MaxLength;
                    }
                }

                // Guard: There was a case where someone put a trailing delim, but
                // there was no data, so code was trying to grab data and length would
                // be -1 and crash by the line after this.
                // Alternately, the code longer than the data stream.
                intDataLength = Math.Min(intDataLength, strData.Length - section.CodeLength);

                // Extract the values
                string strCode = strData.Substring(0, section.CodeLength);
                string strValue = strData.Substring(section.CodeLength, intDataLength);

                // Decode the value
                ParseEntry(strCode, strValue, blnIgnoreBadData);

                // Remove the instance of the key-value pair we've just processed
                sbData.Remove(0, section.CodeLength + intDataLength + intDelimLength);
            }
        }

        /// <summary>
        /// If you are using a dialect of the barcode that differs with what is here, consider
        /// extending this class with your own or modifying this function. Be kind, release your
        /// changes as open source to the community if it's an alternate standardized and used by
        /// more thatn one company.
        /// </summary>
        /// <param name="strCode"></param>
        /// <param name="strData"></param>
        /// <param name="blnIgnoreBadData"></param>
        private void ParseEntry(
            string strCode,
            string strData,
            bool blnIgnoreBadData)
        {
            switch (strCode)
            {
                case "01": GTIN = strData; break;
                case "02": GTINContained = strData; break;
                case "10": BatchNumber = strData; break;
                case "11": ProductionDate = GetDate(strData, blnIgnoreBadData); break;
                case "12": DueDate = GetDate(strData, blnIgnoreBadData); break;
                case "13": PackDate = GetDate(strData, blnIgnoreBadData); break;
                case "15": BestBeforeDate = GetDate(strData, blnIgnoreBadData); break;
                case "17": UseBy = GetDate(strData, blnIgnoreBadData); break;
                case "21": SerialNo = strData; break;
                case "230": LotNumber0 = strData; break;
                case "30": Count = GetInt(strData, blnIgnoreBadData); break;
                case "3100":
                case "3101":
                case "3102":
                case "3103":
                case "3104":
                case "3105":
                case "3106":
                case "3107":
                case "3108":
                case "3109":
                    // The fourth character of the AI is the number of decimal places.
                    NetWeight = GetDecimal(int.Parse(strCode.Substring(3, 1)), strData,
                                                blnIgnoreBadData); break;
                case "37": Quantity = GetInt(strData, blnIgnoreBadData); break;
                case "3900":
                case "3901":
                case "3902":
                case "3903":
                case "3904":
                case "3905":
                case "3906":
                case "3907":
                case "3908":
                case "3909":
                case "3920":
                case "3921":
                case "3922":
                case "3923":
                case "3924":
                case "3925":
                case "3926":
                case "3927":
                case "3928":
                case "3929":
                    // Both 390x and 392x take their decimal count from the fourth character and
                    // land in the same property.
                    AmountPayable = GetDecimal(int.Parse(strCode.Substring(3, 1)), strData,
                                                blnIgnoreBadData); break;
                case "3950":
                case "3951":
                case "3952":
                case "3953":
                case "3954":
                case "3955":
                case "3956":
                case "3957":
                case "3958":
                case "3959":
                    PricePerUnitSingleMonetaryArea = GetDecimal(
                                                int.Parse(strCode.Substring(3, 1)),
                                                strData, blnIgnoreBadData); break;
                case "8005":
                    // The value always carries two implied decimals.
                    PricePerUnit = GetPrice(strData, blnIgnoreBadData);
                    break;
                // There are probably a few more up from here to look forward to in
                // GS1-128, but they are rare.
            }
        }



        /// <summary>
        /// Converts a barcode string in to a Barcode Object.
        /// </summary>
        /// <param name="strData">Some form of Barcode string, possibly with control
        /// characters, possibly with a "]" symbology prefix.</param>
        /// <param name="blnIgnoreBadData">Normally we convert numbers to numbers, but this sometimes
        /// barcodes are wrong or not really numbers. Use this to ignore such data instead of throwing exceptions</param>
        public EAN128(string strData, bool blnIgnoreBadData = false)
        {
            // Some things need to be sorted out preemptively... there's two forms of barcode that can be
            // given, and one has a prefix that will confuse the parser. We don't need to know the source
            // if we know this is alays the answer

            // Detect and real barcode values. We're just trimming off the barcode prefixes prior to
            // running the parse. Technically we're stripping the first 3 chars off if the first char
            // is "]", it's does that for all valid prefixies.
            if (strData.StartsWith("]"))
            {
                strData = strData.Substring(3);
            }

            // Retrieve the data (assumes HIBC_AI)
            ParseBarcode(strData, blnIgnoreBadData);
        }

        /// <summary>
        /// Retrieve the value of the given data segment, or null if not yet defined/unknown.
        /// Throws if the Type wasn't expected
        /// </summary>
        /// <param name="strData"></param>
        /// <param name="blnIgnoreBadData"></param>
        /// <returns></returns>
        private static DateTime? GetDate(string strData, bool blnIgnoreBadData)
        {
            int intYear = 0;
            int intMonth = 0;
            int intDay = 0;

            // Needs at least six characters or Substring throws whatever blnIgnoreBadData says;
            // only the first six are read.
            if (!int.TryParse(strData.Substring(0, 2), out intYear))
            {
                if (blnIgnoreBadData)
                {
                    return null;
                }
                throw new FormatException("Date value has invalid data (year)");
            }
            if (!int.TryParse(strData.Substring(2, 2), out intMonth))
            {
                if (blnIgnoreBadData)
                {
                    return null;
                }
                throw new FormatException("Date value has invalid data (month)");
            }
            if (!int.TryParse(strData.Substring(4, 2), out intDay))
            {
                if (blnIgnoreBadData)
                {
                    return null;
                }
                throw new FormatException("Date value has invalid data (day)");
            }

            // Fix up the year to be in 2000s or 1900s. Don't have an alternative for HIBC which uses a
            // single digit year, this should cover it though.
            if (intYear < 70)
            {
                intYear += 2000;
            }
            else
            {
                intYear += 1900;
            }

            // 00 appears to be the exception where it represents the final day of the month
            if (intDay == 0)
            {
                return new DateTime(intYear, intMonth, DateTime.DaysInMonth(intYear, intMonth));
            }

            // ... but they are pretty consistent about failing on bad dates
            return new DateTime(intYear, intMonth, intDay);
        }

        private static string SetDate(DateTime dtDate)
        {
            // Only years that round-trip through the two-digit window in GetDate are written.
            if ((dtDate.Year < 1970) || (dtDate.Year > 2070))
            {
                throw new Exception("Date value out of range.");
            }

            // Always six digits, e.g. 2024-03-05 gives "240305".
            return string.Format("{0:00}{1:00}{2:00}",
                                    dtDate.Year.ToString("0000").Substring(2),
                                    dtDate.Month,
                                    dtDate.Day);
        }

        /// <summary>
        /// Retrieve the value of the given data segment, or null if not yet defined/unknown.
        /// Throws if the Type wasn't expected
        /// </summary>
        /// <param name="strData"></param>
        /// <param name="blnIgnoreBadData"></param>
        /// <returns></returns>
        private static int? GetInt(string strData, bool blnIgnoreBadData)
        {
            int intValue;

            // Some labels contain a trailing CR on otherwise appropriate data, HIBC and GS1-128, but never both. A
            // guard/strip clause wouldn't be a problem if seen otherwise
            if (!int.TryParse(strData, out intValue))
            {
                if (blnIgnoreBadData)
                {
                    return null;
                }
                throw new FormatException("Field has invalid integer value");
            }

            return intValue;
        }


        /// <summary>
        /// Retrieve a decimal value which has an integer but came with a note detailed
        /// where the original input was to be decimal.
        /// </summary>
        /// <param name="intDecimalPlaces">Where does the deciaml go back in</param>
        /// <param name="strData">Source data</param>
        /// <param name="blnIgnoreBadData">Not used, bad data always throws</param>
        /// <returns>The value with the decimal point put back in</returns>
        private static decimal GetDecimal(int intDecimalPlaces,
                                            string strData,
                                            bool blnIgnoreBadData)
        {
            // The digits are read as a whole number and the AI's last digit says how many of them
            // are decimals, e.g. AI 3102 with "001250" gives 1250 / 10^2 = 12.50. Non-numeric data
            // or more than 18 digits throws here whatever blnIgnoreBadData says.
            decimal decValue = long.Parse(strData);
            decimal decDivisor = (decimal)Math.Pow(10, intDecimalPlaces);

            // Math.Pow(10, n) is at least 1 for the single digits 0 to 9 that ParseEntry passes,
            // so this check always holds for those callers.
            if (decDivisor > 0)
            {
                return decValue / decDivisor;
            }

            return decValue;
        }

        private static decimal GetPrice(string strData,  bool blnIgnoreBadData)
        {
            // The last two characters become the fraction, e.g. "001995" gives 19.95. Data shorter
            // than two characters makes Substring throw.
            return decimal.Parse(strData.Substring(0, strData.Length - 2) + "." +
                                strData.Substring(strData.Length - 2, 2));
        }
        
        private static string SetDecimal(decimal decValue, int intMinSize, int intMaxSize, bool blnIncludeBracket = false)
        {
            if (decValue < 0)
            {
                throw new Exception("Negative decimals are not allowed.");
            }

            // An integer part of intMaxSize digits or more leaves no room in the field at all.
            if (decValue >= (decimal)Math.Pow(10d, intMaxSize))
            {
                throw new Exception("Decimal value too high.");
            }

            string strInt = Math.Floor(decValue).ToString();
            // decimal.ToString of a fraction is "0" for none or "0.xxx", so dropping the first two
            // characters leaves only the digits after the point.
            string strFrac = (decValue - Math.Floor(decValue)).ToString();
            if (strFrac.Length > 1)
            {
                strFrac = strFrac.Substring(2);
            }
            else if (strFrac.Length == 0)
            {
                strFrac = string.Empty;
            }

            // Trailing zeros carry no value and would only raise the decimal-place count.
            strFrac = strFrac.TrimEnd('0');

            int intLenInt = strInt.Length;
            int intLenFrac = strFrac.Length;

            // The decimal-place count is written as one character, so more than 9 fraction digits
            // cannot be expressed.
            if (intLenFrac > 9)
            {
                // Have to limit to 9 as rule, the decimal point indicator is a single digit
                strFrac = strFrac.Substring(0, 9);
                intLenFrac = strFrac.Length;
            }

            // Keeps integer and fraction digits together within intMaxSize, e.g. with a size of 6,
            // 123.4567 has 3 integer digits, so the fraction is cut to "456" and the field reads
            // "3123456".
            if (intLenFrac > intMaxSize - intLenInt)
            {
                // Have to limit size to not run past max Aplha narration field size
                strFrac = strFrac.Substring(0, intMaxSize - intLenInt);
                intLenFrac = strFrac.Length;
            }

            // Fixed-length fields such as 310x and 395x need exactly intMinSize digits, so zeros
            // go in front of the integer part, e.g. 1.5 with a minimum of 6 becomes "100015": one
            // decimal, digits "00015".
            if ((intLenInt + intLenFrac) < intMinSize)
            {
                // Not using narrowing AI down to smallest needed, must pad.
                strInt = new string('0', intMinSize - (intLenInt + intLenFrac)) + strInt;
            }

            // Output is the decimal-place digit, then the optional ")" used by ToHumanReadable,
            // then the digits, so the caller's "310" prefix plus this forms the full four-digit
            // AI.
            return intLenFrac.ToString() + (blnIncludeBracket ? ")" : string.Empty) + strInt + strFrac;
        }

        private static string SetPrice(decimal decValue, int intSize)
        {
            if (decValue < 0)
            {
                throw new Exception("Negative decimals are not allowed.");
            }

            // intSize - 2 positions are left for the integer part because the last two are always
            // cents.
            if (decValue >= (decimal)Math.Pow(10d, intSize - 2))
            {
                throw new Exception("Decimal value too high.");
            }

            decValue = Math.Round(decValue, 2, MidpointRounding.AwayFromZero);
            string strInt = Math.Floor(decValue).ToString();
            // The value is first rounded to cents, so formatting the fraction with "0.00" always
            // yields "0.dd"; Substring(2) then keeps the two digits. A value like 3.999 is
            // written as 4.00.
            string strFrac = (decValue - Math.Floor(decValue)).ToString("0.00");
            if (strFrac.Length > 1)
            {
                strFrac = strFrac.Substring(2);
            }
            else if (strFrac.Length == 1)
            {
                strFrac = "0" + strFrac;
            }
            else if (strFrac.Length == 0)
            {
                strFrac = "00";
            }

            string strData = strInt + strFrac;
            // Shorter results are zero-filled on the left to the fixed width; longer ones cannot
            // be encoded.
            if (strData.Length < intSize)
            { 
                strData = new string('0', intSize - strData.Length) + strData;
            }
            else if (strData.Length > intSize)
            {
                throw new Exception("Decimal value too high.");
            }

            return strData;
        }

        /// <summary>
        /// Given the start of a data string, locate the AI Identifier at start of the string and return
        /// its description type.
        /// </summary>
        /// <param name="strData">String of code, EAN128, or "AI Element String"</param>
        /// <returns>A the AI/code it started with or null if unknown.</returns>
        private GS1ApplicationIdentifier GetApplicationIdentifier(string strData)
        {
            foreach (var identifier in GS1ApplicationIdentifier.Identifiers)
            {
                if (strData.StartsWith(identifier.AICode, StringComparison.Ordinal))
                    return identifier;
            }
            return null;
        }


        /// <summary>
        /// No input checks or guards, will produce whatever it tells in good faith. GTIN is always 14 characters,
        /// anything shorter is padded out, if long it throws an exception, if its 7 or more it uses as is adding the indicator digit
        /// and recomputing the checksum digit
        /// </summary>
        /// <param name="strCode"></param>
        /// <returns></returns>
        private static string FormatGtin(string strCode)
        {
            // An eight-digit code drops its last digit, taken as a check digit, before padding to
            // 12 digits, indicator in front, fresh check digit at the end.
            if (strCode.Length == 8)
            {
                strCode = GTINIndicatorDigit + strCode.Substring(0, 7).PadLeft(12, '0');
                strCode += CalculateGtinCheckDigit(strCode);
            }
            else if (strCode.Length < 12)
            {
                strCode = GTINIndicatorDigit + strCode.PadLeft(12, '0');
                strCode += CalculateGtinCheckDigit(strCode);
            }
            else if (strCode.Length == 12)
            {
                strCode = GTINIndicatorDigit + strCode;
                strCode += CalculateGtinCheckDigit(strCode);
            }
            else if (strCode.Length == 13)
            {
                // A 13-digit code keeps its first 12 digits and gets GTINIndicatorDigit in front,
                // so any indicator in the input is replaced.
                strCode = GTINIndicatorDigit + strCode.Substring(0, 12);
                strCode += CalculateGtinCheckDigit(strCode);
            }
            else if (strCode.Length == 14)
            {
                // A 14-digit code keeps its own indicator, only the check digit is worked out
                // again.
                strCode = strCode.Substring(0, 13);
                strCode += CalculateGtinCheckDigit(strCode);
            }
            else
            {
                throw new Exception("GTIN length must be between 7 and 14 digits, inclusive");
            }

            return strCode;
        }

        private static string CalculateGtinCheckDigit(string strCode)
        {
            int intSum = 0;
            // Weights run from the rightmost digit as 3, 1, 3, 1 and so on, since the check digit
            // is not in the input yet.
            bool blnIsEvenIndex = true;

            for (int i = strCode.Length - 1; i >= 0; i--)
            {
                var intValue = strCode[i] - '0';

                if (intValue < 0 || intValue > 9)
                {
                    throw new ArgumentOutOfRangeException("Non-numeric digit found in GTIN");
                }

                intSum += (blnIsEvenIndex) ? (intValue * 3) : intValue;

                blnIsEvenIndex = !blnIsEvenIndex;
            }

            // Gives the digit that brings the weighted sum up to a multiple of 10, e.g. a sum of
            // 57 gives 3 and a sum of 60 gives 0.
            intSum = (10 - (intSum % 10)) % 10;

            return intSum.ToString();
        }

        /// <summary>
        /// Default constructor, all values start off as null
        /// </summary>
        public EAN128()
        {
        }

        /// <summary>
        /// Generate a string which will be encoded in to a Barcode, GS1-128 version. Best not to use EAN
        /// as it won't support all the AIs this code supports.
        /// </summary>
        /// <returns></returns>
        public string Compile()
        {
            List<string> lstResult = new List<string>();

            // It might be the GTIN must come first, so just slamming this call first to ensure.
            if (GTIN != null)
            {
                lstResult.Add("01" + FormatGtin(GTIN));
            }

            if (GTINContained != null)
            {
                lstResult.Add("02" + FormatGtin(GTINContained));
            }

            if (BatchNumber != null)
            {
                // Variable-length fields end with the delimiter so the next AI can be found;
                // fixed-length ones need none.
                lstResult.Add("10" + BatchNumber + FIELD_DELIM);
            }

            if (ProductionDate != null)
            {
                lstResult.Add("11" + SetDate(ProductionDate.Value));
            }

            if (DueDate != null)
            {
                lstResult.Add("12" + SetDate(DueDate.Value));
            }

            if (PackDate != null)
            {
                lstResult.Add("13" + SetDate(PackDate.Value));
            }

            if (BestBeforeDate != null)
            {
                lstResult.Add("15" + SetDate(BestBeforeDate.Value));
            }

            if (UseBy != null)
            {
                lstResult.Add("17" + SetDate(UseBy.Value));
            }

            if (SerialNo != null)
            {
                lstResult.Add("21" + SerialNo + FIELD_DELIM);
            }

            if (LotNumber0 != null)
            {
                lstResult.Add("230" + LotNumber0 + FIELD_DELIM);
            }

            if (Count != null)
            {
                lstResult.Add("30" + Count.ToString() + FIELD_DELIM);
            }

            if (NetWeight != null)
            {
                // Always written with six digits; the decimal count chosen by SetDecimal completes
                // the 310x code.
                lstResult.Add("310" + SetDecimal(NetWeight.Value, 6, 6));
            }

            if (Quantity != null)
            {
                lstResult.Add("37" + Quantity.ToString() + FIELD_DELIM);
            }

            if (AmountPayable != null)
            {
                // No padding here, as this field is variable length and delimited.
                lstResult.Add("390" + SetDecimal(AmountPayable.Value, 0, 15) + FIELD_DELIM);
            }

            if (PricePerUnitSingleMonetaryArea != null)
            {
                lstResult.Add("395" + SetDecimal(PricePerUnitSingleMonetaryArea.Value, 6, 6));
            }

            if (PricePerUnit != null)
            {
                lstResult.Add("8005" + SetPrice(PricePerUnit.Value, 6));
            }

            // The last field needs no closing delimiter, so a trailing one is dropped.
            return String.Join("", lstResult.ToArray()).TrimEnd(FIELD_DELIM);
        }

        /// <summary>
        /// Generate a human-readable string, this does not encode the whole string as the
        /// barcode might have other data, this is mainly useful for viewing data in a grid
        /// or debugger.
        /// </summary>
        /// <returns></returns>
        public string ToHumanReadable()
        {
            List<string> lstResult = new List<string>();

            // It might be the GTIN must come first, so just slamming this call first to ensure.
            if (GTIN != null)
            {
                lstResult.Add("(01)" + FormatGtin(GTIN));
            }

            if (GTINContained != null)
            {
                lstResult.Add("(02)" + FormatGtin(GTINContained));
            }

            if (BatchNumber != null)
            {
                lstResult.Add("(10)" + BatchNumber);
            }

            if (ProductionDate != null)
            {
                lstResult.Add("(11)" + SetDate(ProductionDate.Value));
            }

            if (DueDate != null)
            {
                lstResult.Add("(12)" + SetDate(DueDate.Value));
            }

            if (PackDate != null)
            {
                lstResult.Add("(13)" + SetDate(PackDate.Value));
            }

            if (BestBeforeDate != null)
            {
                lstResult.Add("(15)" + SetDate(BestBeforeDate.Value));
            }

            if (UseBy != null)
            {
                lstResult.Add("(17)" + SetDate(UseBy.Value));
            }

            if (SerialNo != null)
            {
                lstResult.Add("(21)" + SerialNo);
            }

            if (LotNumber0 != null)
            {
                lstResult.Add("(230)" + LotNumber0);
            }

            if (Count != null)
            {
                lstResult.Add("(30)" + Count.ToString());
            }

            if (NetWeight != null)
            {
                // The ")" from SetDecimal closes the bracket after the decimal digit, e.g.
                // "(3102)001250".
                lstResult.Add("(310" + SetDecimal(NetWeight.Value, 6, 6, true));
            }

            if (Quantity != null)
            {
                lstResult.Add("(37)" + Quantity.ToString());
            }

            if (AmountPayable != null)
            {
                lstResult.Add("(390" + SetDecimal(AmountPayable.Value, 0, 15, true));
            }

            if (PricePerUnitSingleMonetaryArea != null)
            {
                lstResult.Add("(395" + SetDecimal(PricePerUnitSingleMonetaryArea.Value, 6, 6, true));
            }

            if (PricePerUnit != null)
            {
                lstResult.Add("(8005)" + SetPrice(PricePerUnit.Value, 6));
            }
            return String.Join(" ", lstResult.ToArray());
        }

        public override string ToString()
        {
            List<string> lstResult = new List<string>();

            // It might be the GTIN must come first, so just slamming this call first to ensure.
            if (GTIN != null)
            {
                lstResult.Add("GTIN=" + GTIN);
            }

            if (GTINContained != null)
            {
                lstResult.Add("GTINContained=" + GTINContained);
            }

            if (BatchNumber != null)
            {
                lstResult.Add("BatchNumber=" + BatchNumber);
            }

            if (ProductionDate != null)
            {
                lstResult.Add("ProductionDate=" + ProductionDate.Value.ToString("yyyy/MM/dd"));
            }

            if (DueDate != null)
            {
                lstResult.Add("DueDate=" + DueDate.Value.ToString("yyyy/MM/dd"));
            }

            if (PackDate != null)
            {
                lstResult.Add("PackDate=" + PackDate.Value.ToString("yyyy/MM/dd"));
            }

            if (BestBeforeDate != null)
            {
                lstResult.Add("BestBeforeDate=" + BestBeforeDate.Value.ToString("yyyy/MM/dd"));
            }

            if (UseBy != null)
            {
                lstResult.Add("UseBy=" + UseBy.Value.ToString("yyyy/MM/dd"));
            }

            if (SerialNo != null)
            {
                lstResult.Add("SerialNo=" + SerialNo);
            }

            if (LotNumber0 != null)
            {
                lstResult.Add("LotNumber0=" + LotNumber0);
            }

            if (Count != null)
            {
                lstResult.Add("Count=" + Count.ToString());
            }

            if (NetWeight != null)
            {
                lstResult.Add("NetWeight=" + NetWeight.Value.ToString());
            }

            if (Quantity != null)
            {
                lstResult.Add("Quantity=" + Quantity.ToString());
            }

            if (AmountPayable != null)
            {
                lstResult.Add("AmountPayable=" + AmountPayable.Value.ToString());
            }

            if (PricePerUnitSingleMonetaryArea != null)
            {
                lstResult.Add("UnitPriceSingleArea=" + PricePerUnitSingleMonetaryArea.Value.ToString());
            }

            if (PricePerUnit != null)
            {
                lstResult.Add("UnitPrice=" + PricePerUnit.Value.ToString());
            }
            return "{" + String.Join(", ", lstResult.ToArray()) + "}";
        }
    }
}
