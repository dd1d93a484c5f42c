/*
 * Data contracts for partner JSON. Dados holds one partner's id, email, person type and phone, and
 * ListaDados wraps a list of them under "items". PesquisaCPFCNPJ carries a document number with a
 * Paginacao page size for a search request.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    [DataContract]
    public class Dados
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "email")]
        public string Email { get; set; }

        [DataMember(Name = "tipoPessoa")]
        public string TipoPessoa { get; set; }

        [DataMember(Name = "telefone")]
        public string Telefone { get; set; }
    }

    [DataContract]
    public class ListaDados
    {
        [DataMember(Name = "items")]
        public List<Dados> Lista { get; set; }

        /// <summary>
        /// Starts with an empty list, so callers can add items or read Lista without a null check.
        /// </summary>
        public ListaDados()
        {
            this.Lista = new List<Dados>();
        }
    }

    [DataContract]
    public class PesquisaCPFCNPJ
    {
        [DataMember(Name = "documento")]
        public string Documento { get; set; }

        [DataMember(Name = "pagination")]
        public Paginacao Paginacao { get; set; }

        public PesquisaCPFCNPJ()
        {
            this.Paginacao = new Paginacao();
        }
    }

    [DataContract]
    public class Paginacao
    {
        [DataMember(Name = "pageSize")]
        public int PageSize { get; set; }
    }
}
