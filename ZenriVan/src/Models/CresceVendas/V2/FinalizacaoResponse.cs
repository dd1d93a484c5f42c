/*
 * CresceVendas finalization response carrying points earned, balance and the user.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class FinalizacaoResponse : BaseResponse
    {
        [DataMember(Name = "points")] public int Pontos { get; set; }
        [DataMember(Name = "balance")] public decimal Saldo { get; set; }
        [DataMember(Name = "user")] public Usuario Usuario { get; set; }
    }
}
