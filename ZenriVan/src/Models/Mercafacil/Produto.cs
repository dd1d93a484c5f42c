/*
 * Describes one catalog product as sent in a product list, with code, barcode, name, price, cost,
 * unit, grouping and active flag, all named for JSON by their DataMember attributes.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class Produto
    {
        [DataMember(Name = "active")]
        public bool Ativo { get; set; }

        [DataMember(Name = "cost")]
        public decimal Custo { get; set; }

        [DataMember(Name = "department")]
        public string Departamento { get; set; }

        [DataMember(Name = "ean")]
        public string CodBarras { get; set; }

        [DataMember(Name = "family")]
        public string Familia { get; set; }

        /// <summary>
        /// Filled from the section description, which the product query aliases as group.
        /// </summary>
        [DataMember(Name = "group")]
        public string Secao { get; set; }

        [DataMember(Name = "price")]
        public decimal Preco { get; set; }

        [DataMember(Name = "product_name")]
        public string Nome { get; set; }

        [DataMember(Name = "sku")]
        public string Codigo { get; set; }

        [DataMember(Name = "unit_type")]
        public string UM { get; set; }
    }
}
