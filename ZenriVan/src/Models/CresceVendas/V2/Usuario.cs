/*
 * Data contract for a CresceVendas user with name, points, balance, address and st_token.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class Usuario
    {
        [DataMember(Name = "name")] public string Nome { get; set; }
        [DataMember(Name = "total_points")] public int TotalPontos { get; set; }
        [DataMember(Name = "total_balance")] public decimal SaldoTotal { get; set; }
        [DataMember(Name = "address")] public Endereco Endereco { get; set; }
        /// <summary>
        /// Serialized under the JSON name "st_token".
        /// </summary>
        [DataMember(Name = "st_token")] public string stToken { get; set; }
    }
}
