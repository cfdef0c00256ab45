/*
 * Give the first and last instant of a date's day; DayMax is one tick before the next midnight,
 * 23:59:59.9999999.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers
{
    public static class DateTimeExtensions
    {
        public static DateTime DayMin(this DateTime date) => date.Date;
        public static DateTime DayMax(this DateTime date) => date.Date.AddDays(1).AddTicks(-1);
    }
}
