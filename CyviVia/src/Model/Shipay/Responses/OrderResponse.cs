/*
 * Data contract for an order reply, holding the order id, status, wallet, the QR code and its
 * text, a deep link and Pix details.
 */
using System.Runtime.Serialization;

namespace CyviVia.Model.Shipay.Responses
{
    [DataContract]
    public class OrderResponse
    {
        [DataMember(Name = "message")]
        public string Message { get; set; }

        /// <summary>
        /// Kept as raw text; nothing here parses it into a date.
        /// </summary>
        [DataMember(Name = "expiration_date")]
        public string ExpirationDate { get; set; }

        [DataMember(Name = "deep_link")]
        public string DeepLink { get; set; }

        [DataMember(Name = "order_id")]
        public string OrderId { get; set; }

        [DataMember(Name = "pix_dict_key")]
        public string PixDictKey { get; set; }

        [DataMember(Name = "pix_psp")]
        public string PixPsp { get; set; }

        [DataMember(Name = "qr_code")]
        public string QrCode { get; set; }

        [DataMember(Name = "qr_code_text")]
        public string QrCodeText { get; set; }

        [DataMember(Name = "status")]
        public string Status { get; set; }

        [DataMember(Name = "wallet")]
        public string Wallet { get; set; }
    }
}
