/*
 * Carries values in plain settable properties with no logic or checks: two auxiliary table names,
 * a table kind, an operation type, start and end numbers, a series, a register number and a date.
 */
namespace DorveTo.Model.AnaliseNFCe
{
    public class mGlobal
    {

        public string TabelaAuxiliar2 { get; set; }
        public string TabelaAuxiliar3 { get; set; }
        public enuTipoTabela TipoTabela { get; set; }

        public string tipoOperacao { get; set; }

        public long NumeroInicial { get; set; }

        public long NumeroFinal { get; set; }

        public int SerieNota { get; set; }

        public int NumeroCaixa { get; set; }

        /// <summary>
        /// A date read from a query, e.g. by MideZo.Util.RecuperaDataCorte.
        /// </summary>
        public System.DateTime CampoData { get; set; }

    }
}
