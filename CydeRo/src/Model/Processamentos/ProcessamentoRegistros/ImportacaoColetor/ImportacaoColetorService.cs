/*
 * Drives the collector-import tab of the panel form. It checks a sale typed in by the user against
 * the grid and the database, adds the sale to the grid, and removes checked rows. It also reloads
 * the grid from wslinear_processamento, sets which controls are enabled from the stored processing
 * status, and posts the grid rows as JSON to a web API. All state lives in the form's controls and
 * its executarImportacaoColetor flag. IncluirRegistros parses the fields without checking them, so
 * it relies on ValidarCamposIncluir having passed first. ExibirRegistros must update the
 * monitoring state before it reloads the grid and checks the status.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using EvneNex;
using EvneNex.DB;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor
{
    public class ImportacaoColetorService
    {
        /// <summary>
        /// Every query and filter here matches processamento_id against this value, so the grid,
        /// the status lookups and the duplicate check all see only this flow's rows.
        /// </summary>
        private const int ProcessamentoImportacaoColetor = 4;

        // variáveis
        private FrmPainel _painel;
        #region Constructor
        /// <summary>
        /// The service keeps no copy of the data; each method reads and writes the form's controls
        /// directly, so calls must run on the form's UI thread.
        /// </summary>
        public ImportacaoColetorService(FrmPainel formulario)
        {
            _painel = formulario;
        }
        #endregion
        #region Function

        /// <summary>
        /// Checks run in a fixed order and the first failure shows a message and returns false:
        /// required fields, date format, a duplicate already in the grid, a cancelled sale, a
        /// missing sale, then a sale already processed. Conversion errors from non-numeric input go
        /// to the caller.
        /// </summary>
        public bool ValidarCamposIncluir()
        {
            try
            {
                long codSit = 0;
                string tabela = "";
                string filtro = "";

                if (string.IsNullOrEmpty(_painel.cboDevolucaoFilial.Text))
                {
                    MessageBox.Show(_painel, "É necessário informar a Filial.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }
                if (string.IsNullOrEmpty(_painel.cboDevolucaoCaixa.Text))
                {
                    MessageBox.Show(_painel, "É necessário informar o Caixa.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }
                if (string.IsNullOrEmpty(_painel.txtDevolucaoRV.Text))
                {
                    MessageBox.Show(_painel, "É necessário informar o RV.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }
                if (!Util.IsDate(_painel.dtDevolucaoData.Text))
                {
                    MessageBox.Show(_painel, "Campo de data não está com um valor de data correto, verifique!", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                // The duplicate test compares date, caixa and RV only; two rows with the same
                // values under different filiais count as duplicates.
                if (_painel.dgImportacaoColetor.Rows.Count > 0)
                {
                    foreach (DataGridViewRow row in _painel.dgImportacaoColetor.Rows)
                    {
                        // Both dates are reduced to yyyy-MM-dd, so any time part or display format
                        // is ignored when they are compared.
                        if (Convert.ToDateTime(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value).ToString("yyyy-MM-dd") == Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("yyyy-MM-dd")
                            && Convert.ToInt32(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value) == Convert.ToInt32(_painel.cboDevolucaoCaixa.Text)
                            && Convert.ToInt64(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value) == Convert.ToInt64(_painel.txtDevolucaoRV.Text))
                        {
                            MessageBox.Show(_painel, "Venda informada já está inserida no GRID, verifique!", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            return false;
                        }
                    }
                }

                // The log tables are matched on quoted, zero-padded text: caixa 7 becomes '007'
                // and RV 123 becomes '000123'.
                filtro = "data = '" + Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("yyyy-MM-dd") + "' ";
                filtro += "and caixa = '" + Convert.ToInt32(_painel.cboDevolucaoCaixa.Text).ToString("000") + "' ";
                filtro += "and cupom = '" + Convert.ToInt64(_painel.txtDevolucaoRV.Text).ToString("000000") + "'";
                tabela = "logcancel";

                // The tipo lookup is limited to tipo = 6, so a result of 6 means a matching
                // cancellation row exists; any other result lets validation continue.
                codSit = Convert.ToInt32(DBHelper.LerNome(tabela, filtro + " and tipo = 6", "tipo", "N"));
                if (codSit == 6)
                {
                    MessageBox.Show(_painel, "Não é possível realizar a importação de coleta de venda CANCELADA, verifique!", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                // The table name comes from the filial and the month of the date. For example,
                // filial 12 and a date whose MMyy is 0326 give log012venda0326.
                tabela = "log" + Convert.ToInt32(_painel.cboDevolucaoFilial.Text).ToString("000") + "venda";
                tabela += Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("MMyy");
                // Rows with tipo 2 are skipped and only the first other row is read. A result of 0
                // is treated as no sale found.
                codSit = Convert.ToInt32(DBHelper.LerNome(tabela, filtro + " and tipo <> 2 limit 1", "tipo", "N"));
                if (codSit == 0)
                {
                    MessageBox.Show(_painel, "Não foram encontrados registros da venda informada, verifique!", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                // Unlike the log filters, this filter adds loja and uses bare, unpadded numbers,
                // because wslinear_processamento is queried with numeric comparisons.
                filtro = "loja = " + Convert.ToInt32(_painel.cboDevolucaoFilial.Text).ToString() + " and data = '" + Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("yyyy-MM-dd") + "' ";
                filtro += "and caixa = " + Convert.ToInt32(_painel.cboDevolucaoCaixa.Text).ToString() + " ";
                filtro += "and rv = " + Convert.ToInt64(_painel.txtDevolucaoRV.Text).ToString() + " and processamento_id = " + ProcessamentoImportacaoColetor.ToString();

                tabela = "wslinear_processamento";
                // A codControle above zero means this sale was already sent in this flow. That
                // code is shown to the user and the sale is refused.
                codSit = Convert.ToInt32(DBHelper.LerNome(tabela, filtro, "codControle", "N"));
                if (codSit > 0)
                {
                    MessageBox.Show(_painel, "Registro de venda já foi realizado coleta de código " + codSit.ToString() + ". Não é possível realizar novamente.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                return true;
            }
            catch (Exception)
            {
                // The exception is rethrown unchanged, so the caller decides how to report it.
                throw;
            }
        }

        /// <summary>
        /// Counts the rows whose first cell is checked, but only while the grid is enabled. A
        /// disabled or empty grid leaves the count at 0 and shows the selection message.
        /// </summary>
        public bool ValidarCamposExcluir()
        {
            try
            {
                long qtde = 0;

                if ((_painel.dgImportacaoColetor.Enabled == true) && (_painel.dgImportacaoColetor.Rows.Count > 0))
                {
                    foreach (DataGridViewRow row in _painel.dgImportacaoColetor.Rows)
                    {
                        if (Convert.ToBoolean(row.Cells[0].Value)) qtde++;
                    }
                }
                if (qtde == 0)
                {
                    MessageBox.Show(_painel, "É necessário selecionar pelo menos um registro no GRID para realizar a exclusão.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }
                // The count is shown with two digits (3 becomes "03"), and the wording changes
                // between singular and plural. Answering No cancels the removal.
                if (qtde > 1)
                {
                    if (MessageBox.Show("Serão excluídos " + qtde.ToString("00") + " registros. Deseja realmente continuar a execução?", "Importação Coletor", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No) return false;
                }
                else
                {
                    if (MessageBox.Show("Será excluído " + qtde.ToString("00") + " registro. Deseja realmente continuar a execução?", "Importação Coletor", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No) return false;
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Sums total and desconto across every log row of the sale, whatever its tipo, and appends
        /// one pending grid row. The row holds the net value, coleta code "0", the waiting status
        /// and the selection box checked. Returns false when the query yields no row.
        /// </summary>
        public bool IncluirRegistros()
        {
            try
            {
                string sSQL = "";
                string tabela = "";
                string filtro = "";

                tabela = "log" + Convert.ToInt32(_painel.cboDevolucaoFilial.Text).ToString("000") + "venda";
                tabela += Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("MMyy");
                filtro = "data = '" + Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("yyyy-MM-dd") + "' ";
                filtro += "and caixa = '" + Convert.ToInt32(_painel.cboDevolucaoCaixa.Text).ToString("000") + "' ";
                filtro += "and cupom = '" + Convert.ToInt32(_painel.txtDevolucaoRV.Text).ToString("000000") + "'";
                sSQL = "select data, caixa, cupom, sum(total) as total, sum(desconto) as desconto from " + tabela + " where " + filtro;
                DataTable dtVenda = BaseModel.ExecutaQueryDT(sSQL);
                if (dtVenda != null && dtVenda.Rows.Count > 0)
                {
                    DataRow drVenda = dtVenda.Rows[0];
                    DataGridViewRow row = new DataGridViewRow();
                    row.CreateCells(_painel.dgImportacaoColetor);
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoFilial"].Index].Value = Convert.ToInt32(_painel.cboDevolucaoFilial.Text);
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value = Convert.ToDateTime(drVenda["data"]).ToString("dd/MM/yyyy");
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value = string.Format("{0:D3}", drVenda["caixa"]);
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value = string.Format("{0:D3}", drVenda["cupom"]);
                    // Net value is total minus desconto, for example 150.00 - 10.00 = 140.00. It
                    // is passed to Util.Moeda with 2 and stored as text.
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoValorTotal"].Index].Value = Convert.ToString(Util.Moeda(Convert.ToDecimal(drVenda["total"]) - Convert.ToDecimal(drVenda["desconto"]), 2));
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCodigoColeta"].Index].Value = "0";
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSituacao"].Index].Value = "Aguardando processamento...";
                    row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSelecionado"].Index].Value = true;
                    _painel.dgImportacaoColetor.Rows.Add(row);
                    // Orange matches the color CarregarGRID gives to rows with status 2.
                    _painel.dgImportacaoColetor.Rows[_painel.dgImportacaoColetor.Rows.Count - 1].DefaultCellStyle.BackColor = Color.Orange;
                }
                else return false;

                _painel.dgImportacaoColetor.Refresh();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Removes every row whose devolucaoSelecionado cell is true. Returns false when the grid
        /// is empty or nothing is selected.
        /// </summary>
        public bool ExcluirRegistros()
        {
            try
            {
                List<DataGridViewRow> rowSel = new List<DataGridViewRow>();
                if (!(_painel.dgImportacaoColetor.Rows.Count > 0)) return false;

                // Selected rows are collected first because removing them inside this loop would
                // change Rows while it is being enumerated.
                foreach (DataGridViewRow row in _painel.dgImportacaoColetor.Rows)
                {
                    if (Convert.ToBoolean(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSelecionado"].Index].Value)) rowSel.Add(row);
                }

                if (rowSel.Count == 0) return false;

                foreach (var item in rowSel)
                {
                    // Each row's Index is read again after the earlier removals, so it still
                    // points at that same row.
                    _painel.dgImportacaoColetor.Rows.Remove(_painel.dgImportacaoColetor.Rows[item.Index]);
                }

                _painel.dgImportacaoColetor.Refresh();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Refreshes the whole tab and returns true. Any exception is shown with its stack trace,
        /// and the method then returns false.
        /// </summary>
        public bool ExibirRegistros()
        {
            try
            {
                int codStatus = 0;
                string tabela = "wslinear_processamento_dados";
                string filtro = "processamento_id = " + ProcessamentoImportacaoColetor.ToString();
                codStatus = Convert.ToInt16(DBHelper.LerNome(tabela, filtro, "processamento_executado", "N"));
                // The wait message appears only while the ADM page and the collector sub-tab are
                // both selected.
                if (_painel.tbPages.SelectedTab.Name == "tabADM" && _painel.tbUtil.SelectedTab.Name == "tbImportacaoColetor") clsGeralPainel.MensagemAguarde(_painel, "Aguarde, pesquisando...");
                // The order matters: VerificarMonitoramento sets chkDevolucaoAtu and
                // executarImportacaoColetor, and CarregarGRID and VerificarStatus both read them.
                VerificarMonitoramento();
                CarregarGRID();
                VerificarStatus();
                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Erro: " + ex.Message + " / " + ex.StackTrace, "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return false;
        }

        /// <summary>
        /// Reads the stored processamento_executado value for this flow and casts it to
        /// TipoStatusProcessamento. A value outside the enum falls to the default branch and
        /// changes nothing.
        /// </summary>
        private void VerificarMonitoramento()
        {
            int codStatus = 0;
            string tabela = "wslinear_processamento_dados";
            string filtro = "processamento_id = " + ProcessamentoImportacaoColetor.ToString();
            codStatus = Convert.ToInt16(DBHelper.LerNome(tabela, filtro, "processamento_executado", "N"));
            AtualizarMonitoramento((TipoStatusProcessamento)codStatus);
        }

        /// <summary>
        /// Maps a status to the enabled state of the controls and the run flag. Returns true only
        /// for Executado. Exceptions are logged, not thrown, and the method then returns false.
        /// </summary>
        public bool AtualizarMonitoramento(TipoStatusProcessamento status)
        {
            try
            {
                switch (status)
                {
                    // While a run is in progress, the filters are locked and auto-refresh is
                    // forced on. The flag is set, so CarregarGRID keeps requerying.
                    case TipoStatusProcessamento.EmExecucaoPainel:
                    case TipoStatusProcessamento.EmExecucaoMonitor:
                        _painel.gbDevolucaoFiltros.Enabled = false;
                        _painel.btnDevolucaoNovo.Enabled = true;
                        _painel.chkDevolucaoAtu.Enabled = true;
                        _painel.chkDevolucaoAtu.Checked = true;
                        _painel.executarImportacaoColetor = true;
                        clsGeralPainel.MensagemAguarde(_painel, "Aguarde, em execução...");
                        break;
                    // Executado clears the flag but leaves the filters disabled and the checkbox
                    // unchanged.
                    case TipoStatusProcessamento.Executado:
                        clsGeralPainel.FecharAguarde = true;
                        _painel.executarImportacaoColetor = false;
                        _painel.gbDevolucaoFiltros.Enabled = false;
                        return true;
                    case TipoStatusProcessamento.NaoExecutado:
                        _painel.gbDevolucaoFiltros.Enabled = true;
                        _painel.btnDevolucaoNovo.Enabled = false;
                        _painel.chkDevolucaoAtu.Enabled = false;
                        _painel.chkDevolucaoAtu.Checked = false;
                        // The grid is cleared here, so rows added with IncluirRegistros but not
                        // yet sent are dropped whenever the stored status reads NaoExecutado.
                        _painel.dgImportacaoColetor.Rows.Clear();
                        _painel.executarImportacaoColetor = false;
                        clsGeralPainel.FecharAguarde = true;
                        _painel.gbDevolucaoFiltros.Enabled = true;
                        break;
                    case TipoStatusProcessamento.Erro:
                        clsGeralPainel.FecharAguarde = true;
                        _painel.executarImportacaoColetor = false;
                        _painel.gbDevolucaoFiltros.Enabled = true;
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao atualizar status do processamento: " + ex.Message + " / " + ex.StackTrace, "ImportacaoColetor", "ImportacaoColetor_AtualizarMonitoramento", false, false);
            }
            return false;
        }

        /// <summary>
        /// Queries only when auto-refresh is checked or a run is flagged; otherwise the grid is
        /// left as it is. When it does query, it rebuilds the grid from scratch. It always returns
        /// true.
        /// </summary>
        public bool CarregarGRID()
        {
            string sSQL = "";

            GerarSQL(out sSQL);
            if (_painel.chkDevolucaoAtu.Checked || _painel.executarImportacaoColetor)
            {
                DataTable dtPro = BaseModel.ExecutaQueryDT(sSQL);
                _painel.dgImportacaoColetor.Rows.Clear();
                if (dtPro != null && dtPro.Rows.Count > 0 )
                {
                    foreach (DataRow drPro in dtPro.Rows)
                    {
                        DataGridViewRow row = new DataGridViewRow();
                        row.CreateCells(_painel.dgImportacaoColetor);
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoFilial"].Index].Value = Convert.ToInt32(drPro["loja"]);
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value = Convert.ToDateTime(drPro["data"]).ToString("dd/MM/yyyy");
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value = string.Format("{0:D3}", drPro["caixa"]);
                        // An RV of 0 is shown blank, and any other RV is padded to six digits (123
                        // becomes "000123"). CarregarDadosProcessamento turns a blank RV back into
                        // 0.
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value = Convert.ToInt32(drPro["rv"]) > 0 ? string.Format("{0:D6}", drPro["rv"]) : "";
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoValorTotal"].Index].Value = Convert.ToString(Util.Moeda(Convert.ToDecimal(drPro["valorTotal"]), 2));
                        row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCodigoColeta"].Index].Value = Convert.ToDouble(drPro["codControle"]) > 0 ? drPro["codControle"] : "0";
                        // An empty situacao becomes a fixed text: status 0 gives the failure text
                        // and status 2 gives the waiting text. Otherwise the stored situacao is
                        // shown as is.
                        if (Convert.ToInt16(drPro["status"]) == 0 && drPro["situacao"].ToString() == "")
                        {
                            row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSituacao"].Index].Value = "Falha no processamento do registro";
                        } else if (Convert.ToInt16(drPro["status"]) == 2 && drPro["situacao"].ToString() == "")
                        {
                            row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSituacao"].Index].Value = "Aguardando processamento";
                        }
                        else row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoSituacao"].Index].Value = drPro["situacao"].ToString();
                        _painel.dgImportacaoColetor.Rows.Add(row);
                        // Colors follow status: 1 is green, 2 is orange, and any other value is
                        // red.
                        if (Convert.ToInt16(drPro["status"]) == 1) _painel.dgImportacaoColetor.Rows[_painel.dgImportacaoColetor.Rows.Count - 1].DefaultCellStyle.BackColor = Color.LightGreen;
                        else if (Convert.ToInt16(drPro["status"]) == 2) _painel.dgImportacaoColetor.Rows[_painel.dgImportacaoColetor.Rows.Count - 1].DefaultCellStyle.BackColor = Color.Orange;
                        else _painel.dgImportacaoColetor.Rows[_painel.dgImportacaoColetor.Rows.Count - 1].DefaultCellStyle.BackColor = Color.Red;
                    }
                    dtPro.Dispose();
                }
            }
            return true;
        }

        /// <summary>
        /// Always filters by date and this flow's id. Loja and caixa are added only when their
        /// combos have text. Results come newest first, by data and then id.
        /// </summary>
        private void GerarSQL(out string csql)
        {
            csql = "SELECT loja, data, caixa, rv, valorTotal, codControle, status, situacao FROM wslinear_processamento ws WHERE ws.data = '" + Convert.ToDateTime(_painel.dtDevolucaoData.Text).ToString("yyyy-MM-dd") + "'";
            if (!string.IsNullOrEmpty(_painel.cboDevolucaoFilial.Text)) csql += " and ws.loja = " + Convert.ToInt32(_painel.cboDevolucaoFilial.Text).ToString();
            if (!string.IsNullOrEmpty(_painel.cboDevolucaoCaixa.Text)) csql += " and ws.caixa = " + Convert.ToInt32(_painel.cboDevolucaoCaixa.Text).ToString();
            csql += " and ws.processamento_id = " + ProcessamentoImportacaoColetor.ToString();
            csql += " order by ws.data desc, ws.id desc";
        }

        /// <summary>
        /// Runs only while auto-refresh is enabled and checked. When the stored status is
        /// Executado, an empty processamento_erro means success; otherwise the Erro state is set.
        /// Either way the record count is shown.
        /// </summary>
        private void VerificarStatus()
        {
            string sSQL = "";

            if (_painel.chkDevolucaoAtu.Enabled && _painel.chkDevolucaoAtu.Checked)
            {
                sSQL = "select processamento_executado, processamento_erro, processamento_qtdregistros from wslinear_processamento_dados where processamento_id = " + ProcessamentoImportacaoColetor.ToString();
                DataTable stQT = BaseModel.ExecutaQueryDT(sSQL);
                if (stQT != null && stQT.Rows.Count > 0)
                {
                    DataRow drQT = stQT.Rows[0];
                    if (drQT != null && Convert.ToInt16(drQT["processamento_executado"]) == ((int)TipoStatusProcessamento.Executado))
                    {
                        if (string.IsNullOrEmpty(drQT["processamento_erro"].ToString()))
                        {
                            AtualizarMonitoramento(TipoStatusProcessamento.Executado);
                            MessageBox.Show("Processamento foi finalizado. Total de Registros: " + Convert.ToInt64(drQT["processamento_qtdregistros"]).ToString(), "Processamento Manutenção de Registros", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            AtualizarMonitoramento(TipoStatusProcessamento.Erro);
                            MessageBox.Show("Processamento não foi finalizado por erros de processamento. Total de Registros Processados: " + Convert.ToInt64(drQT["processamento_qtdregistros"]).ToString() + ". Retorno de Erro: \r\n" + drQT["processamento_erro"].ToString(), "Processamento Manutenção de Registros", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                    if (drQT != null) drQT = null;
                }
                if (stQT != null) stQT.Dispose();
            }
        }

        /// <summary>
        /// Sends every grid row to the web API. Returns false when there is no config or the load
        /// fails. Exceptions are logged and give false.
        /// </summary>
        public bool ExecutarProcessamento()
        {
            try
            {
                ConfigWSLinear configWs = clsGeralPainel.CarregarConfigWS();
                if (configWs == null) return false;
                // HostAddress is joined to the path with nothing in between, so it has to end with
                // a slash for the URL to be valid.
                string url = $"{configWs.HostAddress}api/importacaocoletor/inserirdados";

                Uri endpoint = new Uri(url);
                string msgErro = "";

                List<DadosImportacaoColetorDto> dadosProcessamento = CarregarDadosProcessamento();
                if (dadosProcessamento == null) return false;

                // The body is a JSON object with one key, dadosImportacaoColetor, whose value is
                // the array of row DTOs.
                Dictionary<string, List<DadosImportacaoColetorDto>> corpoRequisicao = new Dictionary<string, List<DadosImportacaoColetorDto>>();
                corpoRequisicao.Add("dadosImportacaoColetor", dadosProcessamento);

                var jsonResult = JsonConvert.SerializeObject(corpoRequisicao);
                var buffer = System.Text.Encoding.UTF8.GetBytes(jsonResult);
                // The running state is set before the request, so the filters lock and the flag is
                // on while the call is in progress.
                AtualizarMonitoramento(TipoStatusProcessamento.EmExecucaoPainel);
                string ret = clsGeralPainel.WRequest(endpoint, buffer, "application/json", "POST", ref msgErro);
                if (string.IsNullOrEmpty(ret) || string.IsNullOrEmpty(msgErro)) return false;
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao executar processamento: " + ex.Message + " / " + ex.StackTrace, "ImportacaoColetor", "ExecutarProcessamento", false, false);
            }
            return false;
        }

        /// <summary>
        /// Builds a DTO from every grid row, checked or not, by parsing the displayed text back
        /// into values. "007" becomes caixa 7, a blank RV becomes 0, and the date is parsed from
        /// its dd/MM/yyyy display text.
        /// </summary>
        private List<DadosImportacaoColetorDto> CarregarDadosProcessamento()
        {
            List<DadosImportacaoColetorDto> dadosProcessamento = new List<DadosImportacaoColetorDto>();
            foreach (DataGridViewRow row in _painel.dgImportacaoColetor.Rows)
            {
                DadosImportacaoColetorDto dados = new DadosImportacaoColetorDto();
                dados.Loja = Convert.ToInt32(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoFilial"].Index].Value);
                dados.Data = Convert.ToDateTime(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoData"].Index].Value);
                dados.Caixa = Convert.ToInt32(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoCaixa"].Index].Value);
                dados.RV = string.IsNullOrEmpty(Convert.ToString(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value)) ? 0 : Convert.ToInt64(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoRV"].Index].Value);
                dados.ValorTotal = Convert.ToDecimal(row.Cells[_painel.dgImportacaoColetor.Columns["devolucaoValorTotal"].Index].Value);
                dadosProcessamento.Add(dados);
            }
            return dadosProcessamento;
        }

        #endregion
    }
}
