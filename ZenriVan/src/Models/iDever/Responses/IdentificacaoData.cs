/*
 * Person identification reply: identity fields, messages, and lists of phones, addresses, emails,
 * campaigns, forms and preferences.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class IdentificacaoData
    {
        [DataMember(Name = "nomeRazao")]
        public string NomeRazao { get; set; }

        [DataMember(Name = "cpfCnpj")]
        public string CpfCnpj { get; set; }

        [DataMember(Name = "idPessoa")]
        public int IdPessoa { get; set; }

        /// <summary>
        /// Non-nullable DateTime, so a missing value reads as DateTime.MinValue instead of null.
        /// The same holds for DtaInclusao.
        /// </summary>
        [DataMember(Name = "dtaNascFund")]
        public DateTime DtaNascFund { get; set; }

        [DataMember(Name = "sexo")]
        public string Sexo { get; set; }

        [DataMember(Name = "tratamento")]
        public string Tratamento { get; set; }

        [DataMember(Name = "mensagem")]
        public string Mensagem { get; set; }

        [DataMember(Name = "mensagemCliente")]
        public string MensagemCliente { get; set; }

        [DataMember(Name = "dtaInclusao")]
        public DateTime DtaInclusao { get; set; }

        /// <summary>
        /// Uses the Telefone class nested inside TelefoneResponse.
        /// </summary>
        [DataMember(Name = "telefones")]
        public List<TelefoneResponse.Telefone> Telefones { get; set; }

        /// <summary>
        /// Named in the singular but holds a list, so a person can have several addresses.
        /// </summary>
        [DataMember(Name = "endereco")]
        public List<EnderecoResponse> Endereco { get; set; }

        [DataMember(Name = "email")]
        public List<EmailResponse> Email { get; set; }

        [DataMember(Name = "campanhas")]
        public List<CampanhaResponse> Campanhas { get; set; }

        [DataMember(Name = "formularios")]
        public List<FormularioResponse> Formularios { get; set; }

        [DataMember(Name = "preferencias")]
        public List<PreferenciaResponse> Preferencias { get; set; }
    }
}
