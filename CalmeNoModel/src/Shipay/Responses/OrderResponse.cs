/*
 * Data contract for the reply to an order request. It carries the order id and status, the payment
 * QR code as an image field and as text, a deep link, and the wallet and Pix details tied to the
 * order. All fields are kept as strings, except where the names show otherwise.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace CalmeNo.Model.Shipay.Responses
{
    [DataContract]
    public class OrderResponse
    {
        [DataMember(Name = "message")]
        public String Message { get; set; }

        /// <summary>
        /// Backend: expiration_date
        /// Data em que o pedido irá expirar(Formato: YYYY-MM-DD HH:mm: ss)
        /// </summary>
        [DataMember(Name = "expiration_date")]
        public String ExpirationDate { get; set; }

        [DataMember(Name = "deep_link")]
        public String DeepLink { get; set; }

        /// <summary>
        /// Identifier of the created order as the remote side returns it.
        /// </summary>
        [DataMember(Name = "order_id")]
        public String OrderId { get; set; }

        /// <summary>
        /// Backend: pix_dict_key
        /// </summary>
        [DataMember(Name = "pix_dict_key")]
        public String PixDictKey { get; set; }

        [DataMember(Name = "pix_psp")]
        public String PixPsp { get; set; }

        /// <summary>
        /// Backend: qr_code
        /// </summary>
        [DataMember(Name = "qr_code")]
        public String QrCode { get; set; }

        /// <summary>
        /// Backend: qr_code_text
        /// </summary>
        [DataMember(Name = "qr_code_text")]
        public String QrCodeText { get; set; }

        /// <summary>
        /// Status is kept as raw text; no mapping to an enum is done here.
        /// </summary>
        [DataMember(Name = "status")]
        public String Status { get; set; }

        /// <summary>
        /// Wallet the order was created for, matching a wallet entry's wallet field.
        /// </summary>
        [DataMember(Name = "wallet")]
        public String Wallet { get; set; }
    }
}
