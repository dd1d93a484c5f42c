using System.Runtime.Serialization;
using System;

namespace MideZo.Model.SGWeb.Central
{
    /// <summary>
    /// Pagination block of the platform response, mapped to camelCase JSON fields. Requests send
    /// IndexFrom, PageIndex and PageSize as query parameters. CentralQuantidade reads only the
    /// first page, so HasNextPage and TotalPages show whether entries were left unread.
    /// </summary>
    [DataContractAttribute]
    public class Paginacao
    {
        /// <summary>
        /// O número da página atual sendo exibida
        /// </summary>
        [DataMember(Name = "pageIndex")]
        public int PageIndex { get; set; }

        /// <summary>
        /// A quantidade de registros que deseja exibir por página 
        /// </summary>
        [DataMember(Name = "pageSize")]
        public int PageSize { get; set; }

        /// <summary>
        /// A quantidade de registros retornados nesta página atual
        /// </summary>
        [DataMember(Name = "totalCountCurrentPage")]
        public int TotalCountCurrentPage { get; set; }

        /// <summary>
        /// A quantidade total registros  
        /// </summary>
        [DataMember(Name = "totalCount")]
        public int TotalCount { get; set; }

        /// <summary>
        /// A quantidade total de paginas  
        /// </summary>
        [DataMember(Name = "totalPages")]
        public int TotalPages { get; set; }

        /// <summary>
        /// Index do registro sendo exibido como o primeiro, 0 seria a primeira página, 1 a segunda, 2 a terceira, e assim por diante até atingir o número de páginas totais. IndexFrom vai sendo incrementado a cada página apresentada.
        /// </summary>
        [DataMember(Name = "indexFrom")]
        public int IndexFrom { get; set; }

        /// <summary>
        /// Falso/Verdadeiro, existe página anterior a essa?
        /// </summary>
        [DataMember(Name = "hasPreviousPage")]
        public bool HasPreviousPage { get; set; }

        /// <summary>
        /// Falso/Verdadeiro, existe próxima página a esta?
        /// </summary>
        [DataMember(Name = "hasNextPage")]
        public bool HasNextPage { get; set; }
    }
}
