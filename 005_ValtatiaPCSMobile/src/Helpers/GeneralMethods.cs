/*
 * Tests whether text parses as an int or a decimal, and parses it with 0 as the fallback, unlike
 * Converters, which returns -1.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class GeneralMethods
    {
        public static bool IsInteger(string strValue)
        {
            if (Int32.TryParse(strValue, out int intValue))
            {
                return true;
            }

            return false;
        }
        public static bool IsDecimal(string strValue)
        {
            if (decimal.TryParse(strValue, out decimal decValue))
            {
                return true;
            }

            return false;
        }

        public static int ParseInteger(string strValue)
        {
            if (Int32.TryParse(strValue, out int intValue))
            {
                return intValue;
            }

            return 0;
        }
        /// <summary>
        /// Null, empty or out-of-range text gives 0, the same result as a real zero.
        /// </summary>
        public static decimal ParseDecimal(string strValue)
        {
            if (decimal.TryParse(strValue, out decimal decValue))
            {
                return decValue;
            }

            return 0;
        }
    }
}
