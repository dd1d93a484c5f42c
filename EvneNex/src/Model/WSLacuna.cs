/*
 * WSLacuna describes a span from lNumNFCeIni to lNumNFCeFin for one caixa, loja and série, with
 * its status fields. It imports Windows Forms only for the DataGridViewRow property.
 */
using System.Windows.Forms;

namespace EvneNex.Model
{
    public class WSLacuna
    {
        public int nCaixa { get; set; }
        public int nLojaNFCe { get; set; }
        public int iSerieNFCe { get; set; }
        public long lNumNFCeIni { get; set; }
        public long lNumNFCeFin { get; set; }
        public string protocolo { get; set; }
        /// <summary>
        /// Holds a reference to the grid row object, so the row's current values are read through
        /// it.
        /// </summary>
        public DataGridViewRow row { get; set; }
        public string RV { get; set; }
        public decimal vlrNFCe { get; set; }
        public string chaveNFe { get; set; }
        public bool Recriar { get; set; }
        public bool Inutilizado { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }
    }
}
