/*
 * One row for an Es1_Cod in an Es1_Empresa, with status flags, package quantities, prices, stock
 * and reserve quantities, yield and split settings. Its component rows are held in Composicao as
 * MProdutoES1C items keyed by the same Es1_Cod and Es1_Empresa.
 */
using System.Collections.Generic;

namespace MideZo.Models.Geral
{
    public class MProdutoES1
    {
        public long Es1_Cod { get; set; }
        public int Es1_Empresa { get; set; }
        /// <summary>
        /// A string here, while MProdutoES1C.Es1_Ativo is an int, so the two cannot be compared
        /// directly.
        /// </summary>
        public string Es1_Ativo { get; set; }
        public bool Es1_Suspenso { get; set; }
        public bool Es1_Sazonal { get; set; }
        public decimal Es1_QEmbv { get; set; }
        public decimal Es1_QEmbc { get; set; }
        public string Es1_Um { get; set; }
        public decimal Es1_PrVarejo { get; set; }
        public decimal Es1_PrCusto { get; set; }
        public decimal Es1_PrCompra { get; set; }
        /// <summary>
        /// Shares its name with MProdutoES2.Es2_Qatu, but it is a separate copy, not linked to any
        /// MProdutoES2.
        /// </summary>
        public decimal Es2_Qatu { get; set; }
        public int Cg9_Cod { get; set; }
        public decimal Es1_Qatu_Reserva { get; set; }
        public int Es1_BaixaComposto { get; set; }
        public int Es1_Composto { get; set; }
        public decimal Es1_PrAtacado { get; set; }
        public int Es1_TipoRendimento { get; set; }
        public decimal Es1_RendimentoUn { get; set; }
        public decimal Es1_Rendimento { get; set; }
        public int Es1_Desmembramento_Tipo { get; set; }
        public int Es1_Pesol { get; set; }
        public decimal Es1_Quebra { get; set; }
        public int Es1_Desmembramento { get; set; }
        public decimal Es1_Tolerancia_Div_Expedicao { get; set; }
        /// <summary>
        /// Starts as an empty list, never null on a fresh instance, so callers can loop or add
        /// without a null check unless it is later set to null.
        /// </summary>
        public List<MProdutoES1C> Composicao { get; set; } = new List<MProdutoES1C>();
    }
}
