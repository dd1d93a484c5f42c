/*
 * Order payload with an expiration and an option to allow the amount to change. The wallet is
 * fixed to "pix".
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    public class OrderVariableExpiration
    {
        [DataMember(Name = "allow_amount_change")] public bool AllowAmountChange { get; set; }

        [DataMember(Name = "buyer")] public Buyer Buyer { get; set; }

        /// <summary>
        /// Internal, so only code in this assembly can set it; unlike Order, it carries no
        /// JsonIgnore.
        /// </summary>
        [DataMember(Name = "callback_url")] internal String CallbackUrl { get; set; }

        [DataMember(Name = "expiration")] [Required]
        public int Expiration { get; set; }

        [DataMember(Name = "items")] [Required]
        public List<Item> Items { get; set; }

        [DataMember(Name = "order_ref")] [Required]
        public String OrderRef { get; set; }

        [DataMember(Name = "pix_dict_key")] public String PixDictKey { get; set; }

        [DataMember(Name = "total")] [Required]
        public Double Total { get; set; }

        /// <summary>
        /// Get-only with an initializer, so every instance writes "pix" and no setter can change
        /// it.
        /// </summary>
        [DataMember(Name = "wallet")] [Required]
        public String Wallet { get; } = "pix";
    }
}
