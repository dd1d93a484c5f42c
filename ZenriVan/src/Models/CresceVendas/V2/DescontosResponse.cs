/*
 * Data contract for the CresceVendas discounts response. It carries the shop id, the user and a
 * nested block listing per-product discounts with the subtotal.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class DescontosResponse : BaseResponse
    {
        /// <summary>
        /// Nested type so the "discounts" JSON object keeps its own products list and subtotal.
        /// </summary>
        [DataContract]
        public class DescontosInternalResponse
        {
            [DataMember(Name = "products")] public List<ProdutoDescontoResponse> Produtos { get; set; }
            [DataMember(Name = "subtotal")] public decimal Subtotal { get; set; }
        }

        [DataMember(Name = "shop_id")] public string ShopId { get; set; }
        [DataMember(Name = "discounts")] public DescontosInternalResponse Descontos { get; set; }
        [DataMember(Name = "user")] public Usuario Usuario { get; set; }
    }
}
