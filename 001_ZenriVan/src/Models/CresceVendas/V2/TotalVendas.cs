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
        /// Sets Data on the shared Empty instance and returns it, so all holders of Empty see the
        /// latest date.
        /// </summary>
        public static TotalVendas EmptyComData(DateTime data)
        {
            Empty.Data = data;
            return Empty;
        }
    }
}
