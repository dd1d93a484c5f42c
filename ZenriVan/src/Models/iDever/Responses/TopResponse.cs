/*
 * Reply envelope with status code, message and description.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    /// <summary>
    /// Adds a typed Data payload to the base envelope. T must be a reference type.
    /// </summary>
    [DataContract]
    public class TopResponse<T> : TopResponse where T : class
    {
        [DataMember(Name = "data")]
        public T Data { get; set; }
    }

    [DataContract]
    public class TopResponse : GenericResponse
    {
        [DataMember(Name = "statusCode")]
        public int StatusCode { get; set; }
        
        [DataMember(Name = "message")]
        public string Message { get; set; }

        [DataMember(Name = "description")]
        public string Description { get; set; }
    }
}
