/*
 * Pairs an Es1_Cod with one Es1_CodBarra string.
 */
namespace MideZo.Models.Geral
{
    public class MProdutoES1P
    {
        public long Es1_Cod { get; set; }
        public string Es1_CodBarra { get; set; }
    }
}
