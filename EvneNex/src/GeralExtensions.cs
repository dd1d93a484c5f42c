/*
 * Generic membership test and a whole-month difference between two DateTime values.
 */
using System;
using System.Linq;

namespace EvneNex
{
    static class GeralExtensions
    {
        public static bool In<T>(this T item, params T[] items)
        {
            if (items == null)
                throw new ArgumentNullException("items");

            return items.Contains(item);
        }

        public static int TotalMonths(this DateTime start, DateTime end)
        {
            // Counts months as year*12+month, start minus end, ignoring days: start in month 5 and
            // end in month 2 of the same year gives 3.
            return (start.Year * 12 + start.Month) - (end.Year * 12 + end.Month);
        }
    }
}
