/*
 * WSFiltros is a mutable bag of query settings. It holds caixa and série lists, date and number
 * ranges, a loja, processing types, and ready-built SQL filter fragments and table names kept as
 * public fields.
 */
using System.Collections.Generic;

namespace EvneNex.Model
{
    public class WSFiltros
    {
        /// <summary>
        /// The lists start empty rather than null. Every string field except arquivosPdvLogs starts
        /// as "", and arquivosPdvLogs starts as "0".
        /// </summary>
        public List<int> caixa = new List<int>();
        public List<int> serie = new List<int>();
        public TipoExecProcessamento tipoExecucao;
        public List<TipoProcessamento> listaProcessamentos = new List<TipoProcessamento>();
        public string dataInicio { get; set; }
        public string dataFinal { get; set; }
        public string loja { get; set; }
        public long numeroInicial { get; set; }
        public long numeroFinal { get; set; }
        public int tipoConsulta { get; set; }
        public int tipoProcessamento { get; set; }
        public string csqlFiltroWS = "";
        public string csqlFiltroLogCFe = "";
        public string csqlFiltroWSSemData = "";
        public string csqlFiltroLogCFeSemData = "";
        public string csqlFiltroLogFin = "";
        public string csqlFiltroLogFinSemData = "";
        public string nomeTabelaLogFin = "";
        public string nomeTabelaLogCFe = "";
        public long PdvLogsRV { get; set; }
        public string arquivosPdvLogs = "0";        
        public string emailDestinatario = "";
    }
}
