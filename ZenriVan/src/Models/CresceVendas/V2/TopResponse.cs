/*
 * Generic CresceVendas wrapper that adds a typed "response" payload to GenericResponse.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class TopResponse<T> : GenericResponse where T : BaseResponse
    {
        [DataMember(Name = "response")]
        public T Response { get; set; }
    }
}
