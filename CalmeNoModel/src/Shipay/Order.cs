/*
 * Order payload with buyer, items, reference, total and wallet, using snake_case names from
 * DataMember.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    public class Order
    {
        [DataMember(Name = "buyer")] public Buyer Buyer { get; set; }

        /// <summary>
        /// JsonIgnore makes Json.NET skip this property even though DataMember names it, so
        /// callback_url is left out of JSON that Json.NET writes.
        /// </summary>
        [JsonIgnore]
        [DataMember(Name = "callback_url")] public String CallbackUrl { get; set; }

        [DataMember(Name = "items")] [Required]
        public List<Item> Items { get; set; }

        [DataMember(Name = "order_ref")] [Required]
        public String OrderRef { get; set; }

        [DataMember(Name = "pix_dict_key")] public String PixDictKey { get; set; }

        [DataMember(Name = "total")] [Required]
        public Double Total { get; set; }

        [DataMember(Name = "wallet")] [Required]
        public String Wallet { get; set; }
    }
}
