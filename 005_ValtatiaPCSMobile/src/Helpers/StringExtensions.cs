/*
 * String helpers: blank checks, extension forms of Converters and Utility, and a builder for a
 * quoted SQL value list.
 */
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

        /// <summary>
        /// The negation of IsEmpty, so whitespace-only strings count as having no value.
        /// </summary>
        public static bool HasValue(this string strValue)
        {
            return !strValue.IsEmpty();
        }

        // Extension forms of the Converters methods, as DBSQLTransaction, PCSDatabase and the models call them.
        public static int ConvertToInteger(this string strValue) => Converters.ConvertToInteger(strValue);
        public static long ConvertToLong(this string strValue) => Converters.ConvertToLong(strValue);
        public static decimal ConvertToDecimal(this string strValue) => Converters.ConvertToDecimal(strValue);
        public static bool ConvertToBoolean(this string strValue) => Converters.ConvertToBoolean(strValue);

        /// <summary>
        /// Extension form of Utility.GetSummaryOfObject, as PCSDatabase's log methods call it.
        /// </summary>
        public static string GetSummaryOfObject(this object oObject) => Utility.GetSummaryOfObject(oObject);

        /// <summary>
        /// Splits on commas, trims each part, doubles any single quote and wraps it in quotes, so
        /// "a, O'B" becomes 'a','O''B'; an empty input yields ''.
        /// </summary>
        public static string ToSqlCommaSeperated(this string strCommaSeperated)
        {
            List<string> lstSeparated = new List<string>();
            foreach (string str in strCommaSeperated.Split(','))
            {
                lstSeparated.Add("'" + str.Trim().Replace("'", "''") + "'");
            }

            return string.Join(",", lstSeparated);
        }
    }
}
