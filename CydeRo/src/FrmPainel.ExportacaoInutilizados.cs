/*
 * Exports the selected rows of the dgExportInut grid to XML and also holds many unrelated event
 * handlers of the form. ExportarXMLsInutilizadosNovo checks the shared _inutilizacaoEmExecucao
 * task and _cancelTokenSourceExportaInutilizados to handle an export that is already running. It
 * then asks for a destination folder and stores and awaits the task of ExportarLinhasInutilizacao.
 * That method walks the grid one row at a time, runs each export on the thread pool and updates
 * each row's icon and the progress bar through Invoke. The other handlers filter keystrokes,
 * toggle controls, save and show Linear Transportador settings, cancel queued processing and load
 * the analytic charts.
 */
#region LinearCore Using's

using LinearEstruturaXML;
using TaltaBex;
using RenveLio.Entities;
using RemoteViewing.Vnc;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using CydeRo.Model;
using CydeRo.Model.ExportacaoXML;
using EvneNex.Extensions;
using EvneNex.Model;
using static EvneNex.Repositorio;
using Path = System.IO.Path;
using Util = EvneNex.Util;
using Timer = System.Timers.Timer;
using LinearTransportador;
using EvneNex;
#endregion


namespace CydeRo
{
    public partial class FrmPainel : System.Windows.Forms.Form
    {
        #region EXPORTAÇÃO XML INUTILIZADOS

        /// <summary>
        /// CARREGA A CONSULTA NA GRID DE EXPORTAÇÃO XML INUTILIZAÇÃO DE NÚMEROS
        /// </summary>
        private async Task ExportarXMLsInutilizadosNovo()
        {
            // ExportarLinhasInutilizacao throws TaskCanceledException when its token is cancelled,
            // so that case ends here silently. Any other exception is only logged through
            // Util.CriarLog and is not rethrown.
            try
            {
                #region VERIFICA SE JÁ EXISTE UM PROCESSO RODANDO

                // The expression is true only when a task exists and has not completed. Before the
                // first export the field is null, `?.` yields null, null is not equal to false,
                // and the prompt is skipped.
                if (_inutilizacaoEmExecucao?.IsCompleted == false)
                {
                    var resultado = MessageBox.Show("Já existe um processo de Exportação de inutilizados em execução, deseja interromper e iniciar um novo?", 
                        "Processo em andamento", MessageBoxButtons.YesNo, MessageBoxIcon.Warning);

                    // Answering No keeps the running export untouched and starts nothing new.
                    if (resultado == DialogResult.No)
                        return;

                    // The running loop checks this token before each row and throws once it sees
                    // the cancellation. The source is then disposed and replaced so that the new
                    // export below receives a token that is not already cancelled. Cancel must
                    // come before Dispose.
                    _cancelTokenSourceExportaInutilizados.Cancel();
                    _cancelTokenSourceExportaInutilizados.Dispose();
                    _cancelTokenSourceExportaInutilizados = new CancellationTokenSource();
                }

                #endregion

                #region COLETA INFORMAÇÕES PRÉ EXPORTAÇÃO

                // SelecionarPastaExportacao fills both values through ref. When it returns false,
                // the method ends before any export starts and before the stored task is replaced.
                string pathStorage = "";
                bool exportBox = false;

                if (!SelecionarPastaExportacao(ref pathStorage, ref exportBox))
                    return;

                #endregion

                // The task is stored before it is awaited. A second call made while this one is
                // still running can then find it unfinished and offer to cancel it.
                _inutilizacaoEmExecucao = ExportarLinhasInutilizacao(pathStorage, exportBox, _cancelTokenSourceExportaInutilizados.Token);

                await _inutilizacaoEmExecucao;
            }
            catch (TaskCanceledException)
            {
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message}", nameof(FrmPainel), nameof(ExportarXMLsInutilizadosNovo), false, true);
            }
        }

        /// <summary>
        /// EXPORTAR LINHAS INUTILIZAÇÃO DE NÚMEROS
        /// </summary>
        /// <param name="pathStorage"></param>
        /// <param name="exportBox"></param>
        /// <returns></returns>
        private async Task ExportarLinhasInutilizacao(string pathStorage, bool exportBox, CancellationToken cancellationToken = default)
        {
            // This suffix is appended to most column names. For example, "expselecao" + _tipo
            // reads the column "expselecaoInut".
            const string _tipo = "Inut";

            pgbExpInut.Visible = true;
            lblProgressExpInut.Visible = true;

            // Maximum is the number of rows whose selection cell converts to true. Each finished
            // row adds one to Value in the continuation below, so with 3 selected rows the label
            // moves from 1/3 to 3/3.
            pgbExpInut.Maximum = dgExportInut.Rows.Cast<DataGridViewRow>().Where(x => Convert.ToBoolean(x.Cells["expselecao" + _tipo].Value))
                    .Count();
            pgbExpInut.Value = 0;

            // Rows are exported one after another. Each row's task and its continuation are
            // awaited before the next row is read, even though the export work itself runs on the
            // thread pool.
            foreach (DataGridViewRow row in dgExportInut.Rows)
            {
                // Cancellation is only checked between rows. A row whose export has already
                // started is awaited to completion first.
                if (cancellationToken.IsCancellationRequested)
                    throw new TaskCanceledException();

                Task<bool> task = null;

                // Unselected rows are skipped without touching the progress bar. This keeps the
                // count consistent with Maximum.
                if (!Convert.ToBoolean(row.Cells["expselecao" + _tipo].Value)) continue;

                // A value of 1 in exptipodados builds a WSRow from the row's cells. A value of 2,
                // handled below, builds a WSLacuna covering a start and end number instead.
                if (Convert.ToInt32(row.Cells["exptipodados" + _tipo].Value) == 1)
                {
                    // Both nStatus and Status_arq are read from the same ExpTipo cell. lNumNFCe is
                    // read from ExpNFCeInicial using Convert.ToInt32, while the lacuna branch
                    // reads the same column using Convert.ToInt64.
                    var wsrow = new WSRow
                    {
                        strDataRec = row.Cells["ExpData" + _tipo].Value.ToString(),
                        StrChaveNFe = row.Cells["ExpChave" + _tipo].Value.ToString(),
                        nCaixa = Convert.ToInt32(row.Cells["ExpCaixa" + _tipo].Value),
                        nStatus = Convert.ToInt32(row.Cells["ExpTipo" + _tipo].Value),
                        iTipoArq = Convert.ToInt32(row.Cells["ExpTipoArq" + _tipo].Value),
                        StrProtocoloNFCe = row.Cells["ExpProtocolo" + _tipo].Value.ToString(),
                        nLojaNFCe = Convert.ToInt32(row.Cells["ExpFilial" + _tipo].Value),
                        iSerieNFCe = Convert.ToInt32(row.Cells["ExpSerie" + _tipo].Value),
                        lNumNFCe = Convert.ToInt32(row.Cells["ExpNFCeInicial" + _tipo].Value),
                        lNRV = Convert.ToInt32(row.Cells["ExpNRV" + _tipo].Value),
                        n_cStat = Convert.ToString(row.Cells["ExpCstat" + _tipo].Value),
                        Status_arq = Convert.ToInt32(row.Cells["ExpTipo" + _tipo].Value),
                        StrProtocoloNFCeAut = row.Cells["ExpProtocoloAut" + _tipo].Value.ToString(),
                        idregistro = Convert.ToDouble(row.Cells["ExpId" + _tipo].Value),
                        modelo = Convert.ToInt32(row.Cells["ExpModelo" + _tipo].Value)
                    };

                    // dtrows is passed by ref to ExportaXMLCaminho and is not read again after the
                    // call. StrPathFile is a form field, also passed by ref, so the export call
                    // can change its value.
                    var dtrows = new List<WSRow>();

                    // Image 2 of imgList is keyed "Animation_16x16.gif" in the designer. It marks
                    // the row as running until the continuation replaces it with image 3 on
                    // failure or image 4 on success.
                    row.Cells["ExpExportado"].Value = imgList.Images[2];

                    // Task.Run keeps the file export off the UI thread. The continuation below
                    // reads its bool result to decide whether the row succeeded.
                    task = Task.Run(() => CydeRo.Model.clsGeralPainel.ExportaXMLCaminho( wsrow, pathStorage, exportBox, ref dtrows, ref StrPathFile, false));
                }

                if (Convert.ToInt32(row.Cells["exptipodados" + _tipo].Value) == 2)
                {
                    // Every lacuna built here has Recriar set to true and carries the row's
                    // protocolo. The older method below leaves protocolo unset.
                    var lacuna = new WSLacuna
                    {
                        nCaixa = Convert.ToInt32(row.Cells["ExpCaixa" + _tipo].Value),
                        nLojaNFCe = Convert.ToInt32(row.Cells["ExpFilial" + _tipo].Value),
                        iSerieNFCe = Convert.ToInt32(row.Cells["ExpSerie" + _tipo].Value),
                        lNumNFCeIni = Convert.ToInt64(row.Cells["ExpNFCeInicial" + _tipo].Value),
                        lNumNFCeFin = Convert.ToInt64(row.Cells["ExpNFCeFinal" + _tipo].Value),
                        protocolo = row.Cells["ExpProtocolo" + _tipo].Value.ToString(),
                        Recriar = true
                    };

                    row.Cells["ExpExportado"].Value = imgList.Images[2];
                    task = Task.Run(() => InutilizarRecriarSalto(lacuna, pathStorage, exportBox));
                }

                // The continuation runs on a pool thread, so the grid and progress controls are
                // updated through Invoke on the UI thread. Because the continuation itself is
                // awaited, the next row starts only after this row's icon and counter have
                // changed.
                await task?.ContinueWith(t =>
                {
                    Invoke(new MethodInvoker(() =>
                    {
                        // Falha
                        if (t.IsFaulted || !t.Result)
                        {
                            row.Cells["ExpExportado"].Value = imgList.Images[3];
                            // When the task returned false without throwing, t.Exception is null.
                            // The `?.` then yields null, and no error text is shown for that row.
                            row.Cells["ExpExportado"].ErrorText = t.Exception?.MensagemCompleta();
                        }
                        // Sucesso
                        else
                        {
                            row.Cells["ExpExportado"].Value = imgList.Images[4];
                            // The error text is cleared on success so that text left over from an
                            // earlier failed run of this row disappears.
                            row.Cells["ExpExportado"].ErrorText = "";
                        }

                        // Value grows by one for each finished selected row, whatever its outcome.
                        // The label then shows, for example, "2/5".
                        pgbExpInut.Value++;
                        lblProgressExpInut.Text = $@"{pgbExpInut.Value}/{pgbExpInut.Maximum}";
                    }));
                });
            }
        }

        //Evento que atualiza a animação de progresso da exportação
        private void OnFrameChanged(object o, EventArgs e)
        {
            // Invalidating the grid makes it repaint, and dgExportInut_Paint then calls
            // ImageAnimator.UpdateFrames. This is how the animated running icon advances its
            // frames.
            dgExportInut.Invalidate();
        }
        /// <summary>
        /// Versão Antiga do Exportar Inutilizados
        /// </summary>
        /// <param name="_tipoExportacaoXML"></param>
        /// <param name="_dgExportacaoXML"></param>
        /// <param name="_tipo"></param>
        private void ExportarXMLsInutilizadosAntigo(TipoExportacaoXMLEnum _tipoExportacaoXML, ref DataGridView _dgExportacaoXML, string _tipo)
        {
            // Unlike ExportarXMLsInutilizadosNovo, this method collects every selected row first
            // and then makes a single ExportationXML call. It shows no per-row progress and offers
            // no cancellation.
            try
            {
                var listaExp = new List<WSRow>();
                var listaLacuna = new List<WSLacuna>();

                // The waiting message is closed by setting FecharAguarde to true. This happens
                // before the export or the empty-selection message, and again in the catch block,
                // so an error does not leave the message open.
                Model.clsGeralPainel.MensagemAguarde(this, "Processando informações...");

                foreach (DataGridViewRow row in dgExportInut.Rows)
                {
                    // This uses the same column mapping as the type-1 branch of
                    // ExportarLinhasInutilizacao, including the shared ExpTipo cell for both
                    // status fields.
                    if (Convert.ToBoolean(row.Cells["expselecao" + _tipo].Value) && Convert.ToInt32(row.Cells["exptipodados" + _tipo].Value) == 1)
                    {
                        var wsrow = new WSRow();

                        wsrow.strDataRec = row.Cells["ExpData" + _tipo].Value.ToString();
                        wsrow.StrChaveNFe = row.Cells["ExpChave" + _tipo].Value.ToString();
                        wsrow.nCaixa = Convert.ToInt32(row.Cells["ExpCaixa" + _tipo].Value);
                        wsrow.nStatus = Convert.ToInt32(row.Cells["ExpTipo" + _tipo].Value);
                        wsrow.iTipoArq = Convert.ToInt32(row.Cells["ExpTipoArq" + _tipo].Value);
                        wsrow.StrProtocoloNFCe = row.Cells["ExpProtocolo" + _tipo].Value.ToString();
                        wsrow.nLojaNFCe = Convert.ToInt32(row.Cells["ExpFilial" + _tipo].Value);
                        wsrow.iSerieNFCe = Convert.ToInt32(row.Cells["ExpSerie" + _tipo].Value);
                        wsrow.lNumNFCe = Convert.ToInt32(row.Cells["ExpNFCeInicial" + _tipo].Value);
                        wsrow.lNRV = Convert.ToInt32(row.Cells["ExpNRV" + _tipo].Value);
                        wsrow.n_cStat = Convert.ToString(row.Cells["ExpCstat" + _tipo].Value);
                        wsrow.Status_arq = Convert.ToInt32(row.Cells["ExpTipo" + _tipo].Value);
                        wsrow.StrProtocoloNFCeAut = row.Cells["ExpProtocoloAut" + _tipo].Value.ToString();
                        wsrow.idregistro = Convert.ToDouble(row.Cells["ExpId" + _tipo].Value);
                        wsrow.modelo = Convert.ToInt32(row.Cells["ExpModelo" + _tipo].Value);

                        listaExp.Add(wsrow);
                    }

                    // Type-2 rows become WSLacuna entries with Recriar true. No protocolo is
                    // copied here.
                    if (Convert.ToBoolean(row.Cells["expselecao" + _tipo].Value) && Convert.ToInt32(row.Cells["exptipodados" + _tipo].Value) == 2)
                    {
                        WSLacuna lacuna = new WSLacuna();

                        lacuna.nCaixa = Convert.ToInt32(row.Cells["ExpCaixa" + _tipo].Value);
                        lacuna.nLojaNFCe = Convert.ToInt32(row.Cells["ExpFilial" + _tipo].Value);
                        lacuna.iSerieNFCe = Convert.ToInt32(row.Cells["ExpSerie" + _tipo].Value);
                        lacuna.lNumNFCeIni = Convert.ToInt64(row.Cells["ExpNFCeInicial" + _tipo].Value);
                        lacuna.lNumNFCeFin = Convert.ToInt64(row.Cells["ExpNFCeFinal" + _tipo].Value);
                        lacuna.Recriar = true;

                        listaLacuna.Add(lacuna);
                    }
                }

                Model.clsGeralPainel.FecharAguarde = true;

                // ExportationXML is called only when at least one row of either type was selected.
                // An empty selection produces a message instead.
                if (listaLacuna.Count > 0 || listaExp.Count > 0)
                    ExportationXML(listaExp, listaLacuna);
                else
                    MessageBox.Show("Não foram selecionados registros para exportação, verifique.");

            }
            catch (Exception ex)
            {
                Model.clsGeralPainel.FecharAguarde = true;
                Util.CriarLog($"Erro: {ex.Message}", nameof(FrmPainel), nameof(ExportarXMLsInutilizadosAntigo), false, true);
            }
        }

        #endregion

        private void checkBox1_CheckedChanged_1(object sender, EventArgs e)
        {
            // The shared filtros.listaProcessamentos list gains this processing type while the box
            // is checked and loses it when the box is cleared.
            if (chkProcCont539NaoRemovido.Checked)
                filtros.listaProcessamentos.Add(TipoProcessamento.Contingencia539NaoRemovido);
            else
                filtros.listaProcessamentos.Remove(TipoProcessamento.Contingencia539NaoRemovido);
        }

        private void button15_Click(object sender, EventArgs e)
        {

        }

        private void btnDevolucaoNovo_Click(object sender, EventArgs e)
        {
            // Only a Yes answer resets the import monitoring to NaoExecutado. No leaves the
            // current processing untouched.
            if (MessageBox.Show("Ao selecionar essa opção, os dados do processamento atual serão encerrados. Deseja realmente continuar a execução?",
                "Importação Coletor", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
            {
                importacaoColetor.AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado);
            }
        }

        private async void btnPesquisarAnalitico_Click(object sender, EventArgs e)
        {
            try
            {
                if (ValidarCampos_PainelAnalitico())
                {
                    // With filial 3, the filter reads "loja = 3 and data between 'yyyy-MM-dd' and
                    // 'yyyy-MM-dd'", where both dates are reformatted from the pickers' text. A
                    // non-numeric filial or an unparsable date throws, and the catch block below
                    // reports it.
                    string Filtro = $"loja = {Convert.ToInt32(cboFilialAnalitico.Text)} and data between '{Convert.ToDateTime(dtInicioAnalitico.Text).ToString("yyyy-MM-dd")}' and '";
                    Filtro += $"{Convert.ToDateTime(dtFimAnalitico.Text).ToString("yyyy-MM-dd")}'";

                    // The waiting message is shown before the panels become visible and the charts
                    // load. It is closed after the last chart, or in the catch block.
                    Model.clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...");

                    tableLayoutPanel1.Visible = true;
                    tableLayoutPanel2.Visible = true;

                    // The five chart loads are awaited one after another with the same filial,
                    // date range and filter. The first one that throws skips the remaining charts
                    // and goes to the catch block.
                    await WS_Charts_EmissaoStatus(dtInicioAnalitico.Text, dtFimAnalitico.Text, Convert.ToInt32(cboFilialAnalitico.Text), Filtro);
                    await WS_Charts_NFCeRejeicao(dtInicioAnalitico.Text, dtFimAnalitico.Text, Convert.ToInt32(cboFilialAnalitico.Text), Filtro);
                    await WS_Charts_TiposEmitidos(dtInicioAnalitico.Text, dtFimAnalitico.Text, Convert.ToInt32(cboFilialAnalitico.Text), Filtro);
                    await WS_Charts_Volume(dtInicioAnalitico.Text, dtFimAnalitico.Text, Convert.ToInt32(cboFilialAnalitico.Text), Filtro);
                    await WS_Charts_VendasData(dtInicioAnalitico.Text, dtFimAnalitico.Text, Convert.ToInt32(cboFilialAnalitico.Text), Filtro);

                    Model.clsGeralPainel.FecharAguarde = true;
                }
            }
            catch (Exception ex)
            {
                Model.clsGeralPainel.FecharAguarde = true;
                // The message box shows both the exception message and its stack trace, joined by
                // " / ".
                MessageBox.Show("Ocorreu uma falha na rotina e não foi possível realizar pesquisa: " + ex.Message + " / " + ex.StackTrace, "Painel Analitico",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void DtgMonitor_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {

        }

        private void validarNFCeEmRejeiçãoToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }

        //Botão para exibir informações de conexão com o DB.
        private void button15_Click_1(object sender, EventArgs e)
        {
            // The server, database and port come from Ini and are joined with '|'. The external
            // parameter is added on a second line.
            string strInfo = $"Servidor: {Ini.Servidor}|Banco: {Ini.NomeBanco}|Porta: {Ini.PortaBanco}";
            strInfo += Environment.NewLine;
            strInfo += $"Parâmetro externo: {_parametroExterno}";
            MessageBox.Show(strInfo, "Painel WS Informação", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void txtExportInutSerie_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Control keys such as backspace, digits and '.' pass through. Any other key is
            // swallowed by setting Handled. Text pasted into the box does not raise KeyPress, so
            // it is not filtered.
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtExportInutNumIni_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtExportInutNumFIn_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }
        private void chkFiltrosExtrasExp_CheckedChanged(object sender, EventArgs e)
        {
            if (chkFiltrosExtrasExp.Checked)
            {
                // Disabling the extra filters also clears the series and number fields, so the
                // disabled group holds no values.
                gbFiltrosExtrasExp.Enabled = true;
            }
            else
            {
                gbFiltrosExtrasExp.Enabled = false;
                txtSerieExp.Text = "";
                txtNumIniExp.Text = "";
                txtNumFinExp.Text = "";
            }
        }

        private void txtSerieExp_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtNumIniExp_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtNumFinExp_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void recriarRVPDVToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // Each menu item forwards a TipoFuncao and a flag to ExecutarFuncaoNFCe. ReprocessarRV
            // is reached from two items that differ only in that flag.
            ExecutarFuncaoNFCe(TipoFuncao.RecriarRV_PDV, true);
        }
        private void recriarXMLPDVToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.RecriarXML_PDV, true);
        }
        private void reprocessarRVToolStripMenuItem_Click_1(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.ReprocessarRV, false);
        }
        private void reprocessarRVToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.ReprocessarRV, true);
        }

        private void btnStatusSefazMonitoramento_Click(object sender, EventArgs e)
        {
            btnStatusSefazMonitoramento.FlatStyle = System.Windows.Forms.FlatStyle.Standard;
            btnStatusSefazMonitoramento.FlatAppearance.BorderSize = 1;
            // new Color() is Color.Empty. Assigning it drops the button's explicit background so
            // the control falls back to its default color before BotaoConsultaStatusSefaz(2) runs.
            btnStatusSefazMonitoramento.BackColor = new Color();
            BotaoConsultaStatusSefaz(2);
        }

        private void chkMesSalto_CheckedChanged(object sender, EventArgs e)
        {
            // In month mode the start-date picker and its label are hidden, and the end picker
            // shows only month and year as MM/yyyy. Unchecking restores both pickers and the
            // dd/MM/yyyy format.
            if (chkMesSalto.Checked)
            {
                lblDataFimExpInut.Text = "Mês Salto:";
                lblDataInicioExpInut.Visible = false;
                dtExportInutDataInicial.Visible = false;

                dtExportInutDataFim.Format = DateTimePickerFormat.Custom;
                dtExportInutDataFim.CustomFormat = "MM/yyyy";
            }
            else
            {
                lblDataFimExpInut.Text = "Data Fim:";
                lblDataInicioExpInut.Visible = true;
                dtExportInutDataInicial.Visible = true;

                dtExportInutDataFim.Format = DateTimePickerFormat.Custom;
                dtExportInutDataFim.CustomFormat = "dd/MM/yyyy";
            }
        }

        #region LINEAR TRANSPORTADOR
        private void chkTransportadorHabilitado_CheckedChanged(object sender, EventArgs e)
        {
            // Changes mark the settings as unsaved, by enabling the save button, only once
            // _started is true. Before that, toggling the box leaves the button as it is.
            if (_started)
                btnSalvarConfigTransportador.Enabled = true;
        }
        private bool SalvarConfiguracoesTransportador()
        {
            try
            {
                // The settings are built from the form controls and sent through
                // WRequestTransportadorWS. The group box enabled state follows the checkbox before
                // the request is made, even if saving then fails.
                var configTransp = new ConfiguracaoTransportador();

                configTransp.Habilitado = chkTransportadorHabilitado.Checked;

                if (configTransp.Habilitado)
                    gpbLinearTransportador.Enabled = true;
                else
                    gpbLinearTransportador.Enabled = false;

                configTransp.HabilitarTodosPdvs = chkHabilitarTodosTransp.Checked;
                configTransp.Identificador = txtIdentificadorTransp.Text;

                string retorno = clsGeralPainel.WRequestTransportadorWS(FuncaoTransportador.SalvarConfiguracoes, configTransp);

                // A non-empty reply is parsed as a bool. A null or empty reply means false, and a
                // reply that is not "true" or "false" makes Convert.ToBoolean throw, which the
                // catch block also turns into false.
                if (!string.IsNullOrEmpty(retorno))
                    return Convert.ToBoolean(retorno);

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        private void btnSalvarConfigTransportador_Click(object sender, EventArgs e)
        {
            if (!SalvarConfiguracoesTransportador())
            {
                MessageBox.Show("Não foi possível salvar as configurações do Linear Transportador, verifique!",
                    "Atenção!", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            else
            {
                MessageBox.Show("Configurações salvas com sucesso!", "Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

            //Recarrega as configurações após salva-las.
            Carregar_Configuracoes_LinearTransportador();
        }

        private void btnExibirTelaTransportador_Click(object sender, EventArgs e)
        {
            // Unsaved changes are checked first and a pending restart second. The screen opens
            // only when neither applies.
            if (btnSalvarConfigTransportador.Enabled)
                MessageBox.Show($"Você precisa salvar as configurações antes de exibir o Linear Transportador.",
                    "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            else if (lblReinicializacaoTransportador.Visible)
                MessageBox.Show($"Você tem uma reinicialização do Linear Monitor pendente! Reinicie para poder acessar o Linear Transportador.",
                   "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            else
                ExibirTelaTransportador();
        }
        /// <summary>
        /// Método de exibição da tela do Linear Transportador
        /// </summary>
        private void ExibirTelaTransportador()
        {
            try
            {
                // Any previous Iniciador is disposed and cleared before a new one is created, so
                // the form holds at most one remote server instance.
                if (_transportadorIniciador != null)
                {
                    _transportadorIniciador.Dispose();
                    _transportadorIniciador = null;
                }

                // The host address from the WS configuration is the only value passed to
                // IniciarRemoteServer, which opens the window in the Normal state.
                var configWS = clsGeralPainel.CarregarConfigWS();
                string host = configWS.HostAddress;

                var configTransportador = EvneNex.Model.ConfiguradorTransportador.CarregarConfiguracoes();

                _transportadorIniciador = new Iniciador();
                _transportadorIniciador.IniciarRemoteServer(host, LinearTransportador.WindowState.Normal);
            }
            catch (Exception ex)
            {
                string mensagem = $"Não foi possível exibir a tela do Linear Transportador, verifique o log para mais informações!";

                // In development mode (_bdesenv) the user gets a specific message and nothing is
                // logged. Otherwise the error and its stack trace are logged and a generic message
                // is shown.
                if (_bdesenv)
                    mensagem = $"Não é possível exibir o Linear Transportador pelo Painel WSLinear em ambiente de desenvolvimento com o projeto AppTestaServicoApi." +
                        $"\nPara isso utilize o projeto TestaLinearTransportador.";
                else
                    Util.CriarLog($"Erro ao exibir Linear Transportador: {ex.Message} StackTrace: {ex.StackTrace}", "", "", false, false);


                MessageBox.Show(mensagem, "Erro", MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Exibe o Linear Transportador e habilita a tela VNC
        /// </summary>
        private void ptbLinearTransportador_Click(object sender, EventArgs e)
        {
            ExibirTelaTransportador();
        }


        #endregion

        private void dgExportInut_Paint(object sender, PaintEventArgs e)
        {
            // UpdateFrames advances the frames of animated images registered with ImageAnimator.
            // Repainting the grid therefore moves the running GIF icon shown by
            // ExportarLinhasInutilizacao.
            ImageAnimator.UpdateFrames();
        }

        private void chkFilial_CheckedChanged(object sender, EventArgs e)
        {
            // Every filial item is set to match chkFilial. The caixa list is then reloaded with
            // the argument "0" rather than a list of the checked items.
            for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
            {
                chkFilialList.SetItemChecked(i, chkFilial.Checked);
            }

            CarregaCaixas("0", cboCaixa, true);
        }

        private void chkFilialList_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void chkStatusArq_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void txtRecNumInicial_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void txtRecNumFinal_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
            {
                e.Handled = true;
            }
        }

        private void btnCancelProcessar_Click(object sender, EventArgs e)
        {
            try
            {
                string filtro = string.Empty;
                // GerarFiltro fills filtro through ref. An empty result means no filter was
                // chosen, and the user gets an information message instead of a deletion.
                GerarFiltro(ref filtro);

                if (filtro != "")
                {
                    if (MessageBox.Show("Há um processamento automático já sendo executado pelo LinearMonitor. Deseja realmente cancelar a execução?", "Cancelar Processamento de Registros", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        // After confirmation, rows of wslinear_processamento with processamento_id
                        // 3 and status 2 that match the generated filter are deleted. The filter
                        // text is appended to the SQL as it is.
                        string sql = "delete from wslinear_processamento where processamento_id = 3 AND status = 2 and " + filtro;
                        BaseModel.ExecutaQuery(sql);
                    }
                    else return;
                }
                else
                    MessageBox.Show(this, "Atenção, Nenhum filtro foi selecionado.", "Cancelar Processamento de Registros", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, "Falha ao Cancelar o Processamento, erro: " + ex.Message + " / " + ex.StackTrace);
            }
        }

        private void chkFilialList_SelectedIndexChanged_1(object sender, EventArgs e)
        {
            string filtro = string.Empty;

            // Checked items are joined with commas, so checking items 1 and 4 gives "1,4". With
            // nothing checked, an empty string is passed to CarregaCaixas.
            for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
            {
                if (chkFilialList.GetItemChecked(i))
                {
                    if (filtro != "") filtro += ",";
                    filtro += chkFilialList.Items[i].ToString();
                }
            }

            CarregaCaixas(filtro, cboCaixa, true);
        }

        private void chkHabilitarTodosTransp_CheckedChanged(object sender, EventArgs e)
        {
            if (_started)
                btnSalvarConfigTransportador.Enabled = true;
        }
        private void txtIdentificadorTransp_TextChanged(object sender, EventArgs e)
        {
            if (_started)
                btnSalvarConfigTransportador.Enabled = true;
        }

        private void checkBox9_CheckedChanged(object sender, EventArgs e)
        {
        }

        private void rbSalvarLogsPdv_CheckedChanged(object sender, EventArgs e)
        {
            // Fields are loaded only when this option becomes checked. Unchecking it does nothing
            // here.
            if (rbSalvarLogsPdv.Checked)
                CarregaCampos_ManutencaoRegistros(tipoManutencaoRegistros.SalvarLogsPDV);
        }

        private void checkRV_CheckedChanged(object sender, EventArgs e)
        {
            // The RV number box and its label are shown only while checkRV is checked.
            if (checkRV.Checked)
            {
                txtNrv.Visible = true;
                lblRV.Visible = true;
            }
            else
            {
                txtNrv.Visible = false;
                lblRV.Visible = false;
            }
        }

        private void cboProcTipos_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Controls are first reset to their defaults: the date group hidden and the filial
            // visible. Only the matching case then changes them, so switching type never leaves an
            // earlier type's layout in place.
            gbProcData.Visible = false;
            lblFilial.Visible = true;
            cboProcFilial.Visible = true;

            // The zero-based combo index is shifted by one before it is compared with
            // TipoProcAutomatico values. With nothing selected, SelectedIndex is -1, idx becomes 0
            // and the defaults stay in place.
            var idx = cboProcTipos.SelectedIndex + 1;

            switch (idx)
            {
                case (int)Model.ProcessamentosAutomaticos.TipoProcAutomatico.IdentificarItensDuplicados:
                    gbProcData.Visible = true;
                    break;
                case (int)Model.ProcessamentosAutomaticos.TipoProcAutomatico.RemoverIdentacao:
                    lblFilial.Visible = false;
                    cboProcFilial.Visible = false;
                    break;
                case (int)Model.ProcessamentosAutomaticos.TipoProcAutomatico.CalcularDigitoVerificador:
                    lblFilial.Visible = false;
                    cboProcFilial.Visible = false;
                    break;
                default:
                    break;
            }
        }
    }
}
