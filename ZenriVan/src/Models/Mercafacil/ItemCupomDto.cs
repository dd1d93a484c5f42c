/*
 * Describes one line of a sale receipt for JSON output: product identity, catalog grouping, unit
 * value, quantity and totals. The profile fills TotalComDesconto as Total minus the source item's
 * discount.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class ItemCupomDto
    {
        [DataMember(Name = "product_name")]
        public string Nome { get; set; }

        [DataMember(Name = "sku")]
        public string Codigo { get; set; }

        [DataMember(Name = "ean")]
        public string CodigoBarras { get; set; }

        [DataMember(Name = "department")]
        public string Departamento { get; set; }

        [DataMember(Name = "group")]
        public string Grupo { get; set; }

        [DataMember(Name = "family")]
        public string Familia { get; set; }

        [DataMember(Name = "unit_value")]
        public decimal ValorUnitario { get; set; }

        [DataMember(Name = "quantity")]
        public decimal Quantidade { get; set; }

        /// <summary>
        /// A double, while quantity and the money values are decimal.
        /// </summary>
        [DataMember(Name = "packing_quantity")]
        public double QuantidadePack { get; set; }

        [DataMember(Name = "total_value")]
        public decimal Total { get; set; }

        [DataMember(Name = "total_value_with_discount")]
        public decimal TotalComDesconto { get; set; }
    }
}
