/*
 * Splits a retail barcode into a product code and an optional embedded price, following a format
 * string where C is product code, V is a check digit and P is price in cents. The constructor runs
 * ParseBarcode once and the getters expose the results. Codes of 11–13 digits are normalised
 * first. Then a 02/03 or 20–29 prefix selects a price-embedded layout from the format string,
 * other codes take their first 12 digits with price 0, 14-digit codes take digits 1–12, and any
 * other length is kept whole.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public class EAN13Parser
    {
        /// <summary>
        /// Compared against the upper-cased symbol name, so "upc_a" also matches.
        /// </summary>
        private const string UPCA = "UPC_A";
        private string m_strProductCode = "";
        private string m_strProductCustCode = "";
        private decimal m_decPrice;
        private decimal m_decWeight;
        /// <summary>
        /// Set only for the CCCCCCC layouts and the 20–29 default layout.
        /// </summary>
        private bool m_blnIsEAN13RetailEmbeddedBarcode;

        public bool IsEAN13RetailEmbeddedBarcode
        {
            get { return m_blnIsEAN13RetailEmbeddedBarcode; }
        }
        public string ProductCode
        {
            get { return m_strProductCode; }
        }

        public string ProductCustCode
        {
            get { return m_strProductCustCode; }
        }

        public decimal ProductPrice
        {
            get { return m_decPrice; }
        }

        public decimal Weight
        {
            get { return m_decWeight; }
        }

        public EAN13Parser(string strData, string strPriceEmbeddedBarcodeFormat, string strSymbolName)
        {
            ParseBarcode(strData, strPriceEmbeddedBarcodeFormat, strSymbolName);
        }

        #region "Barcode Functions are here"
        private void ParseBarcode(string strData, string strPriceEmbeddedBarcodeFormat, string strSymbolName)
        {
            // strData must not be null, and strSymbolName must not be null when strData has 12 or
            // 13 digits.
            if (strData.Length == 11 || strData.Length == 12 || strData.Length == 13)
            {
                // An 11-digit code is padded to 12: "12345678901" becomes "012345678901". A
                // 12-digit UPC_A code not starting with 0 becomes 13 digits, so "712345678901"
                // becomes "0712345678901".
                if (strData.Length == 11)
                    strData = strData.PadLeft(12, '0');
                else
                    if (strSymbolName.ToUpper() == UPCA && strData.Length == 12 && !strData.StartsWith("0"))
                        strData = strData.PadLeft(13, '0');

                if (strData.StartsWith("02") || strData.StartsWith("03"))
                {
                    switch (strPriceEmbeddedBarcodeFormat)
                    {
                        // For "0212349123453": product code "1234", then the check digit at index
                        // 6 is skipped, then price "12345" / 100 = 123.45.
                        case "02CCCCVPPPPP":
                            m_strProductCode = strData.Substring(2, 4);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(7, 5)) / 100;
                            break;
                        case "02CCCCCVPPPP":
                            m_strProductCode = strData.Substring(2, 5);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(8, 4)) / 100;
                            break;
                        case "02CCCCCCPPPP":
                            m_strProductCode = strData.Substring(2, 6);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(8, 4)) / 100;
                            break;
                        // This 12-letter key belongs to the 02/03 branch. The 20–29 branch matches
                        // the 13-letter "CCCCCCCPPPPPP" instead, so the format string must fit the
                        // prefix.
                        case "CCCCCCCPPPPP":
                            m_blnIsEAN13RetailEmbeddedBarcode = true;
                            m_strProductCode = strData.Substring(0, 7);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(7, 5)) / 100;
                            break;
                        default:
                            // An unrecognised format gives the first 12 digits as the code and no
                            // price.
                            m_strProductCode = strData.Substring(0, 12);
                            m_decPrice = 0;
                            break;
                    }

                }
                else if (strData.StartsWith("20") || strData.StartsWith("21") || strData.StartsWith("22") || strData.StartsWith("23") || strData.StartsWith("24")
                 || strData.StartsWith("25") || strData.StartsWith("26") || strData.StartsWith("27") || strData.StartsWith("28") || strData.StartsWith("29"))
                {
                    switch (strPriceEmbeddedBarcodeFormat)
                    {
                        // For "2001234512346": digits 1–5 are "00123", converted through long to
                        // "123" to drop leading zeros. If the conversion returns -1 or less, the
                        // raw digits stay. The price is "5123" / 100 = 51.23.
                        case "2CCCCCVPPPP":
                            m_strProductCode = strData.Substring(1, 5);
                            Int64 lngProductCode = Converters.ConvertToLong(m_strProductCode);
                            if (lngProductCode > -1)
                            {
                                m_strProductCode = lngProductCode.ToString();
                            }
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(7, 4)) / 100;
                            break;
                        case "CCCCCCCPPPPPP":
                            m_blnIsEAN13RetailEmbeddedBarcode = true;
                            m_strProductCode = strData.Substring(0, 7);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(7, 5)) / 100;
                            break;
                        // Unlike the 02/03 branch, an unrecognised format here still reads a
                        // price: product code from digits 0–5, price from digits 7–11.
                        default:
                            m_blnIsEAN13RetailEmbeddedBarcode = true;
                            m_strProductCode = strData.Substring(0, 6);
                            m_decPrice = Converters.ConvertToDecimal(strData.Substring(7, 5)) / 100;
                            break;
                    }
                }
                else
                {
                    m_strProductCode = strData.Substring(0, 12);
                    m_decPrice = 0;
                }
            }
            else if (strData.Length == 14)
            {
                // Drops the first digit of a 14-digit code and its last digit, keeping the 12 in
                // between.
                m_strProductCode = strData.Substring(1, 12);
                m_decPrice = 0;
            }
            else
            {
                //Probably PLU
                m_strProductCode = strData;
                m_decPrice = 0;
            }
        }
        #endregion
    }
}
