using System;

namespace CydeRo.Model
{
    /// <summary>
    /// Parâmetros recebidos pela linha de comando (--externo*) ou pela Análise Fiscal, usados para
    /// abrir o painel já filtrado ou executar os métodos externos.
    /// </summary>
    public class mdlMetodosExternos
    {
        public DateTime DataInicio { get; set; }
        public DateTime DataFim { get; set; }
        public int TipoPesquisa { get; set; }
        public int Filial { get; set; }
        public bool Reprocessar { get; set; }
        public bool ExportaNumeroCaixa { get; set; }
        public string ParametroExterno { get; set; }
        public string TabelaExterna { get; set; }
        public string PathExportacao { get; set; }
        public long numRegistros { get; set; }
        // Sem valor quando a pesquisa não é por número de NFC-e.
        public int? NumNfceInicio { get; set; }
        public int? NumNfceFim { get; set; }
    }
}
