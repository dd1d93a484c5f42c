/*
 * Data contract for a product discount: code, original price, final price and a quantity limit.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class ProdutoDesconto
    {
        [DataMember(Name = "code")]
        public string CodigoProduto { get; set; }

        [DataMember(Name = "price")]
        public decimal Preco { get; set; }

        [DataMember(Name = "final_price")]
        public decimal PrecoFinal { get; set; }

        [DataMember(Name = "limit")]
        public int Limite { get; set; }
    }
}
