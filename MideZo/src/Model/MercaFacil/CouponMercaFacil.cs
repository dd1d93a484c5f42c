/*
 * Defines the JSON shape of a sale coupon, with totals, date, time, items and payments, and of a
 * cancellation that carries only the coupon identifier. Each JSON member name comes from its
 * DataMember attribute, not from the property name.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class CouponMercaFacil
    {
        [DataMember(Name = "client_id")]
        public string ClientId { get; set; }

        [DataMember(Name = "operator_id")]
        public string OperatorId { get; set; }

        [DataMember(Name = "coupon")]
        public string Coupon { get; set; }

        [DataMember(Name = "total_value")]
        public decimal TotalValue { get; set; }

        [DataMember(Name = "total_value_with_discount")]
        public decimal TotalValueWithDiscount { get; set; }

        [DataMember(Name = "date")]
        public string Date { get; set; }

        [DataMember(Name = "time")]
        public string Time { get; set; }

        [DataMember(Name = "items")]
        public List<ItemsMercaFacil> Items { get; set; }

        [DataMember(Name = "payments")]
        public List<PaymentsMercaFacil> Payments { get; set; }

        /// <summary>
        /// Starts both lists empty, so callers can add items and payments right away and an
        /// unfilled list serializes as an empty array rather than null.
        /// </summary>
        public CouponMercaFacil()
        {
            Payments = new List<PaymentsMercaFacil>();
            Items = new List<ItemsMercaFacil>();
        }

    }

    [DataContract]
    public class CouponCancellationMercaFacil
    {
        [DataMember(Name = "coupon")]
        public string Coupon { get; set; }

        public CouponCancellationMercaFacil()
        {
        }

    }
}
