/*
 * Event handlers and helpers for the monitoring panel form, all working on shared form fields and
 * the grid DtgMonitor. Checked grid rows are packed into WSRow objects and passed to the XML
 * export, and a worker routine walks such a list to rebuild each file while advancing the
 * wait-form progress bar. A checkbox switches the form between live monitoring and a date-range
 * mode with selection tools, and a timer tick repaints the service indicators and, every fourth
 * tick, polls background jobs. Buttons test the WSLinear service, query SEFAZ status for a store,
 * or open the log folder or service address. The chart loaders query a monthly table named from
 * the start date and push points to the charts through Invoke.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using CydeRo.Model;
using CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor;
using EvneNex;
using EvneNex.Model;
using EvneNex.DB;
using GalnoNor.Services;
using GalnoNor.Models;
using System.Threading;
using System.Data;
using System.Threading.Tasks;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Collects every row whose "Selecionados" cell converts to true into a WSRow list and
        /// sends the list to ExportarXML_NFCe. A null checkbox value converts to false, so that row
        /// is skipped.
        /// </summary>
        private void recriarXMLToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // Built before the try so that the export call after the loop gets the full set of
            // selected rows.
            List<WSRow> ws = new List<WSRow>();
            try
            {
                // The wait message opens before the loop. Both the normal path and the catch set
                // FecharAguarde, so the message closes either way.
                clsGeralPainel.MensagemAguarde(this, "Coletando informações...", 0);
                foreach (DataGridViewRow row in DtgMonitor.Rows)
                {
                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        // id, chavefe, loja, numero, serie, rv, tipo_arq, status_arq, protocolo, cstat
                        WSRow _wsrow = new WSRow();
                        // Cells read with Value.ToString() throw on a null value. The catch then
                        // logs the error, nothing is exported, and rows already collected are
                        // dropped.
                        _wsrow.strDataRec = row.Cells["Data"].Value.ToString();                     // wsr.data
                        _wsrow.StrChaveNFe = row.Cells["chavefe"].Value.ToString();                 // wsr.chavefe
                        _wsrow.nCaixa = Convert.ToInt32(row.Cells["Caixa"].Value);                  // wsr.caixa
                        _wsrow.nStatus = Convert.ToInt32(row.Cells["status_arq"].Value);            // wsr.status_arq
                        _wsrow.iTipoArq = Convert.ToInt32(row.Cells["tipo_arq"].Value);             // wsr.tipo_arq
                        _wsrow.StrProtocoloNFCe = row.Cells["protocolo"].Value.ToString();          // wsr.protocolo
                        _wsrow.nLojaNFCe = Convert.ToInt32(row.Cells["Filial"].Value);              // wsr.loja
                        _wsrow.iSerieNFCe = Convert.ToInt32(row.Cells["Serie"].Value);              // wsr.serie
                        _wsrow.lNumNFCe = Convert.ToInt32(row.Cells["NumNFCe"].Value);              // wsr.numero
                        _wsrow.lNRV = Convert.ToInt32(row.Cells["RV"].Value);                       // wsr.rv
                        _wsrow.n_cStat = Convert.ToString(row.Cells["cstat"].Value);                // wsr.cstat
                        // status_arq is copied into both nStatus and Status_arq, so either field
                        // gives the same value to later code.
                        _wsrow.Status_arq = Convert.ToInt32(row.Cells["status_arq"].Value);
                        _wsrow.StrProtocoloNFCeAut = row.Cells["protocoloaut"].Value.ToString();    // wsr.protocoloaut
                        _wsrow.idregistro = Convert.ToDouble(row.Cells["id"].Value);                // wsr.id
                        _wsrow.modelo = Convert.ToInt32(row.Cells["modelo"].Value);                 // wsr.modelo
                        ws.Add(_wsrow);
                    }
                }
                // The wait message is closed before the export starts, so ExportarXML_NFCe runs
                // with no wait message from this handler.
                clsGeralPainel.FecharAguarde = true;
                // When no row was checked, nothing is exported and nothing is shown to the user.
                if (ws.Count != 0)
                    ExportarXML_NFCe(ws, true);
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "recriarXMLToolStripMenuItem_Click", false, true);
            }
        }

        /// <summary>
        /// Rebuilds the files for each WSRow in dtgRows, one at a time. For each row it copies the
        /// values into the form's shared fields, sets the caixa extension, refreshes the cached
        /// Empresa when the store changes, and calls ExportaXMLCaminho. Rows that fail are
        /// collected in dtgRowsInvalidas. Any exception stops the loop and returns false, and files
        /// already exported for earlier rows stay in place.
        /// </summary>
        private bool ThRecriarArquivosNFCe(object dtgRows, ref List<WSRow> dtgRowsInvalidas)
        {
            try
            {
                // strPath is a form field. It is taken from the folder dialog only when it is
                // still empty, so a path set earlier is reused.
                if (strPath == "")  // Indica que a seleção de pasta para buscar o XML não foi executado dentro da mesma Thread, neste caso executa dentro desta thread
                    strPath = this.opDir.SelectedPath;

                string nStatusRetorno = "";
                Cursor.Current = Cursors.WaitCursor;
                // dtgRows is enumerated dynamically, and each item is cast to WSRow. An item of
                // any other type throws, and the method returns false.
                foreach (var item in (dynamic)dtgRows)
                {
                    WSRow row = (WSRow)item;
                    // Progress updates are marshalled to the UI thread through Invoke, because
                    // this method is built to run off it.
                    this.Invoke((MethodInvoker)delegate {
                        // running on the UI thread
                        try
                        {
                            clsGeralPainel.FrmWait.PgrWait.Value++;
                            clsGeralPainel.FrmWait.AtualizarContador();
                        }
                        catch (Exception)
                        {
                            // Raising a ProgressBar Value above Maximum throws
                            // ArgumentOutOfRangeException. When the increment fails, the bar is
                            // pinned at its maximum.
                            clsGeralPainel.FrmWait.PgrWait.Value = clsGeralPainel.FrmWait.PgrWait.Maximum;
                        }
                    });
                    // These assignments overwrite form-level fields for each row, so code reading
                    // those fields sees the row currently being exported. Running two of these
                    // loops at once would mix their values.
                    strDataRec = row.strDataRec;
                    StrChaveNFe = row.StrChaveNFe;
                    nCaixa = Convert.ToInt32(row.nCaixa);
                    nStatus = Convert.ToInt32(row.nStatus);
                    StrProtocoloNFCe = row.StrProtocoloNFCe;
                    nLojaNFCe = Convert.ToInt32(row.nLojaNFCe);
                    iSerieNFCe = Convert.ToInt32(row.iSerieNFCe);
                    lNumNFCe = Convert.ToInt64(row.lNumNFCe);
                    lNRV = Convert.ToInt64(row.lNRV);
                    nStatusRetorno = Convert.ToString(row.n_cStat);
                    StrProtocoloNFCeAut = row.StrProtocoloNFCeAut;
                    iTipoArq = Convert.ToInt32(row.iTipoArq);
                    idregistro = Convert.ToInt64(row.idregistro);
                    codigoModelo = Convert.ToInt32(row.modelo);

                    #region Tratamento para nome de arquivo que inclui Sigla do Caixa (somente se cliente utilizar NFCe sem Sincronismo de numeração)
                    // With InserirExtensaoCaixa set, caixa 7 formats as "000" and gives the
                    // extension ".007". Otherwise the extension is empty.
                    if (InserirExtensaoCaixa)  // Acrescenta no final do Arquivo XML exportado, a extensão .nnn, para identificar qual é o caixa
                        ExtensaoCaixa = "." + nCaixa.ToString("000");    // Gera a Extensão de Caixa 
                    else
                        ExtensaoCaixa = "";     // Retira as extensão .nnn no final do arquivo, pois a sequência das mesmas é utilizada em todos os caixas da loja
                    #endregion

                    // The Empresa lookup is cached. It is looked up again only when empresa is
                    // null or its Emp_Codigo differs from the row's store, so consecutive rows of
                    // the same store hit the database once.
                    if (this.empresa != null)
                    {
                        if (Convert.ToInt32(empresa.Emp_Codigo) != this.nLojaNFCe)
                            this.empresa = Empresa.LocalizarPorCodigo(this.nLojaNFCe); // Localiza o cadastro da filial caso haja mudança da filial no sistema
                    }
                    else {
                        this.empresa = Empresa.LocalizarPorCodigo(this.nLojaNFCe);
                    }

                    // StrPathFile and dtgRowsInvalidas are passed by ref, so the export can update
                    // the last file path and append rows it could not rebuild.
                    clsGeralPainel.ExportaXMLCaminho(row, strPath, this.InserirExtensaoCaixa, ref dtgRowsInvalidas, ref StrPathFile, this.apenasXMLCancelado );

                }
                // Returns true only when every row was processed without an exception escaping
                // ExportaXMLCaminho.
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Toggles between two modes. Unchecked means live monitoring: auto-refresh and scrolling
        /// are on, both dates are reset to now, and the selection tools are hidden. Checked means
        /// period mode: the range and pager are enabled, the selection column and menu are shown,
        /// and auto-refresh is off.
        /// </summary>
        private async void chkPeriodo_CheckedChanged(object sender, EventArgs e)
        {
            if (!chkPeriodo.Checked)
            {
                // Oculta o Painel de Seleção e Funções do Monitoramento
                this.DtgMonitor.Columns[0].Visible = false; // Coluna de Seleção
                this.tsMenu.Visible = false;
                this.chkSelAll.Checked = false;
                this.chkSelAll.Enabled = false;

                chkAtuAuto.Enabled = true;
                chkRolagem.Enabled = true;
                // Checking chkAtuAuto here is what makes the following test true, so the panel
                // refresh runs each time live mode is entered.
                chkAtuAuto.Checked = true;
                chkRolagem.Checked = true;
                cboDataFim.Enabled = false;
                grpNavigator.Enabled = false;
                btnPesquisar.Enabled = false;
                cboData.Value = DateTime.Now;
                cboDataFim.Value = DateTime.Now;
                if (chkAtuAuto.Checked)
                {
                    string csql = RetornaFiltroSQLPainel();
                    // The refresh runs only when RetornaFiltroSQLPainel returns non-blank text.
                    // AtualizaPainelNFCe then runs on a pool thread so the UI stays responsive
                    // while the handler awaits it.
                    if (csql.Trim() != "")
                    {
                        bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                    }
                }
                // Visible row count uses integer division with a 22-pixel row height. A 500-pixel
                // grid with a 38-pixel header gives 462 / 22 = 21 rows.
                qtdLinhaMax = ((DtgMonitor.Height - DtgMonitor.ColumnHeadersHeight) / 22);
                txtRegistros.Text = qtdLinhaMax.ToString();
            }
            else
            {
                // ProcessarEntreDatas runs only when _parametrosIniciais is null. When initial
                // parameters were supplied, that call is skipped and only the controls are
                // switched.
                if (this._parametrosIniciais == null)
                {
                    ProcessarEntreDatas();
                }
                // Auto-refresh and scrolling are unchecked and then disabled, so the timer-driven
                // updates stay off while a period is being examined.
                chkAtuAuto.Checked = false;
                chkRolagem.Checked = false;
                chkAtuAuto.Enabled = false;
                chkRolagem.Enabled = false;
                cboDataFim.Enabled = true;
                grpNavigator.Enabled = true;
                btnPesquisar.Enabled = true;

                // Exibe o Painel de Seleção e Funções do Monitoramento
                this.DtgMonitor.Columns[0].Visible = true;  // Coluna de Seleção
                this.tsMenu.Visible = true;
                this.chkSelAll.Enabled = true;
            }
        }
        private void button1_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Runs on each timer tick, but does nothing while clsGeralPainel.HabilitaTimer is false.
        /// It sets the WSLinear and pending-contingency indicators green or red from the
        /// clsgeralpainel flags. The heavier polling runs only once ContProcRegistro reaches 3.
        /// Exceptions are logged with their stack trace, so a failing tick does not stop later
        /// ticks.
        /// </summary>
        private void ThrTimer_Tick(object sender, EventArgs e)
        {
            if (!clsGeralPainel.HabilitaTimer)
                return;
            try
            {
                if (clsgeralpainel.bWSLive == true)
                {
                    lblServicoWS.Image = CydeRo.Properties.Resources.Green_Button_WSLineararqs;
                    lblServicoWS.Text = "Serviço WSLinear";
                    // iContProc counts consecutive ticks with the service down. Any tick that
                    // finds the service live resets it to 0.
                    iContProc = 0;
                    
                }
                else
                {
                    iContProc++;
                    this.lblServicoWS.Image = CydeRo.Properties.Resources.Red_Button_WSLineararqs;
                }
                
                if (clsgeralpainel.bContPend_Exec == true)
                {
                    tsProcContPend.Image = CydeRo.Properties.Resources.Green_Button_WSLineararqs;
                }
                else
                {
                    tsProcContPend.Image = CydeRo.Properties.Resources.Red_Button_WSLineararqs;
                }

                // Abordagem para evitar uso de memória excessiva.
                if (ContProcRegistro >= 3)
                {
                    // Each poll needs its checkbox visible, and then either that checkbox checked
                    // or the matching execution flag set. A pending job is therefore still polled
                    // with auto-refresh off.
                    if ((this.chkProcAtu.Visible == true) && (this.chkProcAtu.Checked == true || this.executarManutencaoRegistros == true))
                    {
                        ManutencaoRegistros_ExibirRegistros(tipoManutencaoRegistros.ProcessamentoRegistros);
                    }
                    // Depends on the same chkProcAtu checkbox as the maintenance poll above, but
                    // with the executarRecriarXMLsFaltantes flag.
                    if ((this.chkProcAtu.Visible == true) && (this.chkProcAtu.Checked == true || this.executarRecriarXMLsFaltantes == true))
                    {
                        RecriarXMLsFaltantes_Monitoramento();
                    }
                    if ((this.chkDevolucaoAtu.Visible == true) && (this.chkDevolucaoAtu.Checked == true || this.executarImportacaoColetor == true))
                    {
                        importacaoColetor.ExibirRegistros();
                    }

                    // The reset happens even if none of the three polls ran, so the counting cycle
                    // stays fixed.
                    ContProcRegistro=0;   // Reinicia a contagem para nova execução de processos
                }
                else
                    ContProcRegistro++; // Incrementa a contagem enquanto não chegar o limite de Threads processados anteriormente
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "ThrTimer_Tick", false, true);
            }
        }

        #region Recriar XMLs Faltantes - Monitoramento
        /// <summary>
        /// Polls the row with processamento_id = 2 in wslinear_processamento_dados while
        /// executarRecriarXMLsFaltantes is set. When processamento_executado is 1, it clears the
        /// flag, closes the wait message and shows the outcome. Until then it does nothing, and the
        /// next polling cycle checks again.
        /// </summary>
        private void RecriarXMLsFaltantes_Monitoramento()
        {
            try
            {
                if (!executarRecriarXMLsFaltantes)
                    return;

                if (this.executarRecriarXMLsFaltantes)
                {
                    string sql = "select processamento_executado, processamento_erro, processamento_qtdregistros from wslinear_processamento_dados where processamento_id = 2";
                    DataTable dt = BaseModel.ExecutaQueryDT(sql);
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        DataRow linha = dt.Rows[0];
                        // Clearing executarRecriarXMLsFaltantes stops later timer ticks from
                        // reporting the same finished job a second time.
                        if (linha != null && Convert.ToInt16(linha["processamento_executado"]) == 1)
                        {
                            this.executarRecriarXMLsFaltantes = false;
                            clsGeralPainel.FecharAguarde = true;
                            // Registro de processamento concluído
                            if (String.IsNullOrEmpty(linha["processamento_erro"].ToString()))
                            {
                                MessageBox.Show(this, "Processamento foi finalizado." +
                                    "Total de Registros: " + Convert.ToInt64(linha["processamento_qtdregistros"]).ToString() +
                                    "\r\nOs arquivos recriados foram salvos na pasta de arquivos RECRIADOS do Servidor.", "Recriar Arquivos INUTILIZADOS FALTANTES",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else
                            {
                                MessageBox.Show(this, "Processamento não foi finalizado por erros de processamento." +
                                    " Total de Registros Processados: " + Convert.ToInt64(linha["processamento_qtdregistros"]).ToString() +
                                    ". Retorno de Erro: \r\n" + linha["processamento_erro"].ToString(), "Recriar Arquivos INUTILIZADOS FALTANTES",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                        linha = null;
                    }
                    // The DataTable is disposed whether or not the job had finished. A query that
                    // returns no rows leaves the flag set, so polling goes on.
                    if (dt != null)
                        dt.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged, not shown, because this runs from the timer and a dialog
                // would repeat on every cycle.
                Util.CriarLog("Falha ao exibir registros da tabela wslinear_processamento_dados - Erro: " +
                    ex.Message + " / Linha: " + ex.StackTrace, "frmPainel", "RecriarXMLsFaltantes_Monitoramento", false);
            }
        }
        #endregion
        /// <summary>
        /// Runs the WSLinear connectivity test and writes its message into txtResult, or a fixed
        /// notice when the message comes back empty.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            try
            {
                clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...", 0);

                // Refresh paints the wait message before TesteWSLinear blocks the UI thread.
                this.Refresh();
                string strMsg = "";
                clsGeralPainel.TesteWSLinear(ref strMsg);
                if (String.IsNullOrEmpty(strMsg))
                    txtResult.Text = "Não houve retorno do serviço do WSLinear.";
                else
                    txtResult.Text = strMsg;
                clsGeralPainel.FecharAguarde = true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "button2_Click", false);
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Asks for a store number, checks that it parses as an integer and that an empresa record
        /// with that emp_codigo has a razão social, then queries the service status for that store.
        /// TipoMensagem 1, the default, writes the answer to txtResult; any other value shows it in
        /// a message box.
        /// </summary>
        private void BotaoConsultaStatusSefaz(short TipoMensagem = 1)
        {
            string strMsg = "";
            string strRetWSRel = "";
            
            txtResult.Text = "";
            try
            {
                strRetWSRel = Microsoft.VisualBasic.Interaction.InputBox("Informe o número da Loja a ser efetuada a consulta", "Consulta Sefaz", "1");
                // InputBox returns an empty string when the user cancels, so cancelling leaves the
                // method silently.
                if (String.IsNullOrEmpty(strRetWSRel))
                    return;
                if (!(int.TryParse(strRetWSRel, out int IdLoja)))
                {
                    MessageBox.Show("Número da loja inválida ou incorreta, verifique");
                    return;
                }
                // A store that has no emp_razao in the empresa table is rejected before the wait
                // message is opened, so there is nothing to close on that path.
                if (String.IsNullOrEmpty(DBHelper.LerNome("empresa", "emp_codigo = " + IdLoja.ToString(), "emp_razao")))
                {
                    MessageBox.Show("Número da loja inválida ou não existe, verifique");
                    return;
                }
                clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...", 0);
                // Forces the wait message to paint before WsStatusWS blocks the UI thread.
                this.Refresh();
                clsGeralPainel.WsStatusWS(ref strMsg, IdLoja);
                if (String.IsNullOrEmpty(strMsg))
                {
                    if (TipoMensagem == 1)
                        txtResult.Text = "Não houve retorno do serviço do WSLinear.";
                    else
                        MessageBox.Show("Não houve retorno do serviço do WSLinear.");
                }
                else {
                    if (TipoMensagem == 1)
                        txtResult.Text = strMsg ;
                    else
                        MessageBox.Show(strMsg);
                }
               
                clsGeralPainel.FecharAguarde = true;
            }
            catch (Exception ex)
            {
                // Unlike the other handlers, this one reports failures to the user with a message
                // box instead of only writing to the log.
                MessageBox.Show("Falha ao processar solicitação: " + ex.Message + " / " + ex.StackTrace);
                clsGeralPainel.FecharAguarde = true;
            }
        }
        private void button3_Click(object sender, EventArgs e)
        {
            // Uses the default TipoMensagem of 1, so the result appears in txtResult.
            BotaoConsultaStatusSefaz();
        }
        private void button5_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void button6_Click(object sender, EventArgs e)
        {
            // Builds the current month's log folder under the base directory as a four-digit year
            // followed by a two-digit month, with month 3 giving "03", then opens it in Explorer.
            string strPath = clsGeralBM.RetornaDiretorioBase() + "Logs\\" + DateTime.Now.Year.ToString("0000") + "\\" + DateTime.Now.Month.ToString("00") + "\\";
            System.Diagnostics.Process.Start("Explorer", strPath);
        }

        private void button7_Click(object sender, EventArgs e)
        {
            // Opens the configured HostAddress through the shell, which hands it to the associated
            // program. Nothing happens when the configuration cannot be loaded.
            ConfigWSLinear config = clsGeralPainel.CarregarConfigWS();
            if (config != null)
                System.Diagnostics.Process.Start(config.HostAddress);
        }

        #region Contagem de tipos
        /// <summary>
        /// Fills grafVendasFilial with one point per day holding the summed vlrNFCe. The query
        /// reads a monthly table named from the start date: month 7 with two-digit year 25 selects
        /// "wslinear0725_arqs", so a range crossing months only reads the starting month's table.
        /// The method has no await, so its body, including the query, runs on whichever thread
        /// calls it.
        /// </summary>
        private async Task<bool> WS_Charts_VendasData(String _dataInicio, String _dataFim, int Filial, String Filtro)
        {
            try
            {
                string NomeTabela = "wslinear" + Convert.ToDateTime(_dataInicio).ToString("MMyy") + "_arqs";
                string csql = "";
                
                csql = "select ws.data, concat('Filial ', ws.loja) as Filial, sum(ws.vlrNFCe) as totaldia from " + NomeTabela + " ws ";
                // Filtro is appended as the whole WHERE clause, so it must be a complete condition
                // or the query fails.
                csql = csql + " where " + Filtro;
                csql += " group by data";
                System.Windows.Forms.DataVisualization.Charting.Series series = new System.Windows.Forms.DataVisualization.Charting.Series();

                DataTable dt = BaseModel.ExecutaQueryDT(csql);
                // Only chart changes go through Invoke. The query and the building of each
                // DataPoint run on the calling thread.
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafVendasFilial.Series[0].Points.Clear();
                });

                foreach (DataRow rs in dt.Rows)
                {
                    var item = new System.Windows.Forms.DataVisualization.Charting.DataPoint();
                    item.YValues = new double[] { Convert.ToDouble(rs["totaldia"]) };
                    item.AxisLabel = Convert.ToDateTime(rs["data"]).ToString("dd/MM/yy");
                    item.IsVisibleInLegend = true;
                    item.ToolTip = Convert.ToDateTime(rs["data"]).ToString("dd/MM/yy") + " - " + rs["totaldia"].ToString();
                    this.Invoke((MethodInvoker)delegate
                    {
                        // running on the UI thread
                        grafVendasFilial.Series[0].Points.Add(item);
                        
                        // DataBind runs inside the loop, once for each point added.
                        grafVendasFilial.DataBind();
                    });
                }
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "WS_Charts_VendasData", false);
                // Returns true from the catch as well, so the caller cannot tell a failed load
                // from a successful one by this result.
                return true;
            }
        }
        /// <summary>
        /// Fills grafWSFaixaHora with the count of rows for each hour of the hora column. The CASE
        /// turns each hour into a label such as "14:00:00 as 14:59:59", and the count is appended
        /// to the axis label. Returns false after logging any exception.
        /// </summary>
        private async Task<bool> WS_Charts_Volume(String _dataInicio, String _dataFim, int Filial, String Filtro)
        {
            try
            {
                string NomeTabela = "wsLinear" + Convert.ToDateTime(_dataInicio).ToString("MMyy") + "_arqs";
                string csql = "";
                // Grafico Três >> Intervalo/hora
                csql = "select Case (HOUR(hora)) ";
                csql += "WHEN 1 THEN '01:00:00 as 01:59:59' WHEN 2 THEN '02:00:00 as 02:59:59' WHEN 3 THEN '03:00:00 as 03:59:59' WHEN 4 THEN '04:00:00 as 04:59:59' ";
                csql += "WHEN 5 THEN '05:00:00 as 05:59:59' WHEN 6 THEN '06:00:00 as 06:59:59' WHEN 7 THEN '07:00:00 as 07:59:59' WHEN 8 THEN '08:00:00 as 08:59:59' ";
                csql += "WHEN 9 THEN '09:00:00 as 09:59:59' WHEN 10 THEN '10:00:00 as 10:59:59' WHEN 11 THEN '11:00:00 as 11:59:59' WHEN 12 THEN '12:00:00 as 12:59:59' ";
                csql += "WHEN 13 THEN '13:00:00 as 13:59:59' WHEN 14 THEN '14:00:00 as 14:59:59' WHEN 15 THEN '15:00:00 as 15:59:59' WHEN 16 THEN '16:00:00 as 16:59:59' ";
                csql += "WHEN 17 THEN '17:00:00 as 17:59:59' WHEN 18 THEN '18:00:00 as 18:59:59' WHEN 19 THEN '19:00:00 as 19:59:59' WHEN 20 THEN '20:00:00 as 20:59:59' ";
                csql += "WHEN 21 THEN '21:00:00 as 21:59:59' WHEN 22 THEN '22:00:00 as 22:59:59' WHEN 23 THEN '23:00:00 as 23:59:59' WHEN 24 THEN '24:00:00 as 24:59:59' ";
                csql += "END as 'Intervalo', count(*) as nfceemitidas ";
                csql = csql + "from " + NomeTabela + " ws ";
                csql = csql + "where " + Filtro;
                // Grouping by HOUR(hora) gives one row per hour that has records. Hours with no
                // records are left out of the chart rather than plotted as zero.
                csql += " group by HOUR(hora)";

                DataTable dt = BaseModel.ExecutaQueryDT(csql);
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSFaixaHora.Series[0].Points.Clear();
                });

                foreach (DataRow rs in dt.Rows)
                {
                    var item = new System.Windows.Forms.DataVisualization.Charting.DataPoint();
                    item.YValues = new double[] { Convert.ToDouble(rs["nfceemitidas"]) };
                    // The count is added to the axis label because per-point legend display is
                    // turned off for this chart.
                    item.AxisLabel = rs["Intervalo"].ToString() + " (" + Convert.ToDouble(rs["nfceemitidas"]).ToString() + ")";
                    item.IsVisibleInLegend = false;
                    item.ToolTip = rs["nfceemitidas"].ToString();
                    this.Invoke((MethodInvoker)delegate
                    {
                        // running on the UI thread
                        grafWSFaixaHora.Series[0].Points.Add(item);
                        grafWSFaixaHora.DataBind();
                    });
                }
                // The series legend is enabled once, after all points have been added.
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSFaixaHora.Series[0].IsVisibleInLegend = true;
                });
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "WS_Charts_TiposEmissao", false);
                return false;
            }
        }
        /// <summary>
        /// Fills grafWSRejeicao with one slice for each WsCstat among rows whose status_arq is 5.
        /// Each slice is sized by its count, labelled "cstat (count)" in the legend, and shows
        /// WsxMotivo as its tooltip. Returns false after logging any exception.
        /// </summary>
        private async Task<bool> WS_Charts_NFCeRejeicao(String _dataInicio, String _dataFim, int Filial, String Filtro)
        {
            try
            {
                string NomeTabela = "wsLinear" + Convert.ToDateTime(_dataInicio).ToString("MMyy") + "_arqs";
                string csql = "";
                // Grafico Três >> Histórico do WS - Rejeito / Transmitido
                csql = "select ws.WsCstat, count(ws.WsxMotivo) as total_rejeitado, ws.WsxMotivo ";
                csql = csql + "from " + NomeTabela + " ws ";
                // The fixed status_arq = 5 test is joined to Filtro with "and", so Filtro is a
                // bare condition here just as in the other chart queries.
                csql += "where ws.status_arq = 5 and ";
                csql += Filtro;
                // The grouping is only by WsCstat, so the WsxMotivo shown is the one the database
                // returns for that group.
                csql += " group by ws.WsCstat";

                DataTable dt = BaseModel.ExecutaQueryDT(csql);
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSRejeicao.Series[0].Points.Clear();
                });

                foreach (DataRow rs in dt.Rows)
                {
                    var item = new System.Windows.Forms.DataVisualization.Charting.DataPoint();
                    item.YValues = new double[] { Convert.ToDouble(rs["total_rejeitado"]) };
                    item.ToolTip = rs["WsxMotivo"].ToString();
                    item.LegendText = rs["WsCstat"].ToString() + " (" + Convert.ToDouble(rs["total_rejeitado"]).ToString() + ")";
                    this.Invoke((MethodInvoker)delegate
                    {
                        // running on the UI thread
                        grafWSRejeicao.Series[0].Points.Add(item);

                        grafWSRejeicao.DataBind();
                    });
                }
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSRejeicao.Series[0].IsVisibleInLegend = true;
                });
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "WS_Charts_TiposEmissao", false);
                return false;
            }
        }
        /// <summary>
        /// Fills grafWSTipos with one slice for each tipo_arq, labelled through the SQL CASE for
        /// values 1 to 5 and coloured to match. Returns false after logging any exception.
        /// </summary>
        private async Task<bool> WS_Charts_TiposEmitidos(String _dataInicio, String _dataFim, int Filial, String Filtro)
        {
            try
            {
                string NomeTabela = "wsLinear" + Convert.ToDateTime(_dataInicio).ToString("MMyy") + "_arqs";
                string csql = "";
                // Grafico Três >> Tipos de Emissão
                csql = "select ws.tipo_arq, count(ws.tipo_arq) as total_tipo, ";
                csql += "case ";
                csql += "when ws.tipo_arq = 1 then 'Normal' ";
                csql += "when ws.tipo_arq = 2 then 'Contingência' ";
                csql += "when ws.tipo_arq = 3 then 'Pendente' ";
                csql += "when ws.tipo_arq = 4 then 'Canc. Pendente' ";
                csql += "when ws.tipo_arq = 5 then 'Inut. Pendente' ";
                csql += "end as wstipo ";
                csql = csql + "from " + NomeTabela + " ws ";
                csql = csql + "where " + Filtro;
                csql += " group by ws.tipo_arq;";

                DataTable dt = BaseModel.ExecutaQueryDT(csql);
                // The custom legend items are cleared together with the points, because the loop
                // adds one legend item per point and they would otherwise pile up across reloads.
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSTipos.Legends[0].CustomItems.Clear();
                    grafWSTipos.Series[0].Points.Clear();
                });

                foreach (DataRow rs in dt.Rows)
                {
                    var item = new System.Windows.Forms.DataVisualization.Charting.DataPoint();
                    item.YValues = new double[] { Convert.ToDouble(rs["total_tipo"]) };
                    item.ToolTip = rs["wstipo"].ToString() + " (" + Convert.ToDouble(rs["total_tipo"]).ToString() + ")";
                    
                    item.IsValueShownAsLabel = false;
                    item.LegendText = rs["wstipo"].ToString() + " (" + Convert.ToDouble(rs["total_tipo"]).ToString() + ")";

                    // A tipo_arq outside 1 to 5 keeps the chart's default colour, and its label is
                    // empty because the CASE yields NULL for it.
                    switch (Convert.ToInt32(rs["tipo_arq"]))
                    {
                        case 1:
                            item.Color = Color.LightGreen;
                            break;
                        case 2:
                            item.Color = Color.LightSkyBlue;
                            break;
                        case 3:
                            item.Color = Color.Purple;
                            break;
                        case 4:
                            item.Color = Color.Gold;
                            break;
                        case 5:
                            item.Color = Color.LightCoral;
                            break;
                    }
                    this.Invoke((MethodInvoker)delegate
                    {
                        // running on the UI thread
                        grafWSTipos.Legends["Legend1"].CustomItems.Add(item.Color, rs["wstipo"].ToString() + " (" + Convert.ToDouble(rs["total_tipo"]).ToString() + ")");
                        grafWSTipos.Series[0].Points.Add(item);

                        grafWSTipos.DataBind();
                    });
                }
                // Series legend display is turned on after the loop, once every point and custom
                // item is present.
                this.Invoke((MethodInvoker)delegate
                {
                    // running on the UI thread
                    grafWSTipos.Series[0].IsVisibleInLegend = true;
                });
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "FrmPainel", "WS_Charts_TiposEmissao", false);
                return false;
            }
        }
        #endregion

    }
}
