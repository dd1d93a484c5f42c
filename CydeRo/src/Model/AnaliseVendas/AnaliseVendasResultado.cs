using System;

namespace CydeRo.Model.AnaliseVendas
{
    /// <summary>
    /// Uma linha da análise diária (dia e caixa): totais das NFC-e e das vendas (RV) e a marca
    /// de divergência calculada pela consulta.
    /// </summary>
    public class AnaliseVendasResultado
    {
        public DateTime Data { get; set; }
        public int Caixa { get; set; }
        public decimal Valor { get; set; }
        public decimal EntradaDevolucao { get; set; }
        public int Divergente { get; set; }
        public int QuantidadeCfe { get; set; }
        public int QuantidadeVenda { get; set; }
        public decimal ValorPis { get; set; }
        public decimal ValorTributario { get; set; }
        public decimal TotalRejeitado { get; set; }

        public bool HasDivergencia() => Divergente != 0;

        public decimal CalcularValorLiquido() => Valor - EntradaDevolucao;
    }
}
