/*
 * Request body for RecriarArquivoController.upload, carrying every filter and payload field as a
 * plain settable property, mostly strings, with no validation of its own.
 */
using EvneNex.Model;

namespace DorveTo.DTO.Processamentos.ProcessamentoRegistros
{
    public class RecriarArquivosDto
    {
        public string Filiais { get; set; }
        public string XMLEnvio { get; set; }
        public string Caixa { get; set; }
        public string Loja { get; set; }
        public string XMLTagLinear { get; set; }
        /// <summary>
        /// upload returns null without calling RecriarArquivo.Consultar when this is null or empty,
        /// so it is the one field the endpoint requires.
        /// </summary>
        public string TipoArquivo { get; set; }
        public string ChaveNFCe { get; set; }
        public string ProtocoloNFCe { get; set; }
        public string SerieNFCe { get; set; }
        public string Ano { get; set; }
        /// <summary>
        /// NumINI and NumFIM are strings, so any numeric range check falls to the code that reads
        /// them.
        /// </summary>
        public string NumINI { get; set; }
        public string NumFIM { get; set; }
        public string MotivoInut { get; set; }
        public string DataMov { get; set; }
        public int ValidaEmp { get; set; }
        public long RV { get; set; }
        public int iTipoArq { get; set; }
        public string strData { get; set; }
        public int CancelSubst { get; set; }
        public string dataxml { get; set; }
        public string Str_xmlProt { get; set; }
        public double idregistro { get; set; }
        public EvneNex.Model.WSFiltros filtros { get; set; }
        public string stringJson { get; set; }
        public string retArquivo { get; set; }
        public string nomeArquivo { get; set; }
        public long qtdRegistros { get; set; }
        public int iTipoProc { get; set; }
        public string arquivosPdvLogs { get; set; }
    }
}
