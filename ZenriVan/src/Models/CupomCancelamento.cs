/*
 * Cancellation entries identified by a coupon string, with DataHora kept out of JSON and, in the
 * base class, out of column mapping.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace ZenriVan.Models
{
    [DataContract]
    public class CupomCancelamento
    {
        [DataMember(Name = "coupon")] public string Coupon { get; set; }
        [NotMapped, JsonIgnore] public DateTime DataHora { get; set; }
    }

    [DataContract]
    public class CupomCancelamentoDinamico : CupomCancelamento
    {
        /// <summary>
        /// Hides both base members with new ones; this DataHora drops NotMapped.
        /// </summary>
        [DataMember(Name = "coupon")] public new string Coupon { get; set; }
        [JsonIgnore] public new DateTime DataHora { get; set; }
    }
}
