/*
 * Extension methods returning the first or last day of a date's month at midnight, with
 * PrimeiroDiaDoMes an alias of PrimeiraDataDoMes.
 */
using System;

namespace ZenriVan.Extensions
{
    static class DateTimeExtension
    {
        public static DateTime PrimeiroDiaDoMes(this DateTime data) => data.PrimeiraDataDoMes();

        public static DateTime PrimeiraDataDoMes(this DateTime data) =>
            new DateTime(year: data.Year, month: data.Month, day: 1);

        /// <summary>
        /// DaysInMonth accounts for leap years, so any date in February of a leap year yields the
        /// 29th.
        /// </summary>
        public static DateTime UltimaDataDoMes(this DateTime data) =>
            new DateTime(year: data.Year, month: data.Month, day: DateTime.DaysInMonth(data.Year, data.Month));
    }
}
