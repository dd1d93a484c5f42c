/*
 * WSConsulta pairs a TipoConsulta string with a list of WSRow records. Each WSRow holds one
 * document's caixa, loja, série, number, key, protocols, status codes, layout and modelo as plain
 * settable properties.
 */
using System.Collections.Generic;

namespace EvneNex.Model
{
    public class WSConsulta
    {
        public string TipoConsulta { get; set; }
        public List<WSRow> WsRows { get; set; }
        #region Construtor
        /// <summary>
        /// WsRows starts as an empty list, so Add works straight away. The public setter can still
        /// replace the list or set it to null.
        /// </summary>
        public WSConsulta()
        {
            List<WSRow> _wSRows = new List<WSRow>();
            WsRows = _wSRows;
        }
        #endregion

    }

    public class WSRow
    {
        public string strDataRec { get; set; }
        public string StrChaveNFe { get; set; }
        public int nCaixa { get; set; }
        public int nStatus { get; set; }
        public string StrProtocoloNFCe { get; set; }
        public int nLojaNFCe { get; set; }
        public int iSerieNFCe { get; set; }
        public long lNumNFCe { get; set; }
        public long lNRV { get; set; }
        public string n_cStat { get; set; }
        public int Status_arq { get; set; }
        public int iTipoArq { get; set; }
        public string StrProtocoloNFCeAut { get; set; }
        public double idregistro { get; set; }
        public string LayoutNFCe { get; set; }
        public int modelo { get; set; }
    }
}
