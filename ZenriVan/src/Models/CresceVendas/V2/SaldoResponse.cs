/*
 * CresceVendas balance response; has_balance is nullable, so a missing value stays null.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class SaldoResponse : BaseResponse
    {
        [DataMember(Name = "has_balance")] public bool? TemSaldo { get; set; }
    }
}
