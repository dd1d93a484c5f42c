/*
 * One item row linked to a MPedidoCompra header through the shared Cm11_Num and Cm11_Empresa pair,
 * with Cm11_Item numbering it within that header. Prices, quantities and discounts are plain
 * decimals, with no calculation between them.
 */
namespace MideZo.Models.Comercial
{
    public class MPedidoCompraItens
    {
        public long Cm11_Num { get; set; }
        public int Cm11_Empresa { get; set; }
        public int Cm11_Item { get; set; }
        public long Es1_Cod { get; set; }
        public decimal Cm11_PrCompra { get; set; }
        public decimal Cm11_Quant { get; set; }
        public decimal Cm11_VlDesc1 { get; set; }
        public decimal Cm11_Desconto { get; set; }
        public decimal Cm11_Margem { get; set; }
        public decimal Cm11_PrVarejo { get; set; }
        public decimal Cm11_Emb { get; set; }
        public decimal Cm11_Ipi { get; set; }
        public long Cg2_Cod { get; set; }
        public bool Cm11_Bonificado { get; set; }
        public string Cm11_UmCompra { get; set; }
        public decimal Cm11_VrSubsidio { get; set; }
        public decimal Cm11_PrCompraSubsidio { get; set; }
        /// <summary>
        /// Defaults to the lowercase string "c", while Cm11_UmCompra starts null, so the two differ
        /// on a fresh instance.
        /// </summary>
        public string Cm11_Um { get; set; } = "c";
    }
}
