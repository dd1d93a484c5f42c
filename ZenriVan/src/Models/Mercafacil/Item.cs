/*
 * Describes one item by barcode, code, quantity and total value, with JSON names set by its
 * DataMember attributes.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class Item
    {
        [DataMember(Name = "ean")]
        public string CodigoBarras { get; set; }
        [DataMember(Name = "quantity")]
        public decimal Quantidade { get; set; }
        [DataMember(Name = "sku")]
        public string Codigo { get; set; }
        [DataMember(Name = "total_value")]
        public decimal Total { get; set; }
    }
}
