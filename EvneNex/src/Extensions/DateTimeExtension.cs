/*
 * Extension methods that return the first and last day of a date's month, with the time part set
 * to midnight.
 */
using System;

namespace EvneNex.Extensions
{
    public static class DateTimeExtension
    {
        public static DateTime PrimeiraDataDoMes(this DateTime data)
        {
            return new DateTime(data.Year, data.Month, 1);
        }

        public static DateTime UltimaDataDoMes(this DateTime data)
        {
            // DaysInMonth accounts for leap years, so February gives day 29 in a leap year and day
            // 28 otherwise.
            return new DateTime(data.Year, data.Month, DateTime.DaysInMonth(data.Year, data.Month));
        }
    }
}
