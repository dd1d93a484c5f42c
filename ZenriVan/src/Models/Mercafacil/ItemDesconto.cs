/*
 * Reports the discount applied to one item, identified by sale, code and barcode, with its
 * quantity and its total value before and after the discount.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class ItemDesconto
    {
        [DataMember(Name = "sale")]
        public string Sale { get; set; }

        [DataMember(Name = "sku")]
        public string Codigo { get; set; }

        [DataMember(Name = "ean")]
        public string CodigoBarras { get; set; }

        [DataMember(Name = "quantity")]
        public decimal Quantidade { get; set; }

        [DataMember(Name = "discount_value")]
        public decimal ValorDesconto { get; set; }

        [DataMember(Name = "total_value_without_discount")]
        public decimal ValorTotalSemDesconto { get; set; }

        [DataMember(Name = "total_value_with_discount")]
        public decimal ValorTotalComDesconto { get; set; }
    }
}
