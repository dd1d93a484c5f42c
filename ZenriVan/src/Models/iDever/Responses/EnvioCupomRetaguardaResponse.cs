/*
 * Back-office receipt submission reply that shares the status fields of EnvioCupomResponse.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    public class EnvioCupomRetaguardaResponse : GenericResponse
    {
        [DataMember(Name = "statusCode")]
        public int StatusCode { get; set; }
        
        [DataMember(Name = "message")]
        public string Message { get; set; }
        
        [DataMember(Name = "description")]
        public string Description { get; set; }
        
        /// <summary>
        /// Its data is a list of Protocolo, one per receipt, rather than a single Data object.
        /// </summary>
        [DataMember(Name = "data")]
        public List<Protocolo> Data { get; set; }
    }
}
