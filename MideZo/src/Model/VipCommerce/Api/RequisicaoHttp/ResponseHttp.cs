/*
 * Shapes of the JSON replies returned by the API. GravarRegistroEnviado deserialises ResponseHttp
 * to get the id a POST assigned. ResponseHttpPrecoEstoque holds a list of price-and-stock ids plus
 * optional paging details.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.VipCommerce.Api.RequisicaoHttp
{
    [DataContract]
    public class Data
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }
    }
    [DataContract]
    public class ResponseHttp
    {
        [DataMember(Name = "success")]
        public bool Success { get; set; }
        [DataMember(Name = "data")]
        public Data Data { get; set; } 
    }
    
    [DataContract]
    public class DataPrecoEstoque
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }
    }
    [DataContract]
    public class ResponseHttpPrecoEstoque
    {
        [DataMember(Name = "success")]
        public bool Success { get; set; }
        [DataMember(Name = "data")]
        public List<DataPrecoEstoque> Data { get; set; } 
        /// <summary>
        /// With no Name given, the JSON key is the property name, pagination. IsRequired false lets
        /// a reply without it deserialise, leaving the property null.
        /// </summary>
        [DataMember(IsRequired = false)]
        public Pagination pagination { get; set; } 
    }

    [DataContract]
    public class Pagination
    {
        [DataMember(Name = "page_count")]
        public int PageCount { get; set; }
        [DataMember(Name = "current_page")]
        public int CurrentPage { get; set; }
        [DataMember(Name = "has_next_page")]
        public bool HasNextPage { get; set; }
        [DataMember(Name = "has_prev_page")]
        public bool HasPrevPage { get; set; }
        [DataMember(Name = "count")]
        public int Count { get; set; }
        /// <summary>
        /// Typed as object, so whatever JSON value arrives is kept without conversion.
        /// </summary>
        [DataMember(Name = "limit")]
        public object Limit { get; set; }
    }
}
