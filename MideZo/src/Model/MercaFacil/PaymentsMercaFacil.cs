/*
 * Describes one payment of a coupon as a data contract: payment form, amount and number of
 * instalments.
 */
using System.Runtime.Serialization;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class PaymentsMercaFacil
    {
        [DataMember(Name = "payment_form")]
        public string PaymentForm { get; set; }


        [DataMember(Name = "amount")]
        public decimal Amount { get; set; }


        [DataMember(Name = "instalments")]
        public int Instalments { get; set; }
    }
}
