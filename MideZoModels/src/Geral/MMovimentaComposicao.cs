/*
 * Holds an Id, an Es1_Cod and a decimal Quant.
 */
namespace MideZo.Models.Geral
{
    public class MMovimentaComposicao
    {
        public long Id { get; set; }
        public long Es1_Cod { get; set; }
        public decimal Quant { get; set; }
    }
}
