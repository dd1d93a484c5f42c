/*
 * Data contract for one payment wallet: its display name, logo, minimum payment, Pix key and
 * provider, and its setting id and name.
 */
using System.Runtime.Serialization;

namespace CyviVia.Model.Shipay
{
    [DataContract]
    public class Wallet
    {
        [DataMember(Name="active")]
        public bool Active { get; set; }

        [DataMember(Name="friendly_name")]
        public string FriendlyName { get; set; }

        [DataMember(Name ="logo")]
        public string Logo { get; set; }

        [DataMember(Name ="minimum_payment")]
        public decimal MinimumPayment { get; set; }

        [DataMember(Name ="pix_dict_key")]
        public string PixDictKey { get; set; }

        [DataMember(Name ="pix_psp")]
        public string PixPsp { get; set; }

        /// <summary>
        /// The JSON field named "wallet" holds the wallet identifier and is exposed here as Id.
        /// </summary>
        [DataMember(Name ="wallet")]
        public string Id { get; set; }

        [DataMember(Name ="wallet_setting_id")]
        public string WalletSettingId { get; set; }

        [DataMember(Name ="wallet_setting_name")]
        public string WalletSettingName { get; set; }
    }
}
