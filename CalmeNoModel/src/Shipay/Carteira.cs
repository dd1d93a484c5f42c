/*
 * Data contract for one wallet entry as returned in JSON. It holds the wallet's identity, display
 * name, logo, active flag, minimum payment and Pix key data.
 */
using CalmeNo.Logging.Shipay;
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    public class Carteira
    {
        [DataMember(Name = "active")]
        public Boolean Active { get; set; }

        [DataMember(Name = "friendly_name")]
        public String FriendlyName { get; set; }

        [DataMember(Name = "logo")]
        public String Logo { get; set; }

        [DataMember(Name = "minimum_payment")]
        public Decimal MinimumPayment { get; set; }

        [DataMember(Name = "pix_dict_key")]
        public String PixDictKey { get; set; }

        [DataMember(Name = "pix_psp")]
        public String PixPsp { get; set; }

        /// <summary>
        /// The JSON field "wallet" is bound to Id, so the wallet's identifier is read from that
        /// field.
        /// </summary>
        [DataMember(Name = "wallet")]
        public String Id { get; set; }

        [DataMember(Name = "wallet_setting_id")]
        public String WalletSettingId { get; set; }

        [DataMember(Name = "wallet_setting_name")]
        public String WalletSettingName { get; set; }
    }
}
