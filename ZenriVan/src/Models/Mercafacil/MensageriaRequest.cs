/*
 * Holds a messaging request: a transaction id and a tag, both marked Required for validation, plus
 * an optional input value.
 */
using ZenriVan.JsonConverter;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class MensageriaRequest
    {
        [Required]
        [DataMember(Name = "transaction_id")]
        public string Id { get; set; }
        [Required]
        [DataMember(Name = "tag")]
        public string Tag { get; set; }
        [DataMember(Name = "input_value")]
        public string Input { get; set; }
    }
}
