/*
 * Pairs a transfer or loss record code with a product's internal code, its price and quantity
 * values, its group code and its unit; it has no persistence of its own.
 */
namespace MideZo.Model.IntegracaoKaizen
{
    public class KaizenTransfPerdaProduto
    {
        public int CodigoKaizenTransfPerda { get; set; }
        public long CodigoInternoProduto { get; set; }
        public decimal Es1_PrVarejo { get; set; }
        public decimal Es1_PrCusto { get; set; }
        public decimal Es1_PrCompra { get; set; }
        public decimal Es2_Qatu { get; set; }
        public int Cg9_Cod { get; set; }
        public string Es1_Um { get; set; }
    }
}
