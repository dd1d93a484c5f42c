using System;
using System.Collections.Generic;
using System.Windows.Forms;
using EvneNex.Model;
using EvneNex.Services;
using ExportacaoXML = CydeRo.Model.ExportacaoXML;

namespace CydeRo
{
    public partial class FrmPainel
    {
        /// <summary>
        /// Exportação "mês do salto": lista na grade de inutilização os saltos de numeração da
        /// filial no mês da data final (tabela mensal _tabelaArqs).
        /// </summary>
        private bool UpdatesGridRecordExportationXML_MesSalto(ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacaoXML, string _tabelaArqs, int _filial, DateTime _dataInicial, DateTime _dataFinal)
        {
            List<WSLacuna> lacunas = new InutilizacaoService().PesquisarSaltosNumeracao(_filial, _dataFinal);
            Invoke(new MethodInvoker(() => ProcessPagination_Inutilizacao(true, lacunas)));
            return true;
        }
    }
}
