/*
 * Data contract for one sold item sent to CresceVendas: category, subcategory, name, code, unit
 * type, unit value, quantity and line total.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class ItemDto
    {
        [DataMember(Name = "category")]
        public string Categoria { get; set; }

        [DataMember(Name = "subcategory")]
        public string Subcategoria { get; set; }

        [DataMember(Name = "product_name")]
        public string NomeProduto { get; set; }

        [DataMember(Name = "code")]
        public string Codigo { get; set; }

        [DataMember(Name = "unit_type")]
        public string TipoUnidade { get; set; }

        [DataMember(Name = "unit_value")]
        public decimal ValorUntario { get; set; }

        /// <summary>
        /// Decimal, so fractional quantities such as 0.75 are allowed.
        /// </summary>
        [DataMember(Name = "quantity")]
        public decimal Quantidade { get; set; }

        /// <summary>
        /// Sent as given; nothing here derives it from unit value and quantity.
        /// </summary>
        [DataMember(Name = "total_value")]
        public decimal TotalValue { get; set; }
    }
}
