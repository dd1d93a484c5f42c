/*
 * Maps a store record read from the VipCommerce API: each property is bound to its snake_case JSON
 * key through its DataMember name. Fields the contract does not declare are ignored during
 * deserialization.
 */
using System.Runtime.Serialization;

namespace MideZo.Model.VipCommerce.Api
{ 
    [DataContract]
    public class Lojas
    {

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; set; }

        [DataMember(Name = "cnpj")]
        public string Cnpj { get; set; }

        [DataMember(Name = "inscricao_estadual")]
        public string InscricaoEstadual { get; set; }

        [DataMember(Name = "endereco_cep")]
        public string EnderecoCep { get; set; }

        [DataMember(Name = "endereco_logradouro")]
        public string EnderecoLogradouro { get; set; }

        [DataMember(Name = "endereco_numero")]
        public string EnderecoNumero { get; set; }

        /// <summary>
        /// Typed as object, so it takes whatever JSON value arrives (null, string or other) without
        /// a conversion error. Callers must check the runtime type before using it as text.
        /// </summary>
        [DataMember(Name = "endereco_complemento")]
        public object EnderecoComplemento { get; set; }

        [DataMember(Name = "endereco_bairro")]
        public string EnderecoBairro { get; set; }

        [DataMember(Name = "endereco_cidade")]
        public string EnderecoCidade { get; set; }

        [DataMember(Name = "endereco_estado")]
        public string EnderecoEstado { get; set; }

        [DataMember(Name = "tipo_exibicao_retirada")]
        public int TipoExibicaoRetirada { get; set; }

        /// <summary>
        /// Also typed as object, so it holds any JSON value; check its type before reading it.
        /// </summary>
        [DataMember(Name = "observacao_retirada")]
        public object ObservacaoRetirada { get; set; }
    }

}
