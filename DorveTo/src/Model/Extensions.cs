/*
 * Internal extension helpers: a membership test over a params list, and a month difference between
 * two dates.
 */
using System;
using System.Linq;

namespace DorveTo.Model
{
    internal static class Extensions
    {
        public static bool In<T>(this T item, params T[] items)
        {
            if (items == null)
                throw new ArgumentNullException("items");

            // Contains uses default equality, so In() with no arguments returns false.
            return items.Contains(item);
        }

        public static int TotalMonths(this DateTime start, DateTime end)
        {
            // Days are ignored: year 10 month 11 to year 11 month 2 gives 134 - 131 = 3, and an
            // earlier end gives a negative count.
            return end.Year * 12 + end.Month - start.Year * 12 - start.Month;
        }
    }
}
