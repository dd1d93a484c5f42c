/*
 * Balance reply carrying a decimal Saldo.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class SaldoData
    {
        [DataMember(Name = "saldo")]
        public decimal Saldo { get; set; }
    }
}
