namespace CydeRo.Model.AnaliseVendas
{
    /// <summary>
    /// Caixa (PDV) de uma filial, listado para seleção na Análise Fiscal.
    /// </summary>
    public class Caixa
    {
        public Caixa(int numero, int codigoFilial, bool ativo)
        {
            Numero = numero;
            CodigoFilial = codigoFilial;
            Ativo = ativo;
        }

        public int Numero { get; }
        public int CodigoFilial { get; }
        public bool Ativo { get; }

        public bool IsAvailableForAnalysis() => Ativo && Numero > 0;

        public override string ToString() => Numero.ToString("000");
    }
}
