/*
 * Holds plain settable properties for one record, plus one read-only table name derived from
 * NomeTabelaLogCFe.
 */
using TaltaBex.Model.Enum;
using System;

namespace TaltaBex.Model
{
    public class DadosVenda
    {
        public TipoXMLEnum TipoXML { get; set; }
        public int Loja { get; set; }
        public int Caixa { get; set; }
        public int Serie { get; set; }
        public long NumeroRV { get; set; }
        public long NumeroCFe { get; set; }
        public DateTime DataVenda { get; set; }
        public string Xml { get; set; }
        public string ChaveAcesso { get; set; }
        public string NomeTabelaLogCFe { get; set; }
        /// <summary>
        /// The suffix is appended on every read, so "log" gives "logrtc", and a null
        /// NomeTabelaLogCFe gives just "rtc".
        /// </summary>
        public string NomeTabelaLogRTC => NomeTabelaLogCFe + "rtc";
    }
}
