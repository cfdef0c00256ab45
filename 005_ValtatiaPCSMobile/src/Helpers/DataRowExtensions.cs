/*
 * Reads typed values from a DataRow column by name. It returns the fallback when the value is
 * DBNull or when the lookup or conversion throws, as it does for a column that does not exist. The
 * numeric, boolean and Guid readers parse the value's ToString text through Converters, so
 * unparsable text gives that converter's sentinel rather than the caller's default.
 */
using System;
using System.Data;

namespace Valtatia.PCS.Mobile.Helpers
{
    public static class DataRowExtensions
    {
        public static string GetString(this DataRow drRow, string strColumn, string strDefault = "")
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    return drRow[strColumn].ToString();
                }
            }
            catch (Exception ex)
            {
                return strDefault;
            }

            return strDefault;
        }
        public static int GetInt(this DataRow drRow, string strColumn, int intDefault = -1)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    // Text that does not parse returns -1 from ConvertToInteger, not intDefault;
                    // with intDefault 0, a value of abc still returns -1.
                    return Converters.ConvertToInteger(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return intDefault;
            }

            return intDefault;
        }
        public static long GetLong(this DataRow drRow, string strColumn, long lngDefault = -1)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    // Same sentinel rule: unparsable text gives -1 rather than lngDefault.
                    return Converters.ConvertToLong(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return lngDefault;
            }

            return lngDefault;
        }
        public static DateTime GetDateTime(this DataRow drRow, string strColumn)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    // Goes through the value's text in the current culture; text that fails to
                    // parse throws, is caught and gives DateTime.MinValue.
                    return Convert.ToDateTime(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return DateTime.MinValue;
            }

            return DateTime.MinValue;
        }
        public static bool GetBoolean(this DataRow drRow, string strColumn, bool blnDefault = false)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    // Unparsable text such as 1 returns false even when blnDefault is true.
                    return Converters.ConvertToBoolean(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return blnDefault;
            }

            return blnDefault;
        }
        public static decimal GetDecimal(this DataRow drRow, string strColumn, decimal decDefault = -1)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    // As with GetInt, unparsable text gives -1 rather than decDefault.
                    return Converters.ConvertToDecimal(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return decDefault;
            }

            return decDefault;
        }
        public static Guid GetGuid(this DataRow drRow, string strColumn)
        {
            try
            {
                if (drRow[strColumn] != DBNull.Value)
                {
                    return Converters.ConvertToGuid(drRow[strColumn].ToString());
                }
            }
            catch (Exception ex)
            {
                return Guid.Empty;
            }

            return Guid.Empty;
        }

        /// <summary>
        /// There is no try block here, so a missing column throws to the caller instead of
        /// returning false.
        /// </summary>
        public static bool CheckColumn(this DataRow drRow, string strColumn)
        {
            if (drRow[strColumn] != DBNull.Value)
            {
                return true;
            }

            return false;
        }
    }
}
