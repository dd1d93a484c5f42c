/*
 * Holds the fields shared by financial records and is extended by ContasReceber, whose readers
 * fill ValorLiquido as the value adjusted by extra fees. ContasReceber's Gravar does not write
 * DescontoBaixa or ValorLiquido.
 */
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
    public class Financeiro : BaseModel
    {
        #region Propriedades

        public long Numero { get; set; }
        public int EmpresaCodigo { get; set; }
        public string Documento { get; set; }
        public int CentroCustoCodigo { get; set; }
        public int BancoCodigo { get; set; }
        public decimal Valor { get; set; }
        public string NaturezaCodigo { get; set; }
        public string Historico { get; set; }
        public decimal Juros { get; set; }
        public decimal Multa { get; set; }
        public decimal Desconto { get; set; }
        public decimal DescontoBaixa { get; set; }
        public decimal ValorLiquido { get; set; }       
        #endregion

    }
}
