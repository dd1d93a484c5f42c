/*
 * Order details as read back. Dates stay as unparsed strings, amounts are doubles, and the items
 * reuse Item.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    public class OrderInfo
    {
        [DataMember(Name = "created_at")]
        public String CreatedAt { get; set; }
        [DataMember(Name = "expiration_date")]
        public String ExpirationDate { get; set; }
        [DataMember(Name = "external_id")]
        public String ExternalId { get; set; }
        [DataMember(Name = "items")]
        public List<Item> Itens { get; set; }
        [DataMember(Name = "order_id")]
        public String OrderId { get; set; }
        [DataMember(Name = "paid_amount")]
        public Double PaidAmount { get; set; }
        [DataMember(Name = "payment_date")]
        public String PaymentDate { get; set; }
        [DataMember(Name = "pix_psp")]
        public String PixPsp { get; set; }
        [DataMember(Name = "status")]
        public String Status { get; set; }
        [DataMember(Name = "total_order")]
        public Double TotalOrder { get; set; }
        [DataMember(Name = "updated_at")]
        public String UpdatedAt { get; set; }
        [DataMember(Name = "wallet")]
        public String Wallet { get; set; }
        [DataMember(Name = "wallet_payment_id")]
        public String WalletPaymentId { get; set; }
    }
}
