using System;

namespace CydeRo
{
    /// <summary>
    /// Registro de um documento (ou inutilização) do PDV tratado pelo painel:
    /// TopCupomFiscal "I" marca inutilização, com o protocolo em TopCupomFiscalChave.
    /// </summary>
    public class TopWs
    {
        public int CaixaNFCe { get; set; }
        public int LojaNFCe { get; set; }
        public string SerieNFCe { get; set; }
        public long NumNota { get; set; }
        public DateTime DataEmissaoNFCe { get; set; }
        public string TopCupomFiscal { get; set; }
        public string TopCupomFiscalChave { get; set; }
        public int TopCupomFiscalSincronizada { get; set; }
        public DateTime TopCupomFiscalDataSincronismo { get; set; }
        public string TopCupomFiscalDetalhado { get; set; }
    }

    /// <summary>
    /// Documento monitorado (linha da tabela mensal wslinearMMyy_arqs) lido pelos processos de
    /// inutilização.
    /// </summary>
    public class MonitNFCe
    {
        public string Filial { get; set; }
        public int NumCaixa { get; set; }
        public string SerieHost { get; set; }
        public string NumInicio { get; set; }
        public string NumFim { get; set; }
        public string ModeloDocFiscal { get; set; }
        public string Chave { get; set; }
    }
}
