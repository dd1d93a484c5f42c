/*
 * Data holders passed between the processing steps: one wslinear file row with its processing
 * status, the parameters of a run, and the identity of a sale record.
 */
using System;

namespace DorveTo.Model.Processamentos
{
    public class WSProcessamento
    {
        public int StatusProcessamento { get; set; }
        public int TipoProcessamento { get; set; }
        public string SituacaoProcessamento { get; set; }

        public double id { get; set; }
        public DateTime data { get; set; }
        public string NomeArq { get; set; }
        public int caixa { get; set; }
        public long rv { get; set; }
        public long num_nfce { get; set; }
        public long serie { get; set; }
        public int loja { get; set; }
        public int tipo_arq { get; set; }
        public int status_arq { get; set; }
        public string chaveNFe { get; set; }
    }

    /// <summary>
    /// Parameters read by each Executar: store, month in datames, table names and filters.
    /// ContFaltantesWSArqsLogCFe and CorrigirChavesDuplicadas read filtros without a null check, so
    /// callers must set it.
    /// </summary>
    public class ProcessamentoDados
    {
        /// <summary>
        /// Only MinDias and MaxDias get defaults, 1 and 31.
        /// </summary>
        public ProcessamentoDados()
        {
            MinDias = 1;
            MaxDias = 31;
        }
        public string TabelaWSLinearArqs { get; set; }
        public DateTime datames { get; set; }
        public EvneNex.Model.WSFiltros filtros { get; set; }
        public string NomeTabelaLogCfe { get; set; }
        public int Loja { get; set; }
        public int MinDias { get; set; }
        public int MaxDias { get; set; }
        public string NomeTabelaLogFin { get; set; }
        public string NomeTabelaLogVenda { get; set; }
        public string NomeTabelaLogVendaRes { get; set; }
        public string NomeTabelaLogVendaNf { get; set; }
    }

    public class DadosRegistro
    {
        public int filial { get; set; }
        public int caixa { get; set; }
        public int serie { get; set; }
        public long num_nfce { get; set; }
        public string rv { get; set; }
        public string data { get; set; }
    }
}
