/*
 * Exposes a response's "code" member as an HttpStatusCode for callers to check.
 */
using System.Net;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class BaseResponse
    {
        [DataMember(Name = "code")]
        public HttpStatusCode Code { get; set; }
    }
}
