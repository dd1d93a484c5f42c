/*
 * Serializable sale line sent to the remote API. Its JSON names are promo, quant, sku and
 * unit_price, for the promotion flag, quantity, product code and unit price.
 */
namespace MideZo.Model.Scudra.Venda
{
    using System.Runtime.Serialization;

    [DataContract]
    public class ItemVendaScudra
    {
        [DataMember(Name = "promo")]
        public bool Promo { get; set; }

        [DataMember(Name = "quant")]
        public decimal Quant { get; set; }

        [DataMember(Name = "sku")]
        public int Sku { get; set; }

        [DataMember(Name = "unit_price")]
        public decimal UnitPrice { get; set; }
    }
}
