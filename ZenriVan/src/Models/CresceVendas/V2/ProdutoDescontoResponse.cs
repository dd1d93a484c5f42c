/*
 * One product line in the discounts response, giving unit value, quantity, a total discount and a
 * per-item discount.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class ProdutoDescontoResponse
    {
        [DataMember(Name = "code")] public string Codigo { get; set; }
        [DataMember(Name = "unit_value")] public decimal ValorUnitario { get; set; }
        [DataMember(Name = "quantity")] public decimal Quantidade { get; set; }
        [DataMember(Name = "discount_value")] public decimal DescontoTotal { get; set; }
        [DataMember(Name = "discount_item")] public decimal DescontoItem { get; set; }
    }
}
