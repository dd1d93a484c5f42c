using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.SGWeb.Central
{
    /// <summary>
    /// Deserialized from the "content" field; the JSON field "items" maps to Itens.
    /// </summary>
    [DataContractAttribute]
    public class Content
    {
        /// <summary>
        /// Lista de lançamentos
        /// </summary>
        [DataMember(Name = "items")]
        public List<Itens> Itens { get; set; }

        /// <summary>
        /// Objeto de paginação
        /// </summary>
        [DataMember(Name = "pagination")]
        public Paginacao Paginacao { get; set; }
    }
}
