/*
 * A Quantidade_Atual decimal for one Es1_Cod in one Es1_Empresa, with its own Id.
 */
namespace MideZo.Models.Geral
{
    public class MEstoques
    {
        public int Id { get; set; }
        public long Es1_Cod { get; set; }
        public int Es1_Empresa { get; set; }
        public decimal Quantidade_Atual { get; set; }
    }
}
