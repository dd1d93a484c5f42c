/*
 * Runs the XML export tab of the panel form and the collector import tab beside it.
 * btnExportarXML2_Click checks the date and branch filters through ConsistsFieldsExportationXML
 * and runs the query into dtPagesExp. It then splits the result by exptipodados into NFCe rows and
 * gap records and hands both lists to ExportationXML, which writes them into a folder the user
 * picks. The paging buttons move PosAtualExp across paginacaoExp and redraw through
 * ProcessPagination_Todos. The filter group stays disabled from the search until the export
 * finishes. Each wait screen opened with clsGeralPainel.MensagemAguarde is closed by setting
 * FecharAguarde to true.
 */
namespace CydeRo
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Diagnostics;
    using System.Linq;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using CydeRo.Model;
    using CydeRo.Properties;
    using EvneNex;
    using EvneNex.Model;
    using EvneNex.DB;
    using Newtonsoft.Json.Linq;
    using Newtonsoft.Json;
    using GalnoNor;

    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Fills one grid row, either from a query row or from a gap record when _lacuna is given.
        /// Column names are built from a fixed prefix plus _tipoGRID, so the same method serves
        /// grids whose column names differ only by suffix. For example, _tipoGRID "Inut" targets
        /// "ExpDataInut". If any built name is missing from the grid, Columns[...] returns null and
        /// the method throws at that cell.
        /// </summary>
        private void UpdatesGridRecord(ref DataGridView _dtgExportacaoXML, string _tipo, DataRow _rs, ref DataGridViewRow _linha, string _tipoGRID, WSLacuna _lacuna = null)
        {
            // New rows copy the state of the "select all" box, so rows added after it is ticked
            // come in already selected.
            _linha.Cells[_dtgExportacaoXML.Columns["ExpSelecao" + _tipoGRID].Index].Value = chkTodosExp.Checked;

            if (_lacuna == null)
            {
                // Numbers are zero-padded for display: filial 7 becomes "007", NRV 42 becomes
                // "000042", and NFCe 1234 becomes "000001234". Any null column in _rs makes
                // Convert throw here, because only expstatusged is checked for DBNull.
                _linha.Cells[_dtgExportacaoXML.Columns["ExpData" + _tipoGRID].Index].Value = Convert.ToDateTime(_rs["expdata"]).Date.ToString("dd/MM/yyyy");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpFilial" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expfilial"]).ToString("000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpSerie" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expserie"]).ToString("000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpCaixa" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expcaixa"]).ToString("000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNRV" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expnrv"]).ToString("000000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipo" + _tipoGRID].Index].Value = Convert.ToString(_rs["exptipo"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpStatus" + _tipoGRID].Index].Value = _tipo;
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNFCeInicial" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expnfceinicial"]).ToString("000000000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNFCeFinal" + _tipoGRID].Index].Value = Convert.ToInt32(_rs["expnfcefinal"]).ToString("000000000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpModelo" + _tipoGRID].Index].Value = Convert.ToString(_rs["expmodelo"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpProtocolo" + _tipoGRID].Index].Value = Convert.ToString(_rs["expprotocolo"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpChave" + _tipoGRID].Index].Value = Convert.ToString(_rs["expchave"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipoDados" + _tipoGRID].Index].Value = Convert.ToString(_rs["exptipodados"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipoArq" + _tipoGRID].Index].Value = Convert.ToString(_rs["exptipoarq"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpCstat" + _tipoGRID].Index].Value = Convert.ToString(_rs["expcstat"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpId" + _tipoGRID].Index].Value = Convert.ToString(_rs["expid"]);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpProtocoloAut" + _tipoGRID].Index].Value = Convert.ToString(_rs["expprotocoloaut"]);
                // A DBNull GED status counts as 0, and so does any value other than 1, 2 or 9.
                // Those values match no case and leave the status cell untouched.
                int _iExpStatusGED = (_rs["expstatusged"] == DBNull.Value ? 0 : Convert.ToInt32(_rs["expstatusged"]));
                switch (_iExpStatusGED)
                {
                    case 1:    	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.cloud_waiting_l9X_icon; break;
                    case 2:    	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.ICOONCloud16x16; break;
                    case 9:    	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.cloud_error_X16; break;
                }
            }
            else
            {
                // The date of a gap is looked up in wslinear_fxinut by its number range, branch
                // and series. A failed lookup or conversion is swallowed, so the date cell keeps
                // whatever value it had before.
                try
                {
                    _linha.Cells[_dtgExportacaoXML.Columns["ExpData" + _tipoGRID].Index].Value = Convert.ToDateTime(DBHelper.LerNome("wslinear_fxinut", string.Format("numIni = {0} and numFIM = {1} and filial = {2} and serie = {3}", _lacuna.lNumNFCeIni, _lacuna.lNumNFCeFin, _lacuna.nLojaNFCe, _lacuna.iSerieNFCe), "data", "C", ""));
                }
                catch (Exception)
                {
                    // ignorar
                }

                _linha.Cells[_dtgExportacaoXML.Columns["ExpFilial" + _tipoGRID].Index].Value = _lacuna.nLojaNFCe.ToString("000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpSerie" + _tipoGRID].Index].Value = _lacuna.iSerieNFCe.ToString("000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpCaixa" + _tipoGRID].Index].Value = _lacuna.nCaixa.ToString("000");
                // A gap has no sale of its own, so NRV, type, file type and id are filled with
                // fixed placeholders. The model is fixed at "65".
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNRV" + _tipoGRID].Index].Value = "000000";
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipo" + _tipoGRID].Index].Value = "";
                _linha.Cells[_dtgExportacaoXML.Columns["ExpStatus" + _tipoGRID].Index].Value = _tipo;
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNFCeInicial" + _tipoGRID].Index].Value = _lacuna.lNumNFCeIni.ToString("000000000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpNFCeFinal" + _tipoGRID].Index].Value = _lacuna.lNumNFCeFin.ToString("000000000");
                _linha.Cells[_dtgExportacaoXML.Columns["ExpModelo" + _tipoGRID].Index].Value = "65";
                _linha.Cells[_dtgExportacaoXML.Columns["ExpProtocolo" + _tipoGRID].Index].Value = _lacuna.protocolo.ToString();
                _linha.Cells[_dtgExportacaoXML.Columns["ExpChave" + _tipoGRID].Index].Value = _lacuna.chaveNFe;
                // "2" is the same exptipodados value that btnExportarXML2_Click uses to turn a
                // query row into a WSLacuna, so gap rows stay recognisable downstream.
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipoDados" + _tipoGRID].Index].Value = "2";
                _linha.Cells[_dtgExportacaoXML.Columns["ExpTipoArq" + _tipoGRID].Index].Value = "";
                _linha.Cells[_dtgExportacaoXML.Columns["ExpCstat" + _tipoGRID].Index].Value = Convert.ToString(_lacuna.cStat);
                _linha.Cells[_dtgExportacaoXML.Columns["ExpId" + _tipoGRID].Index].Value = "";
                // The gap's single protocolo value fills both the protocol column and the
                // authorisation protocol column.
                _linha.Cells[_dtgExportacaoXML.Columns["ExpProtocoloAut" + _tipoGRID].Index].Value = _lacuna.protocolo.ToString();
                // This branch still reads the GED status from _rs, so callers passing a gap record
                // must also supply the matching DataRow.
                int _iExpStatusGED = (_rs["expstatusged"] == DBNull.Value ? 0 : Convert.ToInt32(_rs["expstatusged"]));
                switch (_iExpStatusGED)
                {
                    case 1: 	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.cloud_waiting_l9X_icon; break;
                    case 2: 	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.ICOONCloud16x16; break;
                    case 9: 	_linha.Cells[_dtgExportacaoXML.Columns["ExpStatusGED" + _tipoGRID].Index].Value = Resources.cloud_error_X16; break;
                }
            }
        }

        //Realiza as consistências dos campos antes de selecionar os registros
        private bool ConsistsFieldsExportationXML(Model.ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacaoXML)
        {
            // Picks the validation for the export type. Inutilizacao_MesSalto uses the gap
            // validation with its month-gap relaxations. Any exception from the checks, such as
            // date text that Convert.ToDateTime cannot parse, is logged, and the method returns
            // false.
            try
            {
                switch (_tipoExportacaoXML)
                {
                    case Model.ExportacaoXML.TipoExportacaoXMLEnum.Todos:                   return ConsistsFieldsExportationXML_Todos();
                    case Model.ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao:            return ConsistsFieldsExportationXML_Inutilizacao();
                    case Model.ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto:   return ConsistsFieldsExportationXML_Inutilizacao(true);
                    // Unknown export types fail validation, so the caller stops without querying.
                    default:                                                                return false;
                }
            }
            catch (Exception _ex)
            {
                Util.CriarLog("Erro: " + _ex.Message + " / " + _ex.StackTrace, "FrmPainel", "ConsistsFieldsExportationXML");
                return false;
            }
        }
        /// <summary>
        /// With validaMesSalto true, the start-date validity, start-before-end and same-month
        /// checks are all skipped. The end date and the branch are still required.
        /// </summary>
        private bool ConsistsFieldsExportationXML_Inutilizacao(bool validaMesSalto = false)
        {
            //DATA INICIAL INVALIDA
            if (!Util.IsDate(Convert.ToDateTime(dtExportInutDataInicial.Text).ToString("yyyy-MM-dd")) && !validaMesSalto)
            {
                MessageBox.Show("Data de início não é uma data válida, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtExportInutDataInicial.Focus();
                return false;
            }
            //DATA FINAL INVALIDA
            else if (!Util.IsDate(Convert.ToDateTime(dtExportInutDataFim.Text).ToString("yyyy-MM-dd")))
            {
                MessageBox.Show("Data final não é uma data válida, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtExportInutDataFim.Focus();
                return false;
            }
            //DATA INICIAL MAIOR QUE FINAL
            else if (Convert.ToDateTime(dtExportInutDataInicial.Text) > Convert.ToDateTime(dtExportInutDataFim.Text) && !validaMesSalto)
            {
                MessageBox.Show("Data de início não pode ser maior que a data final, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtExportInutDataInicial.Focus();
                return false;
            }
            //DATAS INICIAL E FINAL DESACERTADAS
            else if (Convert.ToDateTime(dtExportInutDataInicial.Text).ToString("MMyyyy") != Convert.ToDateTime(dtExportInutDataFim.Text).ToString("MMyyyy") && !validaMesSalto)
            {
                MessageBox.Show("As datas devem ser do mesmo mês e ano, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtExportInutDataInicial.Focus();
                return false;
            }
            //FILIAL INVALIDA
            else if (string.IsNullOrEmpty(cboExportInutFilial.Text))
            {
                MessageBox.Show("Filial não Informada, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                cboExportInutFilial.Focus();
                return false;
            }
            return true;
        }
        /// <summary>
        /// Runs the same checks as the gap validation, but on the general export tab's controls and
        /// with no relaxation. The checks run in order and stop at the first failure, focusing the
        /// field that caused it.
        /// </summary>
        private bool ConsistsFieldsExportationXML_Todos()
        {
            //DATA INICIAL INVALIDA
            if (!Util.IsDate(Convert.ToDateTime(dtInicialExp.Text).ToString("yyyy-MM-dd")))
            {
                MessageBox.Show("Data de início não é uma data válida, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicialExp.Focus();
                return false;
            }
            //DATA FINAL INVALIDA
            else if (!Util.IsDate(Convert.ToDateTime(dtFinalExp.Text).ToString("yyyy-MM-dd")))
            {
                MessageBox.Show("Data final não é uma data válida, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtFinalExp.Focus();
                return false;
            }
            //DATA INICIAL MAIOR QUE FINAL
            else if (Convert.ToDateTime(dtInicialExp.Text) > Convert.ToDateTime(dtFinalExp.Text))
            {
                MessageBox.Show("Data de início não pode ser maior que a data final, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicialExp.Focus();
                return false;
            }
            //DATAS INICIAL E FINAL DESACERTADAS
            else if (Convert.ToDateTime(dtInicialExp.Text).ToString("MMyyyy") != Convert.ToDateTime(dtFinalExp.Text).ToString("MMyyyy"))
            {
                MessageBox.Show("As datas devem ser do mesmo mês e ano, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicialExp.Focus();
                return false;
            }
            //FILIAL INVALIDA
            else if (string.IsNullOrEmpty(cboFilialExp.Text))
            {
                MessageBox.Show("Filial não Informada, verifique.", "Carregamento dos registros", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                cboFilialExp.Focus();
                return false;
            }
            return true;
        }
        /// <summary>
        /// Ticks or clears the "ExpSelecao" cell of every row currently in the grid. Rows added
        /// later get their state from UpdatesGridRecord.
        /// </summary>
        private void chkTodosExp_CheckedChanged(object sender, EventArgs e)
        {
            foreach (DataGridViewRow _linha in dtgExportacaoXML.Rows)
                _linha.Cells["ExpSelecao"].Value = chkTodosExp.Checked;
        }

        #region PAGINAÇÃO LOAD DATA GRID
        /// <summary>
        /// Steps back one page. If the position would go below 0, the decrement is undone and
        /// nothing is reloaded: on page 0, it goes to -1 and then back to 0.
        /// </summary>
        private void btnAnteriorExp_Click(object sender, EventArgs e)
        {
            // Without a loaded result set there is nothing to page. The close flag is still set in
            // case a wait screen is open.
            if (dtPagesExp != null)
            {
                PosAtualExp--;
                if (PosAtualExp < 0)
                {
                    PosAtualExp++;
                }
                else
                {
                    // MENSAGEM DE AGUARDE PROCESSAMENTO.
                    clsGeralPainel.MensagemAguarde(this, "Carregando Página Anterior...", 0);

                    ProcessPagination_Todos();

                    // FECHAR TELA DE AGUARDE PROCESSAMENTO.
                    clsGeralPainel.FecharAguarde = true;
                }
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        /// <summary>
        /// Jumps to page index 0 and redraws. It only needs dtPagesExp to be loaded.
        /// </summary>
        private void btnPrimeiroExp_Click(object sender, EventArgs e)
        {
            if (dtPagesExp != null)
            {
                // MENSAGEM DE AGUARDE PROCESSAMENTO.
                clsGeralPainel.MensagemAguarde(this, "Carregando Primeira Página...", 0);

                PosAtualExp = 0;
                ProcessPagination_Todos();

                // FECHAR TELA DE AGUARDE PROCESSAMENTO.
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        private void btnUltimoExp_Click(object sender, EventArgs e)
        {
            if (dtPagesExp != null)
            {
                // MENSAGEM DE AGUARDE PROCESSAMENTO.
                clsGeralPainel.MensagemAguarde(this, "Carregando Última Página...", 0);

                // The last page is the final index of paginacaoExp. With 3 pages, PosAtualExp
                // becomes 2.
                PosAtualExp = paginacaoExp.Count - 1;
                ProcessPagination_Todos();

                // FECHAR TELA DE AGUARDE PROCESSAMENTO.
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        /// <summary>
        /// Steps forward one page and undoes the step past the last index. With 3 pages and the
        /// position at 2, it goes to 3 and then back to 2, without a reload.
        /// </summary>
        private void btnProximoExp_Click(object sender, EventArgs e)
        {
            if (dtPagesExp != null)
            {
                PosAtualExp++;
                if (PosAtualExp > paginacaoExp.Count - 1)
                {
                    PosAtualExp--;
                }
                else
                {
                    // MENSAGEM DE AGUARDE PROCESSAMENTO.
                    clsGeralPainel.MensagemAguarde(this, "Carregando Próxima Página...", 0);

                    ProcessPagination_Todos();

                    // FECHAR TELA DE AGUARDE PROCESSAMENTO.
                    clsGeralPainel.FecharAguarde = true;
                }
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        #endregion

        #region EXPORTAÇÃO XML - INUTILIZAÇÃO E NFCe
        /// <summary>
        /// Exports gap records and NFCe rows into a folder the user chooses. Gaps are handled one
        /// by one on the UI thread, and NFCe rows are handled on a background task. Because it is
        /// async void, callers cannot await it or catch its errors, so it logs failures itself and
        /// re-enables the filter group in finally.
        /// </summary>
        public async void ExportationXML(List<WSRow> WSRows, List<WSLacuna> lstlacuna)
        {
            try
            {
                // Filled by the NFCe routine; rows left here are reported afterwards as not
                // exported.
                List<WSRow> dtrows = new List<WSRow>();

                string pathStorage = "";
                bool exportBox = false;

                if (lstlacuna.Count > 0 || WSRows.Count > 0)
                {
                    // The folder and the "export per box" flag come back through ref. An empty
                    // path cancels the whole export before any record is touched.
                    SelecionarPastaExportacao(ref pathStorage, ref exportBox);
                    if (string.IsNullOrEmpty(pathStorage))
                    {
                        MessageBox.Show("Não foi selecionado nenhum caminho para exportação. Verifique!", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }

                    //SALTOS =================================================================
                    if (lstlacuna.Count > 0)
                    {
                        clsGeralPainel.MensagemAguarde(this, "Aguarde, Exportando Inutilizações...", lstlacuna.Count);

                        foreach (WSLacuna lacunas in lstlacuna)
                        {
                            try
                            {
                                // If the increment pushes the bar past Maximum, the setter throws.
                                // The bar is then pinned at Maximum so the loop keeps going.
                                clsGeralPainel.FrmWait.PgrWait.Value++;
                                clsGeralPainel.FrmWait.AtualizarContador();
                            }
                            catch (Exception)
                            {
                                clsGeralPainel.FrmWait.PgrWait.Value = clsGeralPainel.FrmWait.PgrWait.Maximum;
                            }

                            // Repaints the form each pass, because this loop runs on the UI thread
                            // and would otherwise leave the form unrepainted.
                            this.Refresh();

                            //CONSULTO SE O CAMPO RECRIAR NFCE (LACUNAS DE SALTO OU NFCe DESTRUIDAS 99)== S
                            if (lacunas.Recriar) InutilizarRecriarSalto(lacunas, pathStorage, exportBox);
                            else clsGeralPainel.InutilizarSalto(lacunas, false, pathStorage, exportBox, dtgSaltos, this);
                        }
                        // Closes the gap wait screen before the NFCe stage opens its own.
                        clsGeralPainel.FecharAguarde = true;
                    }

                    //NFCE's ================================================================
                    if(WSRows.Count > 0)
                    {
                        // The chosen folder and box flag are stored in form fields before the
                        // background task starts.
                        strPath = pathStorage;
                        InserirExtensaoCaixa = exportBox;
                        clsGeralPainel.MensagemAguarde(this, "Aguarde, Exportando NFCe(s)...", WSRows.Count);

                        // dtrows is passed by ref through the lambda, so rows added to it on the
                        // worker are visible here after the await. The second wait screen closes
                        // only when the task completes.
                        bool ret = await Task.Run(() => ThRecriarArquivosNFCe(WSRows, ref dtrows));
                        clsGeralPainel.FecharAguarde = true;
                    }

                    // Clears every selection cell once both stages are done, whether or not each
                    // record was exported.
                    for (int i = 0; i <= dtgExportacaoXML.Rows.Count - 1; i++)
                    {
                        dtgExportacaoXML.Rows[i].Cells["ExpSelecao"].Value = 0;
                    }

                    dtgExportacaoXML.Refresh();

                    // An empty dtrows means no NFCe row was reported as failed. Gap records do not
                    // add to this list, so they never change which message appears.
                    if (dtrows.Count == 0)
                        MessageBox.Show("Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!", "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    else
                    {
                        MessageBox.Show("Nem Todos os registros foram enviados para exportação. Os registros que não forem afetados deverão ser verificados manualmente!", "Exportação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        clsGeralPainel.MsgBoxGrid("Registros Não Exportados", clsGeralPainel.Tipo_Mensagem_Grid.Registros_Nao_Exportados, dtrows);
                    }
                }
                else
                    MessageBox.Show("Não há nenhum registro selecionado no GRID para exportação, verifique.", "Exportação XML", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            catch (Exception _ex)
            {
                // Closes any open wait screen so a failure does not leave the form blocked behind
                // it.
                clsGeralPainel.FecharAguarde = true;
                Util.CriarLog("Erro: " + _ex.Message, "FrmPainel", "ExportationXML");
            }
            finally
            {
                // Runs on every path, including the early return when no folder is chosen, so the
                // filter group is never left disabled.
                gbFiltroExportacaoXML.Enabled = true;
            }
        }

        //2a ABA ajustes - envio de arquivos todos
        private void btnExportarXML2_Click(object sender, EventArgs e)
        {
            // Tracks whether control was handed to ExportationXML. In that case finally must leave
            // the filter disabled and the wait screen to the export itself.
            bool exportando = false;
            try
            {
                // A blank field, after removing spaces, becomes 0. Non-numeric text makes
                // int.Parse throw, and the throw is logged by the catch below.
                int iSerForm = txtSerieExp.Text.Replace(" ", string.Empty) == "" ? 0 : int.Parse(txtSerieExp.Text);
                int iNumIniForm = txtNumIniExp.Text.Replace(" ", string.Empty) == "" ? 0 : int.Parse(txtNumIniExp.Text);
                int iNumFinForm = txtNumFinExp.Text.Replace(" ", string.Empty) == "" ? 0 : int.Parse(txtNumFinExp.Text);

                // The filter is disabled before validation. A failed check returns through
                // finally, which re-enables it because exportando is still false.
                gbFiltroExportacaoXML.Enabled = false;
                if (!ConsistsFieldsExportationXML(Model.ExportacaoXML.TipoExportacaoXMLEnum.Todos)) return;

                // MENSAGEM DE AGUARDE PROCESSAMENTO.
                clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...", 0);
                Refresh();

                // The -1 fallback is not reached after validation passes, since validation rejects
                // an empty branch.
                int fFilial = cboFilialExp.Text != "" ? Convert.ToInt32(cboFilialExp.Text) : -1;
                DateTime dataDe = Convert.ToDateTime(dtInicialExp.Text);
                DateTime dataAte = Convert.ToDateTime(dtFinalExp.Text);

                // The helper builds the full query text from the filters, and ExecutaQueryDT runs
                // it.
                string strWhere = clsGeralPainel.LoadQueryGridExportationXML(fFilial, dataDe, dataAte, Model.ExportacaoXML.TipoExportacaoXMLEnum.Todos, iSerForm, iNumIniForm, iNumFinForm);
                dtPagesExp = BaseModel.ExecutaQueryDT(strWhere);

                if (dtPagesExp != null)
                {
                    //add rows to wslacuna / wsrows to export list
                    List<WSRow> WSRows = new List<WSRow>();
                    List<WSLacuna> lstlacuna = new List<WSLacuna>();

                    foreach (DataRow _row in dtPagesExp.Rows)
                    {
                        // exptipodados 1 marks an NFCe record and is mapped field by field into a
                        // WSRow. Rows with any other value are ignored.
                        if (Convert.ToInt32(_row["exptipodados"]) == 1)
                        {
                            WSRow row = new WSRow();
                            row.strDataRec = _row["expdata"].ToString();
                            row.StrChaveNFe = _row["expchave"].ToString();
                            row.nCaixa = Convert.ToInt32(_row["expcaixa"]);
                            row.nStatus = Convert.ToInt32(_row["exptipo"]);
                            row.iTipoArq = Convert.ToInt32(_row["exptipoarq"]);
                            row.StrProtocoloNFCe = _row["expprotocolo"].ToString();
                            row.nLojaNFCe = Convert.ToInt32(_row["expfilial"]);
                            row.iSerieNFCe = Convert.ToInt32(_row["expserie"]);
                            row.lNumNFCe = Convert.ToInt32(_row["expnfceinicial"]);
                            row.lNRV = Convert.ToInt32(_row["expnrv"]);
                            row.n_cStat = Convert.ToString(_row["expcstat"]);
                            // exptipo feeds both nStatus and Status_arq.
                            row.Status_arq = Convert.ToInt32(_row["exptipo"]);
                            row.StrProtocoloNFCeAut = _row["expprotocoloaut"].ToString();
                            row.idregistro = Convert.ToDouble(_row["expid"]);
                            row.modelo = Convert.ToInt32(_row["expmodelo"]);
                            WSRows.Add(row);
                        }

                        // exptipodados 2 marks a gap. For example, a row with expnfceinicial 100
                        // and expnfcefinal 105 becomes a range of 100 to 105 with Recriar set.
                        // ExportationXML then sends it to InutilizarRecriarSalto instead of
                        // clsGeralPainel.InutilizarSalto.
                        if (Convert.ToInt32(_row["exptipodados"]) == 2)
                        {
                            WSLacuna _lacuna = new WSLacuna();
                            _lacuna.nCaixa          = Convert.ToInt32(_row["expcaixa"]);
                            _lacuna.nLojaNFCe       = Convert.ToInt32(_row["expfilial"]);
                            _lacuna.iSerieNFCe      = Convert.ToInt32(_row["expserie"]);
                            // The range ends are read as Int64, while the NFCe number on WSRow is
                            // read as Int32.
                            _lacuna.lNumNFCeIni     = Convert.ToInt64(_row["expnfceinicial"]);
                            _lacuna.lNumNFCeFin     = Convert.ToInt64(_row["expnfcefinal"]);
                            _lacuna.Recriar         = true;
                            lstlacuna.Add(_lacuna);
                        }
                    }

                    clsGeralPainel.FecharAguarde = true; //fechar tela de loading
                    // ExportationXML is async void and is not awaited, so once it starts it closes
                    // its own wait screens and re-enables the filter when the export finishes.
                    if (lstlacuna.Count > 0 || WSRows.Count > 0) { exportando = true; ExportationXML(WSRows, lstlacuna); }
                    else MessageBox.Show("Não há nenhum registro para exportação.", "Exportação XML", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            catch (Exception _ex)
            {
                // Only logged: the user sees no message, and finally restores the form.
                Util.CriarLog("Erro: " + _ex.Message + " / " + _ex.StackTrace, "FrmPainel", "btnExportarXML2_Click");
            }
            finally
            {
                // FECHAR TELA DE AGUARDE PROCESSAMENTO.
                if (!exportando)
                {
                    clsGeralPainel.FecharAguarde = true;
                    gbFiltroExportacaoXML.Enabled = true;
                }
            }
        }
        #endregion

        private void groupBox11_Enter(object sender, EventArgs e)
        {

        }

        private void label76_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Validates, then adds records to the collector grid. The execute button is enabled only
        /// while the grid has rows.
        /// </summary>
        private void cmdDevolucaoIncluir_Click(object sender, EventArgs e)
        {
            if (!importacaoColetor.ValidarCamposIncluir())
                return;

            if (!importacaoColetor.IncluirRegistros())
            {
                MessageBox.Show(this, "Não foi possível incluir registro, verifique.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            
            if (dgImportacaoColetor.Rows.Count > 0)
                btnDevolucaoExecutar.Enabled = true;
            else
                btnDevolucaoExecutar.Enabled = false;
        }
        private void btnDevolucaoSelecionar_Click(object sender, EventArgs e)
        {
            // Opens the selection dialog modally, with this form as its owner argument.
            ImportacaoColetorSelecionado _importacaoColentoSelecionado = new ImportacaoColetorSelecionado(this);
            _importacaoColentoSelecionado.ShowDialog();
        }
        private void btnDevolucaoExecutar_Click(object sender, EventArgs e)
        {
            // Asks for confirmation first, because execution inserts every row in the grid into
            // the Coletor table.
            if (MessageBox.Show("Ao selecionar essa opção, todos os registros do GRID serão inseridos na tabela Coletor. Deseja realmente continuar a execução?", "Importação Coletor",
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
            {
                importacaoColetor.ExecutarProcessamento();
            }
        }
        private void btnDevolucaoExcluir_Click(object sender, EventArgs e)
        {
            // Validates, then removes records. As with inclusion, the execute button follows
            // whether the grid still has rows.
            if (!importacaoColetor.ValidarCamposExcluir())
                return;

            if (!importacaoColetor.ExcluirRegistros())
            {
                MessageBox.Show(this, "Não foi possível incluir registro, verifique.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            else
            {
                MessageBox.Show(this, "Os registros foram excluídos com sucesso!", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                if (dgImportacaoColetor.Rows.Count > 0)
                    btnDevolucaoExecutar.Enabled = true;
                else
                    btnDevolucaoExecutar.Enabled = false;
            }
        }
        private void cboDevolucaoFilial_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Reloads the box list for the chosen branch. Clearing the branch empties the box
            // list, so no box from another branch remains selectable.
            if (!string.IsNullOrEmpty(cboDevolucaoFilial.Text))
                CarregaCaixas(cboDevolucaoFilial.Text, cboDevolucaoCaixa, true);
            else
                cboDevolucaoCaixa.Items.Clear();
        }

        //Aceita apenas números no campo RV
        private void txtDevolucaoRV_KeyPress(object sender, KeyPressEventArgs e)
        {
            
            // Control keys such as Backspace pass through, along with digits and '.'. Any other
            // key is marked handled so it never reaches the text box.
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
            {
                e.Handled = true;
            }
        }

        private void lblDevolucaoData_Click(object sender, EventArgs e)
        {

        }
        private void dtDevolucaoData_ValueChanged(object sender, EventArgs e)
        {

        }
        private void dgDevolucaoRegistros_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {

        }
        private void dgDevolucaoRegistros_MouseClick(object sender, MouseEventArgs e)
        {
            // Only a click while the current cell is in column 0 flips the "devolucaoSelecionado"
            // checkbox of the current row.
            if (dgImportacaoColetor.CurrentCell != null && dgImportacaoColetor.CurrentCell.ColumnIndex == 0)
            {
                if (Convert.ToBoolean(dgImportacaoColetor.Rows[dgImportacaoColetor.CurrentRow.Index].Cells["devolucaoSelecionado"].Value))
                    dgImportacaoColetor.Rows[dgImportacaoColetor.CurrentRow.Index].Cells["devolucaoSelecionado"].Value = false;
                else
                    dgImportacaoColetor.Rows[dgImportacaoColetor.CurrentRow.Index].Cells["devolucaoSelecionado"].Value = true;
            }
        }
        private void chkDevolucaoTodos_CheckedChanged(object sender, EventArgs e)
        {
            // Runs only when the grid is enabled and has rows. Each row's first cell is cast to a
            // checkbox cell, so column 0 must stay a checkbox column.
            if (dgImportacaoColetor.Enabled && dgImportacaoColetor.Rows.Count > 0)
            {
                foreach (DataGridViewRow _dataRow in dgImportacaoColetor.Rows)
                {
                    DataGridViewCheckBoxCell _chkRegistro = (DataGridViewCheckBoxCell)_dataRow.Cells[0];
                    _chkRegistro.Value = chkDevolucaoTodos.Checked;
                }
            }
        }
        private void chkDevolucaoExibirColeta_CheckedChanged(object sender, EventArgs e)
        {
            // Reloads the collector grid so the "show collected" option takes effect at once.
            importacaoColetor.CarregarGRID();
        }

        private void button9_Click_1(object sender, EventArgs e)
        {

        }

        private void btnExportInutPesquisar_Click(object sender, EventArgs e)
        {
            // The month-gap box decides which export type is loaded. For Inutilizacao_MesSalto,
            // the dispatcher validates with the start-date and same-month checks turned off.
            if(!chkMesSalto.Checked)
            {
                LoadGridExportationXML(Model.ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao);
            }
            else
                LoadGridExportationXML(Model.ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto);
        }

        private void chkTodosExpInut_CheckedChanged(object sender, EventArgs e)
        {
            // Sets the selection cell of every row currently in the gap grid.
            foreach (DataGridViewRow _linha in dgExportInut.Rows)
                _linha.Cells["ExpSelecaoInut"].Value = chkTodosExpInut.Checked;
        }

        private async void btnExportInut_Click(object sender, EventArgs e)
        {
            try
            {
                // The awaited call lets this handler catch its exceptions. They are shown to the
                // user instead of being logged.
                await ExportarXMLsInutilizadosNovo();
            }
            catch (Exception _ex)
            {
                MessageBox.Show("Ocorreu um erro na rotina, e não foi possível exportar: " + _ex.Message, "Exportação XML", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

    }
}
