/*
 * Result shapes: retRenneTra wraps a numeric id inside content, and RetornoGED lists duplicate ids
 * as doubles.
 */
using System.Collections.Generic;

namespace DorveTo.RenneTra
{
    public class retRenneTra
    {
        public RetGED content { get; set; }
        public retRenneTra()
        {
            new RetGED();
        }
    }

    public class RetGED
    {
        public double id { get; set; }
    }

    public class RetornoGED
    {
        public List<double> id_duplicado { get; set; }
    }
}
