using System.Runtime.Serialization;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe que representa um item de um cupom.
    /// </summary>
    public class ItemCupom
    {
        /// <summary>
        /// Nome do produto.
        /// </summary>
        [DataMember(Name = "product_name")]
        public string Nome { get; set; }

        /// <summary>
        /// SKU ou código do produto.
        /// </summary>
        [DataMember(Name = "sku")]
        public string Codigo { get; set; }

        /// <summary>
        /// Código de barras do produto.
        /// </summary>
        [DataMember(Name = "ean")]
        public string CodigoBarras { get; set; }

        /// <summary>
        /// Departamento do produto.
        /// </summary>
        [DataMember(Name = "department")]
        public string Departamento { get; set; }

        /// <summary>
        /// Grupo do produto.
        /// </summary>
        [DataMember(Name = "group")]
        public string Grupo { get; set; }

        /// <summary>
        /// Familia do produto.
        /// </summary>
        [DataMember(Name = "family")]
        public string Familia { get; set; }

        /// <summary>
        /// Preço unitário do produto.
        /// </summary>
        [DataMember(Name = "unit_value")]
        public decimal ValorUnitario { get; set; }

        /// <summary>
        /// Quantidade do item.
        /// </summary>
        [DataMember(Name = "quantity")]
        public decimal Quantidade { get; set; }

        /// <summary>
        /// Quantidade de itens na embalagem.
        /// </summary>
        [DataMember(Name = "packing_quantity")]
        public double QuantidadePack { get; set; }

        /// <summary>
        /// Valor bruto ou total do item, sem descontos nem acréscimos.
        /// </summary>
        [DataMember(Name = "total_value")]
        public decimal Total { get; set; }

        /// <summary>
        /// Desconto do item.
        /// </summary>
        public decimal Desconto { get; set; }

        /// <summary>
        /// Acréscimo do item.
        /// </summary>
        public decimal Acrescimo { get; set; }

        /// <summary>
        /// Unidade da medida do item. Exemplo: KG, UN, CX.
        /// </summary>
        public string UnidadeMedida { get; set; }
    }
}
