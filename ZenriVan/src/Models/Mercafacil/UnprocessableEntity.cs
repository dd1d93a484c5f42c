/*
 * Error body listing validation messages, with a timestamp, request id and success flag.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class UnprocessableEntity
    {
        [DataMember(Name = "datetime")]
        public DateTime Datetime { get; set; }

        /// <summary>
        /// Plain strings, one per error, with no field or code attached to each.
        /// </summary>
        [DataMember(Name = "errors")]
        public List<string> Errors { get; set; }

        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }

        [DataMember(Name = "success")]
        public bool Success { get; set; }
    }
}
