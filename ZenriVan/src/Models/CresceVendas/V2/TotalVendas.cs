using System;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    /// <summary>
    /// Sales count and total for one date.
    /// </summary>
    [DataContract]
    public class TotalVendas
    {
        [DataMember(Name = "quantity")]
        public long Quantity { get; set; }

        [DataMember(Name = "total")]
        public decimal Total { get; set; }

        [DataMember(Name = "date")]
        public DateTime Data { get; set; }

        /// <summary>
        /// One shared instance. Every caller gets this same object.
        /// </summary>
        public static readonly TotalVendas Empty = new TotalVendas()
        {
            Data = default,
            Total = decimal.Zero,
            Quantity = 0
        };

        /// <summary>
        /// Returns a new empty instance with Data set to the given date; the shared Empty
        /// instance is not changed.
        /// </summary>
        public static TotalVendas EmptyComData(DateTime data)
        {
            return new TotalVendas()
            {
                Data = data,
                Total = decimal.Zero,
                Quantity = 0
            };
        }
    }
}
