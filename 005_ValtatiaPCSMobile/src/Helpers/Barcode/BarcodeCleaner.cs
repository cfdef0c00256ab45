/*
 * Filters scanned barcode text down to an allowed set of characters, with two variants of
 * differing strictness. Each method walks the input once and copies the characters that pass its
 * test, in order, into a new string. An empty input gives an empty string, and a null input fails
 * when its Length is read.
 */
using System.Text;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public static class BarcodeCleaner
    {
        /// <summary>
        /// Keeps digits, letters and the code points 0x1d and 0x2d. char.IsNumber and char.IsLetter
        /// accept any Unicode number or letter, not only ASCII.
        /// </summary>
        public static string ElseClean(string strData)
        {
            int intIndex = 0;
            StringBuilder sbData = new StringBuilder();

            // Ex: 03836704750000001350 to 03836704750000001350
            for (intIndex = 0; intIndex < strData.Length; intIndex++)
            {
                if (char.IsNumber(strData[intIndex]) || char.IsLetter(strData[intIndex]) || (strData[intIndex] == 0x1d) || (strData[intIndex] == 0x2d))
                {
                    sbData.Append(strData[intIndex]);
                }
            }

            return sbData.ToString();
        }

        /// <summary>
        /// Stricter than ElseClean: only numbers and code point 0x1d survive, so letters and 0x2d
        /// are dropped.
        /// </summary>
        public static string Clean(string strData)
        {
            int intIndex = 0;
            StringBuilder sbData = new StringBuilder();

            for (intIndex = 0; intIndex < strData.Length; intIndex++)
            {
                if (char.IsNumber(strData[intIndex]) || (strData[intIndex] == 0x1d))
                {
                    sbData.Append(strData[intIndex]);
                }
            }

            return sbData.ToString();
        }
    }
}
