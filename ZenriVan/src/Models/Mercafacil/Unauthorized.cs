/*
 * Error body with a timestamp, message, request id and token.
 */
using System;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class Unauthorized
    {
        [DataMember(Name = "datetime")]
        public DateTime Datetime { get; set; }
        
        /// <summary>
        /// The property is named Message, but it binds to the shorter key "msg".
        /// </summary>
        [DataMember(Name = "msg")]
        public string Message { get; set; }
        
        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }
        
        [DataMember(Name = "token")]
        public string Token { get; set; }
    }
}
