/*
 * Fills the status pie chart, filters keystrokes, and reprocesses or recreates the grid rows the
 * user ticks in DtgMonitor, then pages through the loaded result table. Work that can take long
 * runs through Task.Run, and the worker methods reach back to the UI with Invoke. Batch workers
 * advance the shared clsGeralPainel.FrmWait progress bar once per row and set
 * clsGeralPainel.FecharAguarde when they finish. Single-record recreation reads the form's
 * current-record fields (nLojaNFCe, nStatus, ncStat and the rest), which ThrRecriarXMLLote
 * overwrites row by row. Paging keeps its state in PosAtual, PosIni, paginacao and dtPages, and
 * each page is rebuilt from dtPages before AtualizaPainelNFCe redraws the grid.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

using EvneNex;
using EvneNex.Model;
using CydeRo.Model;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Counts the records in each status for the month of _dataInicio and shows one chart point
        /// per status. It returns true when the chart was filled and false after logging any
        /// exception. Filtro is placed right after "where", so it must be a non-empty SQL condition
        /// that uses the alias ws.
        /// </summary>
        private async Task<bool> WS_Charts_EmissaoStatus(string _dataInicio, string _dataFim, int Filial, string Filtro)
        {
            DataTable dt;
            try
            {
                // The table name comes only from the month and two-digit year of the start date.
                // For example, a start date in month 07 of a year ending in 24 reads
                // wsLinear0724_arqs.
                string NomeTabela = "wsLinear" + Convert.ToDateTime(_dataInicio).ToString("MMyy") + "_arqs";

                #region Consulta status

                // The CASE turns status codes into labels, and 3, 6 and 7 all share "Pendente". A
                // code with no branch gets a null label, which shows as an empty string in the
                // legend text.
                string csql = "select ws.status_arq, count(ws.status_arq) as total_status, ";
                csql += "case ";
                csql += "when ws.status_arq = 1 then 'Normal' ";
                csql += "when ws.status_arq = 2 then 'Cancelado' ";
                csql += "when ws.status_arq = 3 then 'Pendente' ";
                csql += "when ws.status_arq = 6 then 'Pendente' ";
                csql += "when ws.status_arq = 7 then 'Pendente' ";
                csql += "when ws.status_arq = 4 then 'Inutilizado' ";
                csql += "when ws.status_arq = 5 then 'Rejeitado' ";
                csql += "when ws.status_arq = 9 then 'Conting.' ";
                csql += "when ws.status_arq = 10 then 'Denegado' ";
                csql += "end as wsstatus ";
                csql = csql + "from " + NomeTabela + " ws ";
                csql = csql + "where " + Filtro;

                csql += " group by ws.status_arq; ";

                // One result row per distinct status_arq, thanks to the GROUP BY added above.
                dt = BaseModel.ExecutaQueryDT(csql);

                // Old points are cleared on the UI thread before new ones are added, so repeated
                // calls do not pile up slices.
                Invoke(new MethodInvoker(() => grafWSStatus.Series[0].Points.Clear()));

                foreach (DataRow rs in dt.Rows)
                {
                    System.Windows.Forms.DataVisualization.Charting.DataPoint dp = new System.Windows.Forms.DataVisualization.Charting.DataPoint();
                    dp.YValues = new double[] { Convert.ToDouble(rs["total_status"]) };
                    // The legend shows the label with its count, for example "Cancelado (12)". The
                    // tooltip shows only the label.
                    dp.LegendText = rs["wsstatus"].ToString() + " (" + rs["total_status"].ToString() + ")";
                    dp.IsVisibleInLegend = true;
                    dp.ToolTip = rs["wsstatus"].ToString();
                    dp.IsValueShownAsLabel = false;
                    // Colour is chosen from the WSStatus enum values. A status that matches no
                    // case keeps the chart's default palette colour.
                    switch (Convert.ToInt32(rs["status_arq"]))
                    {
                        case (int)WSStatus.Autorizacao:
                            dp.Color = Color.LightGreen;
                            break;

                        case (int)WSStatus.Pendente:
                        case (int)WSStatus.CancelamentoPendente:
                        case (int)WSStatus.InutilizacaoPendente:
                            dp.Color = Color.Purple;
                            break;

                        case (int)WSStatus.Cancelamento:
                            dp.Color = Color.Red;
                            break;

                        case (int)WSStatus.Inutilizacao:
                            dp.Color = Color.Gainsboro;
                            break;

                        case (int)WSStatus.Rejeicao:
                            dp.Color = Color.LightSalmon;
                            break;

                        case (int)WSStatus.Contingencia:
                            dp.Color = Color.LightSkyBlue;
                            break;
                    }

                    // Each point is added and bound in its own Invoke, so the chart redraws once
                    // per status row.
                    Invoke(new MethodInvoker(() =>
                    {
                        grafWSStatus.Series[0].Points.Add(dp);
                        grafWSStatus.DataBind();
                    }));
                }
                #endregion Consulta status

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "WS_Charts_EmissaoStatus", false, false, false, false);
                return false;
            }
        }

        /// <summary>
        /// Whenever the tab control switches to its second page, the first branch entry in the
        /// active-cashier combo is selected again.
        /// </summary>
        private void tabControl1_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (tabGerente.SelectedIndex == 1)
                cboFilialCaixaAtivos.SelectedIndex = 0;
        }

        /// <summary>
        /// Allows only digits, the dot and control keys such as Backspace. Any other key is
        /// swallowed by marking it handled. The handlers below apply the same rule to their own
        /// boxes.
        /// </summary>
        private void txtRV_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtcStat_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtNFCe_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtCPFCNPJ_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtRegistros_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtChave_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Shows or hides the CFe status column. The CFe log checkbox can only be used while that
        /// column is visible.
        /// </summary>
        private void chkStatusCFe_CheckedChanged(object sender, EventArgs e)
        {
            DtgMonitor.Columns["StatusCFe"].Visible = chkStatusCFe.Checked;
            chkLogCFe.Enabled = chkStatusCFe.Checked;
        }

        /// <summary>
        /// Collects the ticked rows that are not in a closed fiscal period and sends them to XML
        /// reprocessing. Rows in a closed period are unticked, so the later per-row loop skips
        /// them, and one notice is shown for all of them.
        /// </summary>
        private async void reprocessamentoXMLToolStripMenuItem_Click(object sender, EventArgs e)
        {
            List<DataGridViewRow> Rows = new List<DataGridViewRow>();
            bool msg = false;
            foreach (DataGridViewRow row in DtgMonitor.Rows)
            {
                if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                {
                    var empresa = Convert.ToInt32(row.Cells["Filial"].Value);
                    var data = Convert.ToDateTime(row.Cells["Data"].Value);
                    if (Util.PossuiFechamentoFiscal(empresa, data))
                    {
                        row.Cells["Selecionados"].Value = false;
                        msg = true;
                    }
                    else
                        Rows.Add(row);
                }
            }
            if (msg)
                MessageBox.Show("Período com registros com Fechamento Fiscal." +
                                    "\n Para que todos os registros possam ser executados, é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);

            // ReprocessarArquivo_NFCe is not awaited, so this handler returns at once when there
            // is nothing to process.
            if (Rows.Count > 0)
                ReprocessarArquivo_NFCe(Rows, FrmPainel.TipoArquivoRecriar.XML);
        }

        /// <summary>
        /// Runs over every row passed in, but only rows still ticked are rebuilt as a WSRow and
        /// reprocessed as XML or RV. Messages from the failed rows are gathered in rvGeral and
        /// shown together at the end. It returns true once the loop finishes, even if some rows
        /// failed. It returns false only when an exception escapes, and in both cases it sets
        /// FecharAguarde so the wait window can close.
        /// </summary>
        private bool TrReprocessarArquivo(dynamic dtgRows, FrmPainel.TipoArquivoRecriar tipoArquivoReprocessar)
        {
            try
            {
                string strRetorno = "";
                string rvGeral = "";
                int loja;
                DateTime dataRefenrencia;
                int caixa;
                string flagExecutaVSync = clsGeralBM.RetornaDiretorioBase() + @"\Temp";
                long rvnfce = 0;
                // dtgRows is dynamic, so each item is cast to DataGridViewRow at run time.
                foreach (DataGridViewRow row in dtgRows)
                {
                    // The progress bar advances for every row, ticked or not. If the increment
                    // would pass Maximum, the ProgressBar throws and the catch pins the value at
                    // Maximum.
                    Invoke(new MethodInvoker(() =>
                    {
                        try
                        {
                            clsGeralPainel.FrmWait.PgrWait.Value += 1;
                            clsGeralPainel.FrmWait.AtualizarContador();
                        }
                        catch (Exception ex)
                        {
                            clsGeralPainel.FrmWait.PgrWait.Value = clsGeralPainel.FrmWait.PgrWait.Maximum;
                        }
                    }));

                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        loja = Convert.ToInt32(row.Cells["Filial"].Value);
                        // RV is read twice. Here it is parsed from its text form, and below it is
                        // converted directly into lNRV.
                        rvnfce = Convert.ToInt32(row.Cells["RV"].Value.ToString());
                        dataRefenrencia = Convert.ToDateTime(row.Cells["data"].Value);
                        caixa = Convert.ToInt32(row.Cells["caixa"].Value);
                        WSRow wSRow = new WSRow();
                        wSRow.strDataRec = row.Cells["Data"].Value.ToString();
                        wSRow.StrChaveNFe = row.Cells["chavefe"].Value.ToString();
                        wSRow.nCaixa = Convert.ToInt32(row.Cells["Caixa"].Value);
                        wSRow.nStatus = Convert.ToInt32(row.Cells["status_arq"].Value);
                        wSRow.iTipoArq = Convert.ToInt32(row.Cells["tipo_arq"].Value);
                        wSRow.StrProtocoloNFCe = row.Cells["protocolo"].Value.ToString();
                        wSRow.nLojaNFCe = Convert.ToInt32(row.Cells["Filial"].Value);
                        wSRow.iSerieNFCe = Convert.ToInt32(row.Cells["Serie"].Value);
                        wSRow.lNumNFCe = Convert.ToInt32(row.Cells["NumNFCe"].Value);
                        wSRow.lNRV = Convert.ToInt32(row.Cells["RV"].Value);
                        wSRow.n_cStat = Convert.ToString(row.Cells["cstat"].Value);
                        wSRow.Status_arq = Convert.ToInt32(row.Cells["status_arq"].Value);
                        wSRow.StrProtocoloNFCeAut = row.Cells["protocoloaut"].Value.ToString();
                        wSRow.idregistro = Convert.ToDouble(row.Cells["id"].Value);
                        wSRow.modelo = Convert.ToInt32(row.Cells["modelo"].Value);
                        // Only the XML path checks the fiscal closing again and checks the
                        // rejection code. A row that fails either check adds its NFCe number and a
                        // reason to the summary and is skipped. The RV path has no such checks.
                        if (tipoArquivoReprocessar == FrmPainel.TipoArquivoRecriar.XML)
                        {
                            if (Util.PossuiFechamentoFiscal(wSRow.nLojaNFCe, Convert.ToDateTime(wSRow.strDataRec)))
                            {
                                rvGeral += $"\n{wSRow.lNumNFCe.ToString()} - Período com Fechamento Fiscal (Necessário Reabrir o Mês no DorvaTro)";
                                continue;
                            }
                            if (clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(Convert.ToInt32(wSRow.n_cStat)))
                            {
                                rvGeral += $"\n{wSRow.lNumNFCe.ToString()} - Código de Rejeição {wSRow.n_cStat} não permite processamento";
                                continue;
                            }
                            clsGeralPainel.WsReprocessarXML(wSRow, ref strRetorno);
                        }
                        else if (tipoArquivoReprocessar == FrmPainel.TipoArquivoRecriar.RV)
                        {
                            clsGeralPainel.WsReprocessarRV(wSRow, ref strRetorno);
                        }
                        // Every processed row adds a fixed 500 ms pause on the calling thread, so
                        // 20 rows cost at least 10 seconds.
                        Thread.Sleep(500);
                        // strRetorno is passed by ref and is not cleared between rows. Whatever
                        // text it holds after this row's call is added under this row's number.
                        if (strRetorno != "")
                            rvGeral += $"\n{wSRow.lNumNFCe.ToString()} - " + strRetorno;
                    }
                }
                if (!string.IsNullOrEmpty(rvGeral.Trim()))
                    MessageBox.Show("Não foi possível reprocessar os registros abaixo:" + rvGeral, "Reprocessamento XML", MessageBoxButtons.OK, MessageBoxIcon.Information);
                clsGeralPainel.FecharAguarde = true;
                return true;
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "TrReprocessarXML", false, false, false, false);
                return false;
            }
        }

        /// <summary>
        /// Recreates the single record held in the form's current-record fields, but only if the
        /// SEFAZ check for its branch passes. The refresh timer is turned off while the work runs
        /// and is turned back on both after success and in the catch, so a refresh cannot overlap
        /// the work.
        /// </summary>
        private async void processarCont_Click(object sender, EventArgs e)
        {
            try
            {
                if (clsGeralPainel.ValidaSefazMensagem(nLojaNFCe))
                {
                    string strPath = "";
                    string RetMensagem = "";

                    clsRecriar clsRecriarXML = new clsRecriar();

                    // The folder is the pending or the contingency base path with a three-digit
                    // branch suffix. For example, branch 7 gives "\LJ007".
                    if (iTipoArq == (int)EvneNex.Enum.ClasseEnum.TipoArq.Pendente)
                    {
                        strPath = Util.GetPathPastaPEND() + @"\LJ" + nLojaNFCe.ToString("000");
                    }
                    else
                    {
                        strPath = Util.GetPathPastaCONT() + @"\LJ" + nLojaNFCe.ToString("000");
                    }

                    clsGeralPainel.MensagemAguarde(this, "Aguarde, processando registro...", 1);
                    tTimer.Enabled = false;
                    bool ret = await Task.Run(() => ThrRecriarXMLContingencia());

                    // The panel is reloaded from dtPages only when the current screen filters
                    // produce a non-empty SQL condition.
                    string csql = RetornaFiltroSQLPainel();
                    if (csql.Trim() != "")
                    {
                        bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                    }
                    clsGeralPainel.FecharAguarde = true;
                    tTimer.Enabled = true;
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "processarCont_Click", false, true, false, false);
            }
        }

        /// <summary>
        /// Runs on a pool thread and works only from the form's current-record fields. It stops and
        /// shows a message when the rejection code forbids processing or the period is fiscally
        /// closed. It recreates the XML only for Contingencia or Rejeicao status. Any other status
        /// returns true without doing anything.
        /// </summary>
        private bool ThrRecriarXMLContingencia()
        {
            try
            {
                string strRetorno = "";
                string strMensagemRetorno = "";
                if (clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(this.ncStat))
                {
                    MessageBox.Show("Código de Rejeição " + ncStat.ToString() + " não permite processamento. Não será possível prosseguir.");
                    return false;
                }

                if (Util.PossuiFechamentoFiscal(nLojaNFCe, Convert.ToDateTime(strDataRec)))
                {
                    MessageBox.Show("Período com Fechamento Fiscal." +
                                    "\nPara que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }
                if (nStatus == (int)WSStatus.Contingencia || nStatus == (int)WSStatus.Rejeicao)
                {
                    clsGeralPainel.WsRecriarXML(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, iTipoArq, ref strRetorno, lNRV, strDataRec, "", idregistro);
                    if (strRetorno != "")
                        strMensagemRetorno = strMensagemRetorno + "\n" + strRetorno;
                }
                if (strMensagemRetorno.Trim() != "")
                    MessageBox.Show($"Retorno: {strMensagemRetorno}", "Processar/Recriar Contingência NFCe", MessageBoxButtons.OK);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Builds WSRow items from the ticked non-CFe rows whose period is open and passes them to
        /// ProcessarContingência_NFCe. Rows in a closed period are unticked. The first grid row
        /// decides the branch used for the SEFAZ check. On an empty grid that index throws, and the
        /// catch logs the error and sets FecharAguarde.
        /// </summary>
        private void ProcessarContingencias()
        {
            List<WSRow> Rows = new List<WSRow>();
            bool msgFechamento = false;
            try
            {
                if (!clsGeralPainel.ValidaSefazMensagem(Convert.ToInt32(DtgMonitor.Rows[0].Cells["Filial"].Value)))
                    return;

                foreach (DataGridViewRow dtgrow in DtgMonitor.Rows)
                {
                    if (Convert.ToBoolean(dtgrow.Cells["selecionados"].Value) && Convert.ToInt32(dtgrow.Cells["modelo"].Value) != (int)CodigoModelo.CFe)
                    {
                        int loja = Convert.ToInt32(dtgrow.Cells["Filial"].Value);
                        DateTime dataRefenrencia = Convert.ToDateTime(dtgrow.Cells["Data"].Value);
                        if (Util.PossuiFechamentoFiscal(loja, dataRefenrencia))
                        {
                            dtgrow.Cells["Selecionados"].Value = false;
                            msgFechamento = true;
                        }
                        else
                        {
                            WSRow Row = new WSRow();
                            Row.strDataRec = dtgrow.Cells["Data"].Value.ToString();
                            Row.StrChaveNFe = dtgrow.Cells["chavefe"].Value.ToString();
                            Row.nCaixa = Convert.ToInt32(dtgrow.Cells["Caixa"].Value);
                            Row.nStatus = Convert.ToInt32(dtgrow.Cells["status_arq"].Value);
                            Row.StrProtocoloNFCe = dtgrow.Cells["protocolo"].Value.ToString();
                            Row.nLojaNFCe = Convert.ToInt32(dtgrow.Cells["Filial"].Value);
                            Row.iSerieNFCe = Convert.ToInt32(dtgrow.Cells["Serie"].Value);
                            Row.lNumNFCe = Convert.ToInt32(dtgrow.Cells["NumNFCe"].Value);
                            Row.lNRV = Convert.ToInt32(dtgrow.Cells["RV"].Value);
                            Row.n_cStat = Convert.ToString(dtgrow.Cells["cstat"].Value);
                            Row.Status_arq = Convert.ToInt32(dtgrow.Cells["status_arq"].Value);
                            Row.iTipoArq = Convert.ToInt32(dtgrow.Cells["tipo_arq"].Value);
                            Row.idregistro = Convert.ToDouble(dtgrow.Cells["id"].Value);
                            Rows.Add(Row);
                        }
                    }
                }
                // The closed-period notice can appear either way. The "nothing selected" message
                // appears only when no row qualified and no row was removed for a closed period.
                if (Rows.Count > 0)
                {
                    if (msgFechamento)
                        MessageBox.Show("Período com registros com Fechamento Fiscal." +
                                        "\nPara que todos os registros possam ser executados, é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    ProcessarContingência_NFCe(Rows);
                }
                else
                {
                    if (msgFechamento)
                        MessageBox.Show("Período com registros com Fechamento Fiscal." +
                                        "\nPara que todos os registros possam ser executados, é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    else
                        MessageBox.Show(this, "Não foi selecionado nenhum registro no GRID, verifique.", "Copiar arquivos XML NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "processarContingênciasNFCeToolStripMenuItem_Click", false, true, false, false);
            }
        }

        private async void processarContingênciasNFCeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            ProcessarContingencias();
        }

        /// <summary>
        /// Recreates each WSRow in turn with RecriarXML_Manual. Before each call it copies the row
        /// into the form's current-record fields, so once the loop ends those fields describe the
        /// last row processed. Per-row failure text is gathered and shown once at the end.
        /// </summary>
        private bool ThrRecriarXMLLote(dynamic dtgRows)
        {
            string strRetorno = "";
            String strMensagemRetorno = "";
            string strMensagemValidacao = "";
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                foreach (WSRow row in dtgRows)
                {
                    Invoke(new MethodInvoker(() =>
                    {
                        try
                        {
                            clsGeralPainel.FrmWait.PgrWait.Value += 1;
                            clsGeralPainel.FrmWait.AtualizarContador();
                        }
                        catch (Exception ex)
                        {
                            clsGeralPainel.FrmWait.PgrWait.Value = clsGeralPainel.FrmWait.PgrWait.Maximum;
                        }
                    }));

                    strRetorno = "";
                    strDataRec = row.strDataRec;
                    StrChaveNFe = row.StrChaveNFe;
                    nCaixa = Convert.ToInt32(row.nCaixa);
                    nStatus = Convert.ToInt32(row.nStatus);
                    iTipoArq = Convert.ToInt32(row.iTipoArq);
                    StrProtocoloNFCe = row.StrProtocoloNFCe;
                    nLojaNFCe = Convert.ToInt32(row.nLojaNFCe);
                    iSerieNFCe = Convert.ToInt32(row.iSerieNFCe);
                    lNumNFCe = Convert.ToInt32(row.lNumNFCe);
                    lNRV = Convert.ToInt32(row.lNRV);
                    // idregistro is kept as a double in WSRow but converted to Int64 here.
                    idregistro = Convert.ToInt64(row.idregistro);
                    ncStat = Convert.ToInt32(row.n_cStat);
                    codigoModelo = Convert.ToInt32(row.modelo);

                    if (clsGeralPainel.RecriarXML_Manual(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, iTipoArq, lNRV, strDataRec, nStatus, ncStat, idregistro, ref strRetorno))
                    {
                        if (strRetorno != "")
                        {
                            // A return that contains this text ends the whole batch with false.
                            // Rows not yet handled are left alone, and the SEFAZ status button
                            // gets a yellow-bordered grey look.
                            if (strRetorno.Contains("Encerrar SEFAZ sem comunicação"))
                            {
                                btnStatusSefazMonitoramento.FlatStyle = FlatStyle.Flat;
                                btnStatusSefazMonitoramento.BackColor = Color.LightGray;
                                btnStatusSefazMonitoramento.FlatAppearance.BorderSize = 2;
                                btnStatusSefazMonitoramento.FlatAppearance.BorderColor = Color.Yellow;

                                strMensagemValidacao = "Processamento encerrado devido à falta de comunicação com a SEFAZ.\nAguarde a normalização.\nClique no botão status sefaz para consultar.";

                                MessageBox.Show(strMensagemValidacao, "Sefaz fora de operação", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                return false;
                            }

                            strMensagemRetorno = strMensagemRetorno + "\n" + lNumNFCe.ToString() + " - " + strRetorno;
                        }
                    }
                    else
                    {
                        // When RecriarXML_Manual itself returns false, its text is shown right
                        // away and the loop carries on with the next row.
                        MessageBox.Show(strRetorno);
                    }
                }

                if (strMensagemRetorno.Trim() != "")
                    MessageBox.Show("Não foi possível recriar os registros abaixo:" + strMensagemRetorno, "Processar/Recriar Contingência NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Ticks or unticks every file-type entry to match the "all" box. The status handler below
        /// does the same for the status list.
        /// </summary>
        private void chkAllTp_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= (chkTipoArq.Items.Count - 1); i++)
            {
                chkTipoArq.SetItemChecked(i, chkAllTp.Checked);
            }
        }

        private void chkAllSt_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= (chkStatusArq.Items.Count - 1); i++)
            {
                chkStatusArq.SetItemChecked(i, chkAllSt.Checked);
            }
        }

        /// <summary>
        /// Flips the "selecionados" tick of the current row when the current cell is in the first
        /// column. The grid's current cell is used, not the point that was clicked.
        /// </summary>
        private void DtgMonitor_MouseClick(object sender, MouseEventArgs e)
        {
            if (DtgMonitor.CurrentCell != null)
            {
                if (DtgMonitor.CurrentCell.ColumnIndex == 0)
                {
                    if (Convert.ToBoolean(DtgMonitor.Rows[DtgMonitor.CurrentRow.Index].Cells["selecionados"].Value))
                        DtgMonitor.Rows[DtgMonitor.CurrentRow.Index].Cells["selecionados"].Value = false;
                    else
                        DtgMonitor.Rows[DtgMonitor.CurrentRow.Index].Cells["selecionados"].Value = true;
                }
            }
        }

        private void FrmPainel_ResizeEnd(object sender, EventArgs e)
        {
            try
            {
                // Page size is the grid's client height without the header, divided by a fixed
                // 22-pixel row, using integer division. For example, 500 high with a 40-pixel
                // header gives 460/22 = 20 rows. A result of zero or less leaves txtRegistros
                // unchanged.
                qtdLinhaMax = (DtgMonitor.Height - DtgMonitor.ColumnHeadersHeight) / 22;
                if (qtdLinhaMax > 0)
                    txtRegistros.Text = qtdLinhaMax.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void FrmPainel_ClientSizeChanged(object sender, EventArgs e)
        {
            try
            {
                // When initial parameters give a record count, qtdLinhaMax is not recalculated
                // here and only its current value is written back.
                if (_parametrosIniciais == null || _parametrosIniciais.numRegistros == 0)
                    qtdLinhaMax = (DtgMonitor.Height - DtgMonitor.ColumnHeadersHeight) / 22;
                if (qtdLinhaMax > 0)
                    txtRegistros.Text = qtdLinhaMax.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Moves forward one page. If the move would pass the last page, the step is undone and
        /// nothing is loaded. When dtPages is null, it only releases the wait window.
        /// </summary>
        private void btnProximo_Click(object sender, EventArgs e)
        {
            bool ret = false;
            if (dtPages != null)
            {
                PosAtual += 1;
                if (PosAtual > paginacao.Count - 1)
                {
                    PosAtual -= 1;
                    return;
                }
                // ProcessarPagina is async void, so it returns at its first await and
                // FecharAguarde is set before the page has finished loading.
                ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Moves back one page. If the move would go below page 0, the step is undone.
        /// </summary>
        private void btnVoltar_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                PosAtual -= 1;
                if (PosAtual < 0)
                {
                    PosAtual += 1;
                    return;
                }
                ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Copies the rows of the current page from dtPages into a table with the same columns and
        /// redraws the grid from it on a pool thread. When paginacao is empty, the whole of dtPages
        /// is shown instead. Errors are only logged.
        /// </summary>
        private async void ProcessarPagina()
        {
            try
            {
                bool ret = false;
                // The label is one-based. For example, PosAtual 0 with 5 pages shows "1/5".
                lblPages.Text = (PosAtual + 1).ToString() + "/" + paginacao.Count.ToString();
                if (paginacao.Count > 0)
                {
                    DataTable dtPage = dtPages.Clone();
                    PosIni = paginacao[PosAtual].PosIni;
                    // PosIni is a form field and is advanced in place, so after the loop it sits
                    // at PosFim + 1. Both ends are included: PosIni 20 to PosFim 39 copies 20
                    // rows.
                    for (; PosIni <= (paginacao[PosAtual].PosFim); PosIni++)
                    {
                        var dr = dtPage.NewRow();
                        var sourceRow = dtPages.Rows[PosIni];
                        dr.ItemArray = sourceRow.ItemArray;
                        dtPage.Rows.Add(dr);
                    }
                    ret = await Task.Run(() => AtualizaPainelNFCe(dtPage));
                }
                else
                {
                    ret = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                }
                // A reprocess request from the initial parameters runs once, after the first page
                // that has rows. Search type 3 opens pending processing, and types 5 or 9 start
                // XML reprocessing. The flag then stays cleared, and if the grid is empty it stays
                // set until a later page load.
                if (_parametrosIniciais != null && _parametrosIniciais.Reprocessar && DtgMonitor.Rows.Count > 0)
                {
                    switch (_parametrosIniciais.TipoPesquisa)
                    {
                        case 3:
                            mnuPendentes_Click(this, EventArgs.Empty);
                            break;
                        case 5:
                        case 9:
                            reprocessamentoXMLToolStripMenuItem_Click(this, EventArgs.Empty);
                            break;
                    }
                    _parametrosIniciais.Reprocessar = false;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao processar paginação", "", "", false, false, false, false);
            }
        }

        private void btnFirst_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                PosAtual = 0;
                ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Jumps to the last page. With no pages, PosAtual becomes -1, and ProcessarPagina then
        /// shows "0/0" with the whole dtPages.
        /// </summary>
        private void btnLast_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                PosAtual = paginacao.Count - 1;
                ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        private void tbGraphs_Click(object sender, EventArgs e)
        {

        }
    }
}
