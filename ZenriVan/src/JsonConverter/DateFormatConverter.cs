/*
 * Newtonsoft ISO date converter that reads and writes dates in the format string it is given.
 */
using Newtonsoft.Json.Converters;

namespace ZenriVan.JsonConverter
{
    public class DateFormatConverter : IsoDateTimeConverter
    {
        public DateFormatConverter(string format)
        {
            DateTimeFormat = format;
        }
    }
}
