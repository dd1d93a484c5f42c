/*
 * Adds a time, a message, success and completion flags and a request id to GenericResponse for a
 * plain acknowledgement reply.
 */
using System;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    public class OKResponse : GenericResponse
    {
        [DataMember(Name = "datetime")]
        public DateTime Datetime { get; set; }
        [DataMember(Name = "msg")]
        public string Message { get; set; }
        [DataMember(Name = "success")]
        public bool Success { get; set; }

        [DataMember(Name = "complete")]
        public bool Complete { get; set; }
        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }
    }
}
