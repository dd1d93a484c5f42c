/*
 * Data contract for a CresceVendas address, mapping English JSON names to Portuguese properties.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class Endereco
    {
        [DataMember(Name = "street")] public string Rua { get; set; }
        /// <summary>
        /// Nullable, so an absent or null number stays null instead of becoming 0.
        /// </summary>
        [DataMember(Name = "number")] public int? Numero { get; set; }
        [DataMember(Name = "district")] public string Bairro { get; set; }
        [DataMember(Name = "adjunct")] public string Complemento { get; set; }
        [DataMember(Name = "city")] public string Cidade { get; set; }
        [DataMember(Name = "state")] public string Estado { get; set; }
        [DataMember(Name = "zipcode")] public string Cep { get; set; }
    }
}
