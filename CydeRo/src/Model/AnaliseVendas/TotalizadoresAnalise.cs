namespace CydeRo.Model.AnaliseVendas
{
    /// <summary>
    /// Totais exibidos abaixo da grade da Análise Fiscal.
    /// </summary>
    public class TotalizadoresAnalise
    {
        public decimal TotalGeral { get; set; }
        public decimal TotalEntradaDevolucao { get; set; }
        public decimal TotalLiquido { get; set; }
    }
}
