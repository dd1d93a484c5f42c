/*
 * Backs two parts of the panel form: a record-maintenance view and the monitor search with its row
 * context menu. ManutencaoRegistros_ExibirRegistros is the entry point for maintenance: it checks
 * the date and branch inputs, resets the shared status counters and picks the maintenance kind
 * from radio buttons. It then calls VerificarMonitoramento, CarregarGRID (which builds its query
 * in GerarSQL and labels rows through RetornarNomeProcessamento) and VerificarStatus, in that
 * order. The monitor search resolves the branch list, works out the rows per page and splits
 * dtPages into Paginacao entries before handing off to ProcessarPagina. ctxMenuDtg_Opening copies
 * the clicked grid row into form fields and enables menu items by document model and status.
 */
using LinearTransportador;
using Microsoft.VisualBasic.ApplicationServices;
using Newtonsoft.Json;
using RemoteViewing.Vnc;
using RemoteViewing.Windows.Forms;
using System;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Net.Http;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Enum.ClasseEnum;
using CodigoModelo = EvneNex.Model.CodigoModelo;
using Util = EvneNex.Util;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// The kind passed to the helpers is taken from the rbProcRegistros, rbRecArquivos and
        /// rbSalvarLogsPdv radio buttons, not from idProcessamento. Every early return happens
        /// before the grid is touched, so an invalid input leaves the previous results on screen.
        /// </summary>
        private void ManutencaoRegistros_ExibirRegistros(tipoManutencaoRegistros idProcessamento = tipoManutencaoRegistros.ProcessamentoRegistros)
        {
            try
            {
                // If no radio button is checked, this stays at the enum's default value and is
                // passed on unchanged to all three helpers.
                tipoManutencaoRegistros tipoManutencao = default;

                // The date pickers are hidden when the maintenance section is not shown, so
                // nothing is queried in that state.
                if (!dtProcInicio.Visible || !dtProcFinal.Visible)
                    return;

                // An empty start date is set to today in yyyy-MM-dd form, so the
                // Convert.ToDateTime calls here and in GerarSQL always have text to parse.
                if (string.IsNullOrEmpty(dtProcInicio.Text))
                    dtProcInicio.Text = DateTime.Now.ToString("yyyy-MM-dd");

                if (string.IsNullOrEmpty(dtProcFinal.Text))
                    dtProcFinal.Text = DateTime.Now.ToString("yyyy-MM-dd");

                // A final date earlier than the start date ends the call silently, keeping the
                // BETWEEN range in GerarSQL well ordered.
                if (Convert.ToDateTime(dtProcFinal.Text).Date < Convert.ToDateTime(dtProcInicio.Text).Date)
                    return;

                // Without a branch there is no query, because GerarSQL always filters on ws.loja
                // when that text is present.
                if (string.IsNullOrEmpty(cboFilialProc.Text))
                    return;

                // The waiting message is shown only on that tab pair, but the finally block sets
                // FecharAguarde on every path.
                if (tbPages.SelectedTab.Name == "tabADM" && tbUtil.SelectedTab.Name == "chkProcDivergencia")
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...");

                // These fields are incremented row by row in CarregarGRID and are never reset
                // there. Zeroing them here keeps totals from piling up across repeated searches.
                ProcTotRegCorrigido = 0;
                ProcTotRegNaoCorrigido = 0;
                ProcTotRegPendente = 0;

                if (rbProcRegistros.Checked)
                    tipoManutencao = tipoManutencaoRegistros.ProcessamentoRegistros;
                else if (rbRecArquivos.Checked)
                    tipoManutencao = tipoManutencaoRegistros.RecriarXMLFaltante;
                else if (rbSalvarLogsPdv.Checked)
                    tipoManutencao = tipoManutencaoRegistros.SalvarLogsPDV;

                //Verifica se o status do processamento foi finalizado na tabela processamento dados, se sim já atualiza o status no monitoramento
                ManutencaoRegistros_VerificarMonitoramento(tipoManutencao);

                // The grid is loaded before VerificarStatus so that the grid refresh and the
                // completion message happen after the rows are in place.
                ManutencaoRegistros_CarregarGRID(tipoManutencao);

                ManutencaoRegistros_VerificarStatus(tipoManutencao);
            }
            catch (Exception e)
            {
                // The helpers rethrow, so any failure in the three calls is written to the log
                // here and no error is shown to the user.
                Util.CriarLog("Falha ao exibir registros da tabela wslinear_processamento - Erro: " + e.Message + " / Linha: " + e.StackTrace, "frmPainel", "ManutencaoRegistros_ExibirRegistros");
            }
            finally
            {
                // Closes the waiting message on success, on an early return or after an exception.
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Reads processamento_executado for this kind from wslinear_processamento_dados and
        /// forwards the EmExecucaoPainel, Erro and NaoExecutado states to AtualizarMonitoramento.
        /// The Executado state is handled in VerificarStatus together with its message. Any other
        /// value does nothing.
        /// </summary>
        private void ManutencaoRegistros_VerificarMonitoramento(tipoManutencaoRegistros tipoManutencao)
        {
            try
            {
                // LerNome is called with the "N" type flag. A value that does not fit
                // Convert.ToInt16 throws, and the exception reaches the log in ExibirRegistros.
                int status = Convert.ToInt16(DBHelper.LerNome("wslinear_processamento_dados", "processamento_id = " + (int)tipoManutencao, "processamento_executado", "N"));

                if (status == (int)TipoStatusProcessamento.EmExecucaoPainel)
                    ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.EmExecucaoPainel, tipoManutencao);
                else if (status == (int)TipoStatusProcessamento.Erro)
                    ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Erro, tipoManutencao);
                else if (status == (int)TipoStatusProcessamento.NaoExecutado)
                    ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencao);
            }
            catch (Exception)
            {
                // Rethrows with the original stack so the caller's catch logs the real source.
                throw;
            }
        }

        /// <summary>
        /// Shows the time of the latest non-pending run for this kind. While a maintenance or
        /// recreate run is flagged, it checks whether that run has finished and reports the outcome
        /// in a message box.
        /// </summary>
        private void ManutencaoRegistros_VerificarStatus(tipoManutencaoRegistros tipoManutencao)
        {
            try
            {
                string strDataRegistro = string.Empty;

                string csql = string.Empty;

                // The ordering and "limit 1" are appended to the filter text, so LerNome returns
                // dhProcessamento from the newest row by id whose status is not RegistroPendente.
                strDataRegistro = DBHelper.LerNome("wslinear_processamento", "processamento_id = " + (int)tipoManutencao +
                                                                                                    " and status <> " + (int)Status.RegistroPendente +
                                                                                                    " order by id desc limit 1", "dhProcessamento", "C");
                // The hour is fetched with the same filter only when the date parses, giving text
                // such as "yyyy-MM-dd HH:mm:ss" from two separate reads of the same row.
                if (Util.IsDate(strDataRegistro))
                {
                    strDataRegistro = Convert.ToDateTime(strDataRegistro).ToString("yyyy-MM-dd");
                    strDataRegistro = strDataRegistro + " " + DBHelper.LerNome("wslinear_processamento", "processamento_id = " + (int)tipoManutencao +
                                                                                                    " and status <> " + (int)Status.RegistroPendente +
                                                                                                    " order by id desc limit 1", "horaProcessamento", "C");
                }

                // If the combined date and hour text does not parse, for example because the hour
                // column is empty or malformed, the label is cleared instead of showing a partial
                // value.
                if (!string.IsNullOrEmpty(strDataRegistro) && Util.IsDate(strDataRegistro))
                    lblProcUltReg.Text = Convert.ToDateTime(strDataRegistro).ToString("dd/MM/yyyy HH:mm:ss");
                else
                    lblProcUltReg.Text = "";

                grdProc.Refresh();

                /*Verifica se o processamento da manutenção foi finalizada ou não, se sim ele exibi a mensagem.*/
                if (executarManutencaoRegistros || executarRecriarXMLsFaltantes)
                {
                    // Reads the single row that the background run keeps for this kind: its state,
                    // its error text and the number of records it handled.
                    csql = "select processamento_executado, processamento_erro, processamento_qtdregistros from wslinear_processamento_dados where processamento_id = " + (int)tipoManutencao;
                    using (DataTable dt = BaseModel.ExecutaQueryDT(csql))
                    {
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            DataRow rs = dt.Rows[0];
                            // A message appears only once the state is Executado. An empty
                            // processamento_erro means success, and any text there means the run
                            // ended with errors.
                            if (rs != null && Convert.ToInt16(rs["processamento_executado"]) == (int)TipoStatusProcessamento.Executado)
                            {
                                if (string.IsNullOrEmpty(rs["processamento_erro"].ToString()))
                                {
                                    // Marks the monitoring status as executed, clears the previous
                                    // error text and reports the record count.
                                    ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Executado, tipoManutencao);
                                    txtProcRetorno.Text = "";
                                    MessageBox.Show("Processamento foi finalizado. Total de Registros: " + Convert.ToInt64(rs["processamento_qtdregistros"]), "Processamento Manutenção de Registros", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                else
                                {
                                    // The error text is both shown in txtProcRetorno and repeated
                                    // in the message box after the processed count.
                                    ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.Erro, tipoManutencao);
                                    txtProcRetorno.Text = rs["processamento_erro"].ToString(); ;
                                    MessageBox.Show("Processamento não foi finalizado por erros de processamento. Total de Registros Processados: " + Convert.ToInt64(rs["processamento_qtdregistros"]) + ". Retorno de Erro: \r\n" + rs["processamento_erro"].ToString(), "Processamento Manutenção de Registros", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                            rs = null;
                        }
                        dt?.Dispose();
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Reloads grdProc from the query built in GerarSQL. It counts every returned row by status
        /// into ProcTotRegCorrigido, ProcTotRegNaoCorrigido and ProcTotRegPendente, and adds rows
        /// to the grid only up to the txtProcLimite limit and the chkProcNaoProc filter.
        /// </summary>
        private void ManutencaoRegistros_CarregarGRID(tipoManutencaoRegistros tipoProcessamento)
        {
            string nomeProcessamento;
            string fSQL = "";
            string origemDivergencia = "";
            // The default of 50 is replaced by txtProcLimite at once. Non-numeric text throws to
            // the caller's log before any query runs.
            int qtdLinhaProc = 50;
            // Counts rows actually added to the grid, which is separate from the status counters.
            int proctotatu = 0;

            try
            {
                qtdLinhaProc = Convert.ToInt32(txtProcLimite.Text);

                ManutencaoRegistros_GerarSQL(out fSQL);

                // Without auto-refresh checked and with no maintenance run flagged, the query text
                // is built but not run, and the grid and totals keep their previous content.
                if (chkProcAtu.Checked || executarManutencaoRegistros)
                {

                    using (DataTable rsProc = BaseModel.ExecutaQueryDT(fSQL))
                    {
                        // The grid and all four labels are cleared before the result is checked,
                        // so an empty result shows an empty grid with zero totals.
                        grdProc.Rows.Clear();

                        lblProcTotal.Text = "0";
                        lblProcTotalCorrigido.Text = "0";
                        lblProcTotalNaoCorrigido.Text = "0";
                        lblProcTotalPendente.Text = "0";

                        if (rsProc != null && rsProc.Rows.Count > 0)
                            lblProcTotal.Text = rsProc.Rows.Count.ToString();
                        else
                            lblProcTotal.Text = "0";

                        if (rsProc != null && rsProc.Rows.Count > 0)
                        {
                            // The status counters run over every returned row, ahead of the limit
                            // and the not-processed filter, so the totals describe the whole query
                            // result and not just the visible rows.
                            foreach (DataRow rs in rsProc.Rows)
                            {
                                if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroNaoCorrigido)
                                    ProcTotRegNaoCorrigido++;
                                else if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroCorrigido)
                                    ProcTotRegCorrigido++;
                                else if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroPendente)
                                    ProcTotRegPendente++;

                                // The limit test uses <=, so with the limit at 50 rows are added
                                // while proctotatu goes from 0 to 50, up to 51 rows. With
                                // chkProcNaoProc checked, only not-corrected and pending rows are
                                // shown.
                                if (proctotatu <= qtdLinhaProc && (!chkProcNaoProc.Checked || (chkProcNaoProc.Checked && (Convert.ToInt16(rs["status"]) == (int)Status.RegistroNaoCorrigido || Convert.ToInt16(rs["status"]) == (int)Status.RegistroPendente))))
                                {
                                    DataGridViewRow proctotal = new DataGridViewRow();
                                    proctotal.CreateCells(grdProc);
                                    // The ProcStatus cell gets 1 for corrected records and 0 for
                                    // every other status.
                                    if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroCorrigido)
                                        proctotal.Cells[grdProc.Columns["ProcStatus"].Index].Value = 1;
                                    else
                                        proctotal.Cells[grdProc.Columns["ProcStatus"].Index].Value = 0;

                                    nomeProcessamento = ManutencaoRegistros_RetornarNomeProcessamento(rs);

                                    proctotal.Cells[grdProc.Columns["ProcFilial"].Index].Value = Convert.ToInt32(rs["loja"]);
                                    proctotal.Cells[grdProc.Columns["ProcData"].Index].Value = Convert.ToDateTime(rs["data"]).ToString("dd/MM/yyyy");
                                    // The D3 format pads the register number to three digits, so
                                    // caixa 7 becomes "007".
                                    proctotal.Cells[grdProc.Columns["ProcCaixa"].Index].Value = string.Format("{0:D3}", rs["caixa"]);
                                    // A series or NFCe number of zero or less is left blank.
                                    // Otherwise the NFCe number is padded to nine digits (1234
                                    // becomes "000001234") and the RV to six.
                                    proctotal.Cells[grdProc.Columns["ProcSerie"].Index].Value = Convert.ToInt32(rs["serie"]) > 0 ? string.Format("{0:D3}", rs["serie"]) : "";
                                    proctotal.Cells[grdProc.Columns["ProcNFCe"].Index].Value = Convert.ToDouble(rs["num_nfce"]) > 0 ? string.Format("{0:D9}", rs["num_nfce"]) : "";
                                    proctotal.Cells[grdProc.Columns["ProcRV"].Index].Value = Convert.ToDouble(rs["rv"]) > 0 ? string.Format("{0:D6}", rs["rv"]) : "";
                                    proctotal.Cells[grdProc.Columns["ProcTipoProc"].Index].Value = Convert.ToInt32(rs["tipoproc"]);
                                    proctotal.Cells[grdProc.Columns["ProcProcessamento"].Index].Value = nomeProcessamento;

                                    // Fallback text for an empty situacao: not-corrected rows get
                                    // a fixed failure text. Pending rows get waiting text only for
                                    // RecriarXMLFaltante, so a pending row of any other kind keeps
                                    // an empty cell. Every other case shows situacao as stored.
                                    if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroNaoCorrigido && rs["situacao"].ToString() == "")
                                        proctotal.Cells[grdProc.Columns["ProcSituacao"].Index].Value = "Falha no processamento do registro";
                                    else if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroPendente && rs["situacao"].ToString() == "")
                                    {
                                        if (Convert.ToInt16(rs["processamento_id"]) == (int)tipoManutencaoRegistros.RecriarXMLFaltante)
                                            proctotal.Cells[grdProc.Columns["ProcSituacao"].Index].Value = "Aguardando retorno ZenbeZo";
                                    }
                                    else
                                        proctotal.Cells[grdProc.Columns["ProcSituacao"].Index].Value = rs["situacao"].ToString();

                                    // The processing date is written first, and the hour is
                                    // appended with a space only when horaProcessamento is not
                                    // empty.
                                    proctotal.Cells[grdProc.Columns["dataProc"].Index].Value = Convert.ToDateTime(rs["dhProcessamento"]).ToString("dd/MM/yyyy");

                                    if (!string.IsNullOrEmpty(rs["horaProcessamento"].ToString()))
                                        proctotal.Cells[grdProc.Columns["dataProc"].Index].Value = proctotal.Cells[grdProc.Columns["dataProc"].Index].Value?.ToString() + " " + rs["horaProcessamento"].ToString();

                                    // An empty TipoExecucao shows "Indefinido". Manual shows
                                    // "Manual", and every other value, including the two automatic
                                    // kinds, shows "Automático".
                                    if (!string.IsNullOrEmpty(rs["TipoExecucao"].ToString()))
                                    {
                                        if (Convert.ToInt16(rs["TipoExecucao"]) == (int)TipoExecProcessamento.Automatico || Convert.ToInt16(rs["TipoExecucao"]) == (int)TipoExecProcessamento.AutomaticoProcesso)
                                            proctotal.Cells[grdProc.Columns["TipoExec"].Index].Value = "Automático";
                                        else if (Convert.ToInt16(rs["TipoExecucao"]) == (int)TipoExecProcessamento.Manual)
                                            proctotal.Cells[grdProc.Columns["TipoExec"].Index].Value = "Manual";
                                        else
                                            proctotal.Cells[grdProc.Columns["TipoExec"].Index].Value = "Automático";
                                    }
                                    else
                                        proctotal.Cells[grdProc.Columns["TipoExec"].Index].Value = "Indefinido";

                                    // The rejection code cell is filled only when the column has a
                                    // value, so rows without one keep an empty cell.
                                    if (!string.IsNullOrEmpty(rs["CodRej"].ToString()))
                                        proctotal.Cells[grdProc.Columns["CodRej"].Index].Value = Convert.ToInt32(rs["CodRej"]);

                                    // The row is appended first and then colored through the last
                                    // index of the grid's row collection.
                                    grdProc.Rows.Add(proctotal);
                                    proctotatu++;

                                    // Green marks corrected rows, orange marks pending rows and
                                    // red marks every other status.
                                    if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroCorrigido)
                                        grdProc.Rows[grdProc.Rows.Count - 1].DefaultCellStyle.BackColor = Color.LightGreen;
                                    else if (Convert.ToInt16(rs["status"]) == (int)Status.RegistroPendente)
                                        grdProc.Rows[grdProc.Rows.Count - 1].DefaultCellStyle.BackColor = Color.Orange;
                                    else
                                        grdProc.Rows[grdProc.Rows.Count - 1].DefaultCellStyle.BackColor = Color.Red;
                                }
                            }

                            rsProc.Dispose();

                            // The labels are set from the counters only when rows came back. An
                            // empty result keeps the zeros written above.
                            lblProcTotalCorrigido.Text = ProcTotRegCorrigido.ToString();
                            lblProcTotalNaoCorrigido.Text = ProcTotRegNaoCorrigido.ToString();
                            lblProcTotalPendente.Text = ProcTotRegPendente.ToString();
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the SELECT for grdProc by string concatenation from the form filters. Numeric
        /// inputs go through Convert.ToInt32 first, so non-numeric text throws to the caller rather
        /// than entering the query.
        /// </summary>
        private void ManutencaoRegistros_GerarSQL(out string csql)
        {
            try
            {
                string fSQL;

                // WHERE is always followed by a date condition, so every later clause can safely
                // begin with " and".
                csql = "SELECT id, status, loja, data, caixa, serie, num_nfce, rv, tipoproc, situacao, dhProcessamento, horaProcessamento, TipoExecucao, CodRej, processamento_id " +
                        "FROM wslinear_processamento ws WHERE ";
                // With chkFiltroData checked, the filter uses the processing timestamp across
                // whole days, from 00:00:00 on the start date to 23:59:59 on the final date.
                // Otherwise it uses the record's own data column.
                if (chkFiltroData.Checked)
                    csql += "ws.dhProcessamento BETWEEN '" + Convert.ToDateTime(dtProcInicio.Text).ToString("yyyy-MM-dd") + " 00:00:00' and '" + Convert.ToDateTime(dtProcFinal.Text).ToString("yyyy-MM-dd") + " 23:59:59' ";
                else
                    csql += "ws.data BETWEEN '" + Convert.ToDateTime(dtProcInicio.Text).ToString("yyyy-MM-dd") + "' and '" + Convert.ToDateTime(dtProcFinal.Text).ToString("yyyy-MM-dd") + "' ";

                if (cboFilialProc.Text != "")
                    csql += " and ws.loja = " + Convert.ToInt32(cboFilialProc.Text);

                // fSQL is only a scratch buffer for the comma lists here and is not what the
                // method returns.
                fSQL = "";
                // Checked registers are joined as integers, so checking 1, 2 and 5 adds " and
                // ws.caixa in(1,2,5)". Empty items are skipped.
                if (chkProcCaixas.CheckedItems.Count > 0)
                {
                    csql += " and ws.caixa in(";
                    foreach (object itXML in chkProcCaixas.CheckedItems)
                    {
                        if (itXML.ToString() != "")
                        {
                            if (fSQL.Trim() != "")
                                fSQL += "," + Convert.ToInt32(itXML);
                            else
                                fSQL += Convert.ToInt32(itXML);
                        }
                    }
                    if (fSQL != "") csql += fSQL + ")";
                }

                //Filtro por processamentos ou divergencias executados, caso "Processamentos Todos" for false.
                fSQL = "";
                // The processing-type filter applies only when "all processings" is unchecked and
                // the shared filtros list has entries. The enum values are written as their
                // integer codes.
                if (!chkProcTodos.Checked && filtros.listaProcessamentos.Count > 0)
                {
                    if (filtros.listaProcessamentos.Count > 0)
                    {
                        csql += " and ws.tipoproc in(";
                        foreach (TipoProcessamento itXML in filtros.listaProcessamentos)
                        {
                            if (fSQL.Trim() != "")
                                fSQL += "," + (int)itXML;
                            else
                                fSQL += (int)itXML;
                        }
                        csql += fSQL + ")";
                    }
                }

                /*Aqui é escolhido se ele vai buscar registros que foram executadas manualmente ou automaticamente, por isso a depender do usuário foi selecionado esses filtros*/
                if (cboTipoExec.SelectedIndex == 1)
                    csql += " and ws.tipoexecucao = 1";
                else if (cboTipoExec.SelectedIndex == 2)
                    csql += " and ws.tipoexecucao = 2";

                // A rejection code filter is added only for a positive number. An empty box adds
                // nothing, and non-numeric text throws.
                if (!string.IsNullOrEmpty(txtCodRej.Text) && Convert.ToInt32(txtCodRej.Text) > 0)
                    csql += " and ws.codrej = " + Convert.ToInt32(txtCodRej.Text);

                // This uses the same radio-to-kind mapping as ExibirRegistros, so the rows shown
                // and the status checks refer to the same processamento_id.
                if (rbProcRegistros.Checked)
                    csql += " and ws.processamento_id = " + (int)tipoManutencaoRegistros.ProcessamentoRegistros;
                else if (rbRecArquivos.Checked)
                    csql += " and ws.processamento_id = " + (int)tipoManutencaoRegistros.RecriarXMLFaltante;
                else if (rbSalvarLogsPdv.Checked)
                    csql += " and ws.processamento_id = " + (int)tipoManutencaoRegistros.SalvarLogsPDV;

                // The sort follows the date mode so the newest rows come first and fall within the
                // CarregarGRID row limit.
                csql += " order by ";

                if (chkFiltroData.Checked)
                    csql += "ws.dhProcessamento desc, ws.horaProcessamento desc";
                else
                    csql += "ws.data desc, ws.id desc";
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Retorna o nome correto do processamento executado na manutenão de registros.
        /// </summary>
        private static string ManutencaoRegistros_RetornarNomeProcessamento(DataRow rs)
        {
            // The result stays "Indefinido" for any processamento_id without a case here, such as
            // SalvarLogsPDV, and for any unmatched tipoproc.
            string retorno = "Indefinido";

            try
            {
                // tipoproc is read against different enums depending on processamento_id:
                // TipoProcessamento for record processing and TipoArquivoRecriar for file
                // recreation.
                switch (Convert.ToInt32(rs["processamento_id"]))
                {
                    case (int)tipoManutencaoRegistros.ProcessamentoRegistros:
                        switch (Convert.ToInt32(rs["tipoproc"]))
                        {
                            case (int)TipoProcessamento.DivergStatus:
                                {
                                    retorno = "Divergência Status WSArqs x LogCFe";
                                    break;
                                }

                            case (int)TipoProcessamento.DivergValor:
                                {
                                    retorno = "Divergência LogCFe x LogCFeTrib/Pis";
                                    break;
                                }

                            case (int)TipoProcessamento.RegFaltLogCFe:
                                {
                                    retorno = "Registros Faltantes LogCFe";
                                    break;
                                }

                            case (int)TipoProcessamento.RegFaltWSArq:
                                {
                                    retorno = "Registros Faltantes WSArqs";
                                    break;
                                }

                            case (int)TipoProcessamento.ContTrans:
                                {
                                    retorno = "Contingencia não Transmitida";
                                    break;
                                }

                            case (int)TipoProcessamento.PendTrans:
                                {
                                    retorno = "Pendente não Transmitido";
                                    break;
                                }

                            case (int)TipoProcessamento.ContFaltWSArqLogCFe:
                                {
                                    retorno = "Contingencias Faltantes tanto na WSArqs quanto LogCFe";
                                    break;
                                }

                            case (int)TipoProcessamento.CorrigChaveDuplicada:
                                {
                                    retorno = "Corrigir Chave de Acesso Duplicada";
                                    break;
                                }

                            case (int)TipoProcessamento.RegStatusRejeitado:
                                {
                                    retorno = "Registros com Status Rejeitado";
                                    break;
                                }

                            case (int)TipoProcessamento.DivergenciaXMLEmpresa:
                                {
                                    retorno = "Divergência XML Empresa";
                                    break;
                                }

                            case (int)TipoProcessamento.RVSemRelacionamentoNFCe:
                                {
                                    retorno = "RV Sem Relacionamento de NFCe";
                                    break;
                                }

                            case (int)TipoProcessamento.CorrigRegistroDuplicado:
                                {
                                    retorno = "Corrigir Registro Duplicado";
                                    break;
                                }

                            case (int)TipoProcessamento.CorrigDataIncorreta:
                                {
                                    retorno = "Corrigir Data Incorreta";
                                    break;
                                }

                            case (int)TipoProcessamento.XMLCanceladoRVEfetivo:
                                {
                                    retorno = "XML Cancelado RV Efetivo";
                                    break;
                                }

                            case (int)TipoProcessamento.XMLEfetivoRVCancelado:
                                {
                                    retorno = "XML Efetivo RV Cancelado";
                                    break;
                                }

                            case (int)TipoProcessamento.Contingencia539NaoRemovido:
                                {
                                    retorno = "Contingencia539 NaoRemovido";
                                    break;
                                }
                        }
                        break;

                    case (int)tipoManutencaoRegistros.RecriarXMLFaltante:
                        switch (Convert.ToInt32(rs["tipoproc"]))
                        {
                            case (int)TipoArquivoRecriar.XML:
                                {
                                    retorno = "Recriar XML";
                                    break;
                                }

                            case (int)TipoArquivoRecriar.RV:
                                {
                                    retorno = "Recriar RV";
                                    break;
                                }

                            case (int)TipoArquivoRecriar.TF:
                                {
                                    retorno = "Recriar TF";
                                    break;
                                }
                        }
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
            return retorno;
        }

        /// <summary>
        /// Any exception from the search is swallowed after the waiting message is closed. Nothing
        /// is logged, and the grid keeps whatever state it reached.
        /// </summary>
        private void ExecutarPesquisa()
        {
            try
            {
                ProcessarEntreDatas();
            }
            catch (Exception)
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        /// <summary>
        /// Clearing _parametrosIniciais makes a button search use the checked branch list instead
        /// of the parameters the form was opened with. The handler has no await, so the search runs
        /// synchronously on the UI thread.
        /// </summary>
        private async void btnPesquisar_Click(object sender, EventArgs e)
        {
            _parametrosIniciais = null;
            ExecutarPesquisa();
        }

        /// <summary>
        /// Resolves which branches to search, sets the rows per page, splits dtPages into Paginacao
        /// entries and shows the first page through ProcessarPagina.
        /// </summary>
        private void ProcessarEntreDatas()
        {
            long pgFim;
            string fSQL;

            // With the period option checked and no initial parameters, the checked branch codes
            // are joined with commas, so checking 3 and 7 gives "3,7".
            if (chkPeriodo.Checked && _parametrosIniciais == null)
            {
                string strEmpIN = string.Empty;
                for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
                {
                    if (chkFilialList.GetItemChecked(i))
                    {
                        if (strEmpIN != "")
                            strEmpIN += ",";
                        strEmpIN += chkFilialList.Items[i].ToString();
                    }
                }

                // VerificaEmpCFe sets Util._validaEmpCFe. When that is nonzero and at least one
                // selected branch has emp_uf other than 'CE', the selection is treated as the
                // mixed NFCe and CFe case named in the message.
                Util.VerificaEmpCFe(strEmpIN);
                if (Util._validaEmpCFe != 0)
                {
                    if (Convert.ToInt32(DBHelper.LerNome("empresa", "emp_uf not in ('CE') and emp_codigo in (" + strEmpIN + ")", "count(emp_codigo)", "N", "total")) > 0)
                    {
                        DialogResult Res = MessageBox.Show(this, "Não é permitido realizar a busca, relacionados à empresas emissoras de NFCe e CFe juntas. \n\nPressione Sim, para selecionar empresas apenas de NFCe. \nPressione Não, para selecionar empresas apenas de CFe.",
                                                    "CydeRo Painel", MessageBoxButtons.YesNo, MessageBoxIcon.Question);

                        // Yes keeps only NFCe branches and No keeps only CFe branches.
                        // RetornaaEmpNFCeCFe rewrites strEmpIN by reference before the checked
                        // list is reloaded from it.
                        if (Res == DialogResult.Yes)
                            Util.RetornaaEmpNFCeCFe(ref strEmpIN, true);
                        else
                            Util.RetornaaEmpNFCeCFe(ref strEmpIN, false);

                        CarregaListaFilial(strEmpIN);
                    }
                }
            }
            else
            {
                // A form opened with initial parameters reloads the branch list with just that
                // branch.
                if (_parametrosIniciais != null)
                    CarregaListaFilial(Convert.ToString(_parametrosIniciais.Filial));
            }

            clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...");

            pgFim = 0;

            // A blank or non-numeric page size is worked out from the grid height at 22 pixels per
            // row and written back. A 600-pixel grid with a 50-pixel header gives 550 / 22 = 25
            // rows.
            if (txtRegistros.Text.Trim() == "" || !Util.IsNumeric(txtRegistros.Text))
            {
                qtdLinhaMax = ((DtgMonitor.Height - DtgMonitor.ColumnHeadersHeight) / 22);
                txtRegistros.Text = qtdLinhaMax.ToString();
            }
            else
            {
                qtdLinhaMax = Convert.ToInt32(txtRegistros.Text);
            }

            // The page list and both position cursors are reset before the filter is rebuilt, so
            // pages from an earlier search never mix with the new ones.
            paginacao.Clear();
            PosAtual = 0;
            PosFim = qtdLinhaMax;
            // The page table below is built from dtPages as it stands after this call.
            fSQL = RetornaFiltroSQLPainel();
            this.Refresh();
            if (grdAtu.Visible)
                grdAtu.Refresh();

            clsGeralPainel.MensagemAguarde(this, "Aguarde, atualizando registros...");
            if (dtPages != null)
            {
                // Ceiling division: 53 rows at 25 per page gives 53 / 25 = 2, plus 1 for the
                // remainder 3, so 3 pages.
                qtdRegs = dtPages.Rows.Count;

                pgFim = qtdRegs / qtdLinhaMax;
                if (((qtdRegs % qtdLinhaMax) > 0))
                    pgFim += 1;

                // When all rows fit on one page, the end position is the last row index instead of
                // the page size.
                if (qtdRegs < qtdLinhaMax)
                    PosFim = qtdRegs - 1;

                // Each Paginacao gets a start index and an inclusive end index, and the running
                // end is clamped to qtdRegs - 1 once it passes the last row.
                for (int i = 1; i <= pgFim; i++)
                {
                    Paginacao pg = new Paginacao();
                    pg.idPage = i;
                    pg.PosIni = PosAtual;
                    PosAtual = PosFim + 1;
                    pg.PosFim = PosFim;
                    PosFim = pg.PosFim + qtdLinhaMax;
                    if (PosFim >= qtdRegs)
                    {
                        PosFim = qtdRegs - 1;
                        pg.PosFim = PosFim;
                    }

                    paginacao.Add(pg);
                }
                // PosAtual served as the running start index inside the loop and is put back to 0
                // afterwards.
                PosAtual = 0;
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }


            // This runs whether or not dtPages was present.
            ProcessarPagina();
        }

        /// <summary>
        /// Resets the monitor filters. The page size box goes back to 25 instead of blank, so the
        /// next search uses 25 rather than the height-based value.
        /// </summary>
        private void btnLimpar_Click(object sender, EventArgs e)
        {
            cboCaixa.Text = "";
            cboFilial.Text = "";
            txtChave.Text = "";
            txtNFCe.Text = "";
            txtNFCeF.Text = "";
            txtRV.Text = "";
            txtRegistros.Text = "25";
            txtCPFCNPJ.Text = "";
            txtcStat.Text = "";

            chkAllTp.Checked = false;
            for (int i = 0; i <= chkTipoArq.Items.Count - 1; i++)
            {
                chkTipoArq.SetItemChecked(i, false);
            }

            chkAllSt.Checked = false;
            for (int i = 0; i <= chkStatusArq.Items.Count - 1; i++)
            {
                chkStatusArq.SetItemChecked(i, false);
            }

            chkStatusCFe.Checked = false;
            for (int i = 0; i <= chkLogCFe.Items.Count - 1; i++)
            {
                chkLogCFe.SetItemChecked(i, false);
            }
        }
        /// <summary>
        /// Re-enables the btn button and the first item of the ctx menu if those fields are set.
        /// Any exception during close is ignored.
        /// </summary>
        private void FrmPainel_FormClosed(object sender, FormClosedEventArgs e)
        {
            try
            {
                if (btn != null)
                    btn.Enabled = true;

                if (ctx != null)
                {
                    ctx.Items[0].Enabled = true;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs before the grid context menu opens. It selects the row under the pointer, copies
        /// that row's cells into form fields and enables menu items according to the document model
        /// and the row status.
        /// </summary>
        private void ctxMenuDtg_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                if (DtgMonitor != null)
                {
                    try
                    {
                        // AccessibleObject.HitTest takes screen coordinates, which MousePosition
                        // supplies. When no row is under the pointer the call fails, and the menu
                        // is disabled and left unconfigured.
                        DtgMonitor.AccessibilityObject.HitTest(MousePosition.X, MousePosition.Y).Select(AccessibleSelection.TakeSelection);
                        ctxMenuDtg.Enabled = true;
                    }
                    catch
                    {
                        ctxMenuDtg.Enabled = false;
                        return;
                    }

                    // Each cell is converted as it is read. A null or non-numeric cell throws to
                    // the outer catch, which logs it and stops configuring the menu.
                    rowSelect = DtgMonitor.CurrentRow;
                    StrChaveNFe = DtgMonitor["chavefe", DtgMonitor.CurrentRow.Index].Value.ToString();
                    StrProtocoloNFCe = DtgMonitor["protocolo", DtgMonitor.CurrentRow.Index].Value.ToString();
                    nLojaNFCe = Convert.ToInt32(DtgMonitor["Filial", DtgMonitor.CurrentRow.Index].Value);
                    nCaixa = Convert.ToInt32(DtgMonitor["Caixa", DtgMonitor.CurrentRow.Index].Value);

                    ncStat = Convert.ToInt32(DtgMonitor["cstat", DtgMonitor.CurrentRow.Index].Value);
                    nStatus = Convert.ToInt32(DtgMonitor["status_arq", DtgMonitor.CurrentRow.Index].Value);
                    iTipoArq = Convert.ToInt32(DtgMonitor["Tipo_arq", DtgMonitor.CurrentRow.Index].Value);
                    iSerieNFCe = Convert.ToInt32(DtgMonitor["Serie", DtgMonitor.CurrentRow.Index].Value);
                    lNumNFCe = Convert.ToInt64(DtgMonitor["NumNFCe", DtgMonitor.CurrentRow.Index].Value);
                    lNRV = Convert.ToInt64(DtgMonitor["RV", DtgMonitor.CurrentRow.Index].Value);
                    idregistro = Convert.ToInt64(DtgMonitor["id", DtgMonitor.CurrentRow.Index].Value);
                    var Data = DtgMonitor["Data", DtgMonitor.CurrentRow.Index].Value.ToString();
                    strDataRec = Convert.ToDateTime(Data).ToString("dd/MM/yyyy");
                    // The cancel caption and the hidden "print original" item are reset on every
                    // opening so the settings from the previous row do not carry over.
                    ctxMenuDtg.Items[1].Text = "Cancelar NFCe";
                    ctxMenuDtg.Items[7].Visible = false;

                    // cancela is true only when nfeDevol equals 0. It decides whether the cancel
                    // item is enabled for cancelled and rejected rows.
                    bool cancela = Convert.ToInt32(DtgMonitor["nfeDevol", DtgMonitor.CurrentRow.Index].Value) == 0 && Convert.ToInt32(DtgMonitor["nfeDevol", DtgMonitor.CurrentRow.Index].Value) != -1;

                    codigoModelo = Convert.ToInt32(DtgMonitor["modelo", DtgMonitor.CurrentRow.Index].Value);

                    switch ((CodigoModelo)codigoModelo)
                    {
                        // For CFe rows only item 2 stays enabled, and items 0 to 6 are set
                        // explicitly.
                        case CodigoModelo.CFe:
                            ctxMenuDtg.Items[0].Enabled = false;
                            ctxMenuDtg.Items[1].Enabled = false; //DESABILITADO POIS O CANCELAMENTO DO CFE SERÁ POR EVENTOS
                            ctxMenuDtg.Items[2].Enabled = true;
                            ctxMenuDtg.Items[3].Enabled = false;
                            ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                            ctxMenuDtg.Items[5].Enabled = false; //Enviar XML por E-mail
                            ctxMenuDtg.Items[6].Enabled = false; //Impressão
                            ctxMenuDtg.Items[7].Visible = false; //Impressão Original
                            break;

                        default:
                            // For every other model the items follow the row status. Items 5 and 7
                            // are set in only some cases, so elsewhere they keep their state from
                            // an earlier opening, as do all items when the status has no case.
                            switch (nStatus)
                            {
                                case (int)Status.NFCeCancelada:
                                    // For a contingency cancellation file, the cancel item is
                                    // relabelled as cancellation by substitution. It is enabled
                                    // only when cancela is true.
                                    if (iTipoArq == (int)TipoArq.CancelamentoContingencia)
                                        ctxMenuDtg.Items[1].Text = "Cancelamento por Substituição";

                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = cancela;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false;
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = false; //Imprimir
                                    break;

                                case (int)Status.NFCeContigencia:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false; //Transmitir Contigência
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = false; //Imprimir
                                    break;

                                case (int)Status.NFCePendente:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = false;
                                    ctxMenuDtg.Items[3].Enabled = true; //Transmitir Contigência
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = false; //Imprimir
                                    break;

                                case (int)Status.NFCeNaoAutorizada:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false;
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = false; //Imprimir
                                    break;

                                case (int)Status.NFCeImpressa:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false;
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = true; //Imprimir
                                    ctxMenuDtg.Items[7].Enabled = true;
                                    ctxMenuDtg.Items[7].Visible = false; //Imprimir Original
                                    break;

                                case (int)Status.NFCeRegistrada:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false; //Transmitir Contigência
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = true; //Imprimir
                                    ctxMenuDtg.Items[7].Enabled = true;
                                    ctxMenuDtg.Items[7].Visible = false; //Imprimir Original
                                    break;

                                case (int)Status.NFCeRejeitada:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = cancela;
                                    ctxMenuDtg.Items[2].Enabled = false;
                                    ctxMenuDtg.Items[3].Enabled = false;
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[6].Enabled = true; //Imprimir
                                    break;

                                case (int)Status.NFCeSalva:
                                    ctxMenuDtg.Items[0].Enabled = true;
                                    ctxMenuDtg.Items[1].Enabled = false;
                                    ctxMenuDtg.Items[2].Enabled = true;
                                    ctxMenuDtg.Items[3].Enabled = false;
                                    ctxMenuDtg.Items[4].Enabled = false; //Excluir Correção CCE
                                    ctxMenuDtg.Items[5].Enabled = true; //Enviar XML por E-mail
                                    ctxMenuDtg.Items[6].Enabled = false; //Imprimir
                                    break;
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged with their stack trace, and the menu still opens with whatever
                // state had been set up to that point.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "ctxMenuDtg_Opening");
            }
        }
    }
}
