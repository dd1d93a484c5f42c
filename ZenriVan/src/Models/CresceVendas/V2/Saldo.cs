/*
 * Data contract for a balance keyed by registration.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class Saldo
    {
        [DataMember(Name = "registration")] public string Registro { get; set; }
        [DataMember(Name = "balance")] public decimal SaldoTotal { get; set; }
    }
}
