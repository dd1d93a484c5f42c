/*
 * One element of MProdutoES1.Composicao, keyed by Es1_Cod and Es1_Empresa and numbered by Es1_Item
 * and ContItem, with quantity, unit, cost, price and loss values. Several settings, such as
 * Es1_Baixa and Es1_TipoComposicao, are plain int codes, not enums.
 */
namespace MideZo.Models.Geral
{
    public class MProdutoES1C
    {
        public long Es1_Cod { get; set; }
        public int Es1_Empresa { get; set; }
        public int Es1_Item { get; set; }
        public int ContItem { get; set; }
        public decimal Es1_Quant { get; set; }
        public string Es1_Um { get; set; }
        public decimal Es1_Prcusto { get; set; }
        public decimal Es1_CustoApl { get; set; }
        /// <summary>
        /// An int here, unlike the string Es1_Ativo on MProdutoES1.
        /// </summary>
        public int Es1_Ativo { get; set; }
        public int Es1_Baixa { get; set; }
        public decimal Es1_Quebra { get; set; }
        public decimal Es1_PrecoPdv { get; set; }
        public int Es1_TipoComposicao { get; set; }
        public int Es1_Compoequebra { get; set; }
        public int Es1_Embalagem { get; set; }
        public int Quantidade_Fixa { get; set; }
        public decimal Es1_CustoAdicional { get; set; }
        public int Es1_OcultarItensAcabamento { get; set; }
    }
}
