/*
 * Holds one discount read from a sale conclusion: a product code, a quantity and a value, bound
 * through the DataContract member names code, quantity and value.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    /// <summary>
    /// Classe que armazena os descontos aplicaveis
    /// </summary>
    [DataContract]
    public class DescontoDRO
    {
        [DataMember(Name = "code")]
        public string Codigo { get; set; }
        [DataMember(Name = "quantity")]
        public decimal Quantity { get; set; }
        [DataMember(Name = "value")]
        public decimal Valor { get; set; }
    }
}
