/*
 * Container class whose only member is the nested Telefone contract.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    public class TelefoneResponse
    {
        [DataContract]
        public class Telefone
        {
            [DataMember(Name = "complemento")]
            public string Complemento { get; set; }

            /// <summary>
            /// Ddd is decimal and Numero is long, so neither keeps leading zeros.
            /// </summary>
            [DataMember(Name = "ddd")]
            public decimal Ddd { get; set; }

            [DataMember(Name = "idTelefone")]
            public int IdTelefone { get; set; }

            [DataMember(Name = "numero")]
            public long Numero { get; set; }

            [DataMember(Name = "preferencial")]
            public bool Preferencial { get; set; }
        }
    }
}
