/*
 * Pairs an Es1_Cod with one Es1_Codbarra string.
 */
namespace MideZo.Models.Geral
{
    public class MProdutoES1A
    {
        public long Es1_Cod { get; set; }
        public string Es1_Codbarra { get; set; }
    }
}
