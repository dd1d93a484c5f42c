/*
 * Holds the paging block of an API list response. HasNextPage and CurrentPage let a caller decide
 * whether to request another page.
 */
using System.Runtime.Serialization;

namespace MideZo.Model.VipCommerce.Api
{ 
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
        /// Typed as object, so a null or numeric limit both deserialize without error.
        /// </summary>
        [DataMember(Name = "limit")]
        public object Limit { get; set; }
    }
}
