/*
 * Address entry whose fields are all strings except the integer IdEndereco.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{    
    [DataContract]
    public class EnderecoResponse
    {
        [DataMember(Name = "bairro")]
        public string Bairro { get; set; }

        [DataMember(Name = "cep")]
        public string Cep { get; set; }

        [DataMember(Name = "cidade")]
        public string Cidade { get; set; }

        /// <summary>
        /// The only numeric field. CEP, house number and state stay as text, so leading zeros and
        /// mixed formats are kept.
        /// </summary>
        [DataMember(Name = "idEndereco")]
        public int IdEndereco { get; set; }

        [DataMember(Name = "logradouro")]
        public string Logradouro { get; set; }

        [DataMember(Name = "logradouroCMPL")]
        public string LogradouroCmpl { get; set; }

        [DataMember(Name = "logradouroNro")]
        public string LogradouroNro { get; set; }

        [DataMember(Name = "pais")]
        public string Pais { get; set; }

        [DataMember(Name = "tipo")]
        public string Tipo { get; set; }

        [DataMember(Name = "uf")]
        public string Uf { get; set; }
        
    }
}
