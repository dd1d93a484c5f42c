/*
 * Handles document rows selected in the panel grid: it recreates files on the point-of-sale
 * register (PDV), reprocesses RV files, processes contingency records and exports NFCe XML files.
 * RecriarArquivo_PDV refills the shared filtros object once for each selected row and sends a
 * RecriarXMLFaltante maintenance command through the web service, after checking the register's
 * version and that the register is active. The export methods reset shared form fields (strPath,
 * lstNaoEncontrado, InserirExtensaoCaixa, ExtensaoCaixa, apenasXMLCancelado, clsRecriarXML,
 * empresa, Str_XmlProt) and then hand the rows to worker methods. While a worker runs, tTimer is
 * switched off and a wait message is shown. Afterwards the wait message is closed through
 * FecharAguarde and the timer is switched back on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using EvneNex;
using EvneNex.Model;
using CydeRo.Model;
using System.Drawing.Printing;
using static CydeRo.Model.clsGeralPainel;
using System.Diagnostics;

namespace CydeRo
{
    #region Contrução do FORM da classe....
    public partial class FrmPainel : Form
    {
       /// <summary>
       /// Has no await, so the whole loop runs on the calling UI thread. Only rows whose
       /// "Selecionados" cell converts to true are sent. A failed version or active-register check
       /// returns from the method, so selected rows later in the list are never processed.
       /// </summary>
       public async void RecriarArquivo_PDV(List<DataGridViewRow> rows, TipoArquivoRecriar tipoArquivo)
        {
            try
            {
                clsGeralPainel.MensagemAguarde(this, "Coletando informações...", 0);
                foreach (DataGridViewRow row in rows)
                {
                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        try
                        {
                            #region WS

                            dynamic retorno = null;
                            object retWS = null;
                            string versaoPDV = "";
                            filtros.caixa.Clear();
                            // The store number is left-padded with spaces to width 3, so "7"
                            // becomes "  7". Convert.ToInt32 below still parses it, because
                            // leading whitespace is accepted.
                            filtros.loja = row.Cells["Filial"].Value.ToString().Trim().PadLeft(3);

                            string strerro = "";
                            versaoPDV = ProcessamentosAutomaticos.VersaoPDV(Convert.ToInt32(row.Cells["Caixa"].Value.ToString()), Convert.ToInt32(filtros.loja), ref strerro);
                            // The run is aborted only when an error text came back and the version
                            // is empty. An error text that comes with a version lets the row go
                            // on.
                            if (strerro != "" && versaoPDV == "")
                            {
                                MessageBox.Show(this, strerro, "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                clsGeralPainel.FecharAguarde = true;
                                return;
                            }

                            var versaoPDVApenasNumeros = versaoPDV.Split('.');
                            // If the version has fewer than two parts or a non-numeric part, the
                            // catch below swallows the exception. The row then continues without
                            // either the version check or the active-register check.
                            try
                            {
                                // The first, second and last dot-separated parts are each padded
                                // to two digits and joined into one number. For example, parts 20,
                                // 5 and 1 give 200501, which is the minimum accepted.
                                if (Convert.ToDouble((Convert.ToInt32(versaoPDVApenasNumeros[0]).ToString("00") +
                                        Convert.ToInt32(versaoPDVApenasNumeros[1]).ToString("00") +
                                        Convert.ToInt32(versaoPDVApenasNumeros[versaoPDVApenasNumeros.Length - 1]).ToString("00"))) < 200501)
                                {
                                    MessageBox.Show(this, "A versão do caixa " + Convert.ToInt32(row.Cells["Caixa"].Value.ToString()).ToString("000") +
                                        " está desatualizada e não possui a implementação de recriar arquivos.\n" +
                                        "Versão do caixa: " + Convert.ToInt32(versaoPDVApenasNumeros[0]).ToString("00") + "." + Convert.ToInt32(versaoPDVApenasNumeros[1]).ToString("00") + "." + Convert.ToInt32(versaoPDVApenasNumeros[2]).ToString("00") + "\n" +
                                        "Versão mínima:   20.05.01\n" +
                                        "Será necessário providenciar a atualização do PDV para continuar.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    clsGeralPainel.FecharAguarde = true;
                                    return;
                                }

                                // A register that is not active also stops the whole run, not just
                                // this row.
                                if (!Util.ValidaCaixaAtivo(Convert.ToInt32(row.Cells["Caixa"].Value), Convert.ToInt32(filtros.loja)))
                                {
                                    MessageBox.Show(this, "O caixa " + Convert.ToInt32(row.Cells["Caixa"].Value.ToString()).ToString("000") +
                                       " não está ativo. Será necessário inicializa-lo para continuar.","CydeRo Painel",MessageBoxButtons.OK,MessageBoxIcon.Information);
                                    clsGeralPainel.FecharAguarde = true;
                                    return;
                                }
                            }
                            catch (Exception)
                            {

                            }

                            // Fills the filter for this row. The register, the recreation type,
                            // the search mode and the document number are all taken from the row.
                            filtros.caixa.Add(Convert.ToInt32(row.Cells["Caixa"].Value.ToString()));
                            filtros.tipoProcessamento = (int)tipoArquivo;
                            filtros.tipoConsulta = (int)tipoPesquisa.porNumeroDocumento;
                            // The initial and final numbers are the same NumNFCe value, so the
                            // request targets a single document.
                            filtros.numeroInicial = Convert.ToInt64(row.Cells["NumNFCe"].Value);
                            filtros.numeroFinal = Convert.ToInt64(row.Cells["NumNFCe"].Value);

                            // The row's date is used for both the start and the end of the range,
                            // so the search is limited to one day in yyyy-MM-dd format.
                            string data = Convert.ToDateTime(row.Cells["Data"].Value.ToString()).ToString("yyyy-MM-dd");
                            filtros.dataInicio = data;
                            filtros.dataFinal = data;

                            clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...", 0);
                            // retorno and retWS are filled by reference. The wait message is
                            // closed right after the call, whatever the outcome.
                            clsGeralPainel.WsProcessarManutencaoRegistros(filtros, ref retorno, ref retWS, tipoManutencaoRegistros.RecriarXMLFaltante, TipoExecProcessamento.Manual);

                            clsGeralPainel.FecharAguarde = true;

                            // Any returned object that has a cStat is treated as a rejection and
                            // its code and reason are shown. A null retorno, or one without cStat,
                            // counts as executed.
                            if (retorno != null && retorno.cStat != null)
                            {
                                ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Erro, tipoManutencaoRegistros.RecriarXMLFaltante);
                                MessageBox.Show("Não foi possível executar o comando.\nRetorno: " + retorno.cStat + " - " + retorno.xMotivo, "Painel CydeRo",
                                MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else
                            {
                                ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Executado, tipoManutencaoRegistros.RecriarXMLFaltante);

                                // row.Index is the row's position in the grid, not in the list.
                                // The confirmation therefore appears only when grid row 0 is among
                                // the processed rows, and at most once.
                                if (row.Index == 0)
                                    MessageBox.Show("Um comando para execução do processamento foi enviado ao Serviço CydeRo. Você pode buscar pelos registros processados através do GRID em Utilitários > Manutenção de Registros > Exibir Registros.", "Painel CydeRo",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }

                            // Cleared so the next row's call starts with empty results.
                            retorno = null;
                            retWS = null;

                            #endregion
                        }
                        catch (Exception ex)
                        {
                            // An exception here is reported and recorded as an error for this row
                            // only. The foreach then moves on to the next selected row.
                            ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Erro, tipoManutencaoRegistros.RecriarXMLFaltante);
                            clsGeralPainel.FecharAguarde = true;
                            MessageBox.Show("Não foi possível executar o comando. Erro: " + ex.Message + " / Linha: " + ex.StackTrace);
                        }
                    }
                }
                clsGeralPainel.FecharAguarde = true;
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                // Errors outside the per-row handler, such as reading a cell that does not exist,
                // are only logged and no message is shown.
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "recriarXMLToolStripMenuItem_Click");
            }
        }
        

        /// <summary>
        /// Delegates to ReprocessarArquivo_NFCe with the RV type, and only when at least one row
        /// was passed. An empty list does nothing.
        /// </summary>
        public async void ReprocessarRV(List<DataGridViewRow> rows)
        {
            try
            {
                if (rows.Count > 0)
                    ReprocessarArquivo_NFCe(rows, TipoArquivoRecriar.RV);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ReprocessarRV");
            }
        }

        #region Processa Paginas/Contigência NFCe
        /// <summary>
        /// After the user confirms, ThrRecriarXMLLote runs on a thread-pool thread so the form
        /// stays responsive. The panel is refreshed afterwards.
        /// </summary>
        public async void ProcessarContingência_NFCe(List<WSRow> WSRows)
        {
            try
            {
                string sret = "";

                if (MessageBox.Show(this, "Confirma o Processamento dos registros selecionados?",
                    "Processar/Recriar XML", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    FolderBrowserDialog opDir = new FolderBrowserDialog();
                    string strPath = "";
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, processando os registros...", WSRows.Count);

                    if (WSRows.Count != 0)
                    {
                        // The timer stays off while the batch runs and is switched back on after
                        // the await. The catch also switches it on if the worker throws.
                        tTimer.Enabled = false;

                        bool ret = await Task.Run(() => ThrRecriarXMLLote(WSRows));
                        tTimer.Enabled = true;

                        // The panel is reloaded from dtPages only when the current filter produces
                        // non-empty SQL. The boolean result is not used.
                        string csql = RetornaFiltroSQLPainel();
                        if (csql.Trim() != "")
                        {
                            bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                        }
                    }
                    else
                        MessageBox.Show(this, "Não foi selecionado nenhum registro no GRID, verifique.", "Copiar arquivos XML NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);

                    clsGeralPainel.FecharAguarde = true;
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "processarContingênciasNFCeToolStripMenuItem_Click");
            }
        }

        /// <summary>
        /// TipoProc true is the interactive path, with confirmations, a folder chooser and a report
        /// of rows that were not exported. false skips every dialog and reuses the strPath and the
        /// other shared fields left by an earlier call.
        /// </summary>
        public async void ExportarXML_NFCe(List<WSRow> WSRows, bool TipoProc = true)
        {
            // Collects the rows that the worker could not send for export. An empty list
            // afterwards means all rows were sent.
            List<WSRow> dtrows = new List<WSRow>();

            try
            {
                if (TipoProc)
                {
                    if (MessageBox.Show(this, "Confirma a cópia dos registros selecionados?",
                    "Download/Cópia de XML", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        // Shared export settings are reset at the start of each interactive export
                        // so a previous run's choices do not carry over.
                        opDir = new FolderBrowserDialog();
                        strPath = "";
                        lstNaoEncontrado = "";
                        InserirExtensaoCaixa = false;
                        ExtensaoCaixa = "";
                        apenasXMLCancelado = false;

                        // The answer only sets the flag that tells the worker to add the register
                        // number as the file extension. ExtensaoCaixa stays empty here.
                        if (MessageBox.Show(this, "Inserir número do caixa como extensão do arquivo exportado?", "Exportar arquivos XML", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            InserirExtensaoCaixa = true;
                        }
                        clsRecriarXML = new EvneNex.Model.clsRecriar();
                        opDir.Description = "Selecione a pasta de Destino";
                        opDir.ShowNewFolderButton = true;
                        empresa = null;
                        Str_XmlProt = "";

                        // Cancelling the folder chooser ends the method without exporting
                        // anything.
                        if (opDir.ShowDialog() == DialogResult.OK)
                        {
                            // Unlike the contingency path, an empty row list here shows no warning
                            // and closes nothing, because no wait message was opened.
                            if (WSRows.Count != 0)
                            {
                                clsGeralPainel.MensagemAguarde(this, "Aguarde, Exportando XML(s)...", WSRows.Count);
                                tTimer.Enabled = false;

                                // Unlike the other paths, this one is awaited directly rather than
                                // wrapped in Task.Run. 1000 is passed as the third argument.
                                bool ret = await ProcessarPaginasXMLAsync(WSRows, dtrows, 1000);

                                clsGeralPainel.FecharAguarde = true;
                                tTimer.Enabled = true;

                                // An empty dtrows means every row was sent. Otherwise the unsent
                                // rows are listed in a grid dialog.
                                if (dtrows.Count == 0)
                                    MessageBox.Show("Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!", "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                else
                                {
                                    MessageBox.Show("Nem Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!", "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    clsGeralPainel.MsgBoxGrid("Registros Não Exportados", Tipo_Mensagem_Grid.Registros_Nao_Exportados, dtrows);
                                }

                                string csql = RetornaFiltroSQLPainel();
                                if (csql.Trim() != "")
                                {
                                    bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                                }
                            }
                        }
                    }
                }
                else
                {

                    // This branch always adds the register extension and exports all XMLs, not
                    // only cancelled ones. strPath, clsRecriarXML and lstNaoEncontrado are not
                    // reset, so their current values are used.
                    InserirExtensaoCaixa = true;
                    apenasXMLCancelado = false;


                    if (WSRows.Count != 0)
                    {

                        clsGeralPainel.MensagemAguarde(this, "Aguarde, Exportando XML(s)...", WSRows.Count);
                        tTimer.Enabled = false;
                        // dtrows is captured by the lambda and passed by reference to the worker.
                        // Its contents are not reported on this path.
                        bool ret = await Task.Run(() => ThRecriarArquivosNFCe(WSRows, ref dtrows));

                        clsGeralPainel.FecharAguarde = true;
                        tTimer.Enabled = true;

                        string csql = RetornaFiltroSQLPainel();
                        if (csql.Trim() != "")
                        {
                            bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The cancelled-only flag is also cleared on failure, so a later export is not
                // filtered by accident.
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                apenasXMLCancelado = false;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ExportarXML_NFCe");
            }
        }


        /// <summary>
        /// Exports into the folder it is given, without any dialog. It runs synchronously:
        /// ThRecriarArquivosNFCe executes on the calling thread, not through Task.Run.
        /// </summary>
        public void ExportarXML_Path(List<WSRow> WSRows, string StrPathVizualizar, bool apenasArqXMLCancelado = false)
        {
            try
            {
                List<WSRow> dtrows = new List<WSRow>();


                strPath = StrPathVizualizar;
                lstNaoEncontrado = "";
                InserirExtensaoCaixa = false;
                ExtensaoCaixa = "";
                apenasXMLCancelado = apenasArqXMLCancelado;

                clsRecriarXML = new EvneNex.Model.clsRecriar();

                empresa = null;
                Str_XmlProt = "";

                // If the folder does not exist, or the list is empty, nothing is exported and no
                // message is shown.
                if (Directory.Exists(strPath))
                {

                    if (WSRows.Count != 0)
                    {

                        clsGeralPainel.MensagemAguarde(this, "Aguarde, Requisitando XML(s)...", WSRows.Count);
                        tTimer.Enabled = false;
                        ThRecriarArquivosNFCe(WSRows, ref dtrows);
                        clsGeralPainel.FecharAguarde = true;
                        tTimer.Enabled = true;
                    }
                }

                // Resetting the flag makes the cancelled-only filter apply to this call alone.
                apenasXMLCancelado = false;
            }
            catch (Exception ex)
            {
                // On failure the wait message is closed and the error is logged without showing
                // anything to the user.
                clsGeralPainel.FecharAguarde = true;
                apenasXMLCancelado = tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ExportarXML_Path");
            }
        }
        #endregion


    }
    #endregion

}
