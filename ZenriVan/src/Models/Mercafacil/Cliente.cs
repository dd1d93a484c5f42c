using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    /// <summary>
    /// Classe que representa um cliente que é identificado no cupom de venda.
    /// </summary>
    [DataContract]
    public class Cliente
    {
        /// <summary>
        /// Código do cliente, geralmente o CPF.
        /// </summary>
        [DataMember(Name = "document_no")]
        public string Cpf { get; set; }

        /// <summary>
        /// Telefone do cliente.
        /// </summary>
        [DataMember(Name = "phone")]
        public string Telefone { get; set; }
    }
}
