using System;
using System.Collections.Generic;
using System.Linq;

namespace Valtatia.PCS.Mobile.Helpers
{
    public static class StringExtensions
    {
        public static bool IsEmpty(this string strValue)
        {
            return string.IsNullOrWhiteSpace(strValue);
        }

        public static bool HasValue(this string strValue)
        {
            return !strValue.IsEmpty();
        }

        /// <summary>
        /// Wraps each trimmed item in single quotes and doubles any embedded quote, e.g. "a, b'c"
        /// gives 'a','b''c'. An empty input yields a single ''.
        /// </summary>
        public static string ToSqlCommaSeperated(this string strCommaSeperated)
        {
            List<string> lstSeperated = new List<string>();
            foreach (string str in strCommaSeperated.Split(','))
            {
                lstSeperated.Add("'" + str.Trim().Replace("'", "''") + "'");
            }

            return string.Join(",", lstSeperated);
        }
    }
}
