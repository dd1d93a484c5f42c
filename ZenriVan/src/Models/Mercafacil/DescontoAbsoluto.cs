/*
 * Carries one discount amount tied to a sale identifier; the discount response uses this shape for
 * both its absolute and its payment discount.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class DescontoAbsoluto
    {
        [DataMember(Name = "sale")]
        public string Sale { get; set; }

        [DataMember(Name = "discount_value")]
        public decimal Valor { get; set; }
    }
}
