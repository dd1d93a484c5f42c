/*
 * Implements the NFCe actions of the monitoring panel: status query, resolving pending notes,
 * cancelling, voiding number ranges and reprocessing files. Menu handlers collect the checked grid
 * rows, excluding rows of the CFe model, and pass them to the Processos methods. Those methods ask
 * for confirmation, open the shared wait dialog sized to the row count, pause tTimer where they
 * use it, and await a worker on a pool thread. Each worker pushes progress onto the UI thread with
 * Invoke and calls a clsGeralPainel web service method per row. Afterwards the wait dialog is
 * closed through the FecharAguarde flag and the panel is reloaded when a filter is active.
 */
using LinearEstruturaXML.NFE.BaseNF;
using ZenriVan;
using Microsoft.Win32;
using Newtonsoft.Json;
using RemoteViewing.Windows.Forms;
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using CydeRo.Interfaces;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        #region Painel NFCe

        #region Consultar Status NFCe

        /// <summary>
        /// Returns true when the sales log holds at least one entry for this receipt number, cash
        /// register, store and date. It does this by running a COUNT query through DBHelper.LerNome
        /// against the log table for that store and date.
        /// </summary>
        private bool VerificaRVCancelamento(int sLoja, int sCaixa, long sNRV, DateTime dtData)
        {
            try
            {
                // The table name depends on both the store and the date, so a sale is looked up
                // only in the log table that belongs to its own date.
                string cLogVendaAux = EvneNex.Services.NomesTabelaService.TabelaLogVenda(sLoja, dtData);
                // The filter is built by string concatenation, with the date written as
                // yyyy-MM-dd. For example, a result of "2" converts to 2, which is greater than 0,
                // so the method returns true.
                if (Convert.ToInt32(DBHelper.LerNome(cLogVendaAux, "cupom = " + sNRV + " AND caixa = " + sCaixa + " AND loja = " + sLoja +
                    " AND DATA = '" + dtData.ToString("yyyy-MM-dd") + "'", "COUNT(cupom) AS total", "N")) > 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                // Any failure, whether a database error or a result that cannot be converted,
                // reads as "not found". Callers therefore cannot tell a missing entry apart from
                // an error.
                return false;
            }
        }

        /// <summary>
        /// Passes the checked non-CFe rows with mensagemRetorno false, so every row is queried and
        /// no per-row result dialog appears.
        /// </summary>
        private async void consultarStatusNFCeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            List<DataGridViewRow> Rows = new List<DataGridViewRow>();

            foreach (DataGridViewRow row in DtgMonitor.Rows)
            {
                // Convert.ToBoolean turns a null checkbox cell into false, so rows that were never
                // ticked are skipped.
                if (Convert.ToBoolean(row.Cells["Selecionados"].Value) && Convert.ToInt32(row.Cells["modelo"].Value) != (int)CodigoModelo.CFe)
                {
                    Rows.Add(row);
                }
            }

            ConsultarStatus_NFCe(Rows, false);
        }

        #endregion Consultar Status NFCe

        #region Validações e Ações do Usuário

        /// <summary>
        /// Works out from the checked branches whether the company is CFe. It then removes the
        /// NFCe-only actions from the dropdown or adds them back.
        /// </summary>
        private async void validacaoToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string codFilial = string.Empty;
            // Joins the checked branch codes with commas. For example, with items "1" and "3"
            // checked, codFilial becomes "1,3". With nothing checked it stays empty.
            for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
            {
                if (chkFilialList.GetItemChecked(i))
                {
                    if (codFilial != "")
                        codFilial += ",";
                    codFilial += chkFilialList.Items[i].ToString();
                }
            }

            // Must run before the next test, because the test reads the result that this call
            // leaves in Util._validaEmpCFe.
            EvneNex.Util.VerificaEmpCFe(codFilial, 0);

            // When the stored result equals the CFe model code, the five NFCe actions are taken
            // off the menu. Any other result puts them back.
            if ((int)CodigoModelo.CFe == EvneNex.Util._validaEmpCFe)
            {
                toolStripDropDownButton1.DropDownItems.Remove(ResolverPendnete);
                toolStripDropDownButton1.DropDownItems.Remove(consultarStatusNFCeToolStripMenuItem);
                toolStripDropDownButton1.DropDownItems.Remove(cancelarToolStripMenuItem);
                toolStripDropDownButton1.DropDownItems.Remove(reprocessamentoXMLToolStripMenuItem);
                toolStripDropDownButton1.DropDownItems.Remove(processarContingênciasNFCeToolStripMenuItem);
            }
            else
            {
                toolStripDropDownButton1.DropDownItems.AddRange(new ToolStripItem[] {
                    consultarStatusNFCeToolStripMenuItem,
                    cancelarToolStripMenuItem,
                    reprocessamentoXMLToolStripMenuItem,
                    processarContingênciasNFCeToolStripMenuItem,
                    ResolverPendnete});
            }

            this.Refresh();
        }

        #endregion Validações e Ações do Usuário

        #region Background processos

        /// <summary>
        /// Runs on a pool thread, started from ConsultarStatus_NFCe. It steps through every row it
        /// is given and advances the wait bar once per row. Only rows whose Selecionados cell is
        /// true are sent to the SEFAZ query.
        /// </summary>
        private bool TrConsultarStatus(dynamic dtgRows, bool MensagemRetorno = false)
        {
            try
            {
                // Passed by ref into every query in the loop, so whatever one row leaves in it is
                // what the next row's call receives.
                object cStatus = null;

                List<DataGridViewRow> Rows = new List<DataGridViewRow>();
                foreach (DataGridViewRow row in dtgRows)
                {
                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        Rows.Add(row);
                    }
                }

                foreach (DataGridViewRow row in dtgRows)
                {
                    // Invoke runs the progress update synchronously on the UI thread, because the
                    // control cannot be touched from this worker thread. If the bar would go past
                    // Maximum, the exception is caught and the bar is pinned at Maximum.
                    this.Invoke(new MethodInvoker(() =>
                    {
                        try
                        {
                            CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value++;
                            CydeRo.Model.clsGeralPainel.FrmWait.AtualizarContador();
                        }
                        catch (Exception w)
                        {
                            CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value = CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Maximum;
                        }
                    }));

                    if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                    {
                        // Every cell is converted here. A null or badly formatted cell throws,
                        // which ends the whole loop through the outer catch.
                        CydeRo.Model.clsGeralPainel.WsConsultarChaveNFCe(Convert.ToInt32(row.Cells["caixa"].Value), Convert.ToInt32(row.Cells["Filial"].Value.ToString()), row.Cells["chavefe"].Value.ToString(), out LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe ret, ref cStatus, Convert.ToInt64(row.Cells["numNFCe"].Value), Convert.ToInt32(row.Cells["serie"].Value), Convert.ToInt64(row.Cells["rv"].Value), Convert.ToDateTime(row.Cells["data"].Value).ToString("yyyy-MM-dd"), Convert.ToDouble(row.Cells["id"].Value), Convert.ToInt32(row.Cells["tipo_arq"].Value));

                        // With MensagemRetorno on, the method returns right after the dialog for
                        // the first selected row, so later rows are not queried.
                        if (MensagemRetorno)
                        {
                            if (ret != null)
                            {
                                // A non-null ret means SEFAZ answered. Its cStat and xMotivo are
                                // shown as returned.
                                MessageBox.Show("NFCe: " + StrChaveNFe + "\n Código cStat: " + ret.cStat + "\n Informação xMotivo: " + ret.xMotivo, "Consutar Situação da NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                return true;
                            }
                            else
                            {
                                MessageBox.Show("Não foi possível consultar a NFCe (" + StrChaveNFe + ") na SEFAZ estadual. Tente novamente!", "Consutar Situação da NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                return false;
                            }
                        }

                        // Waits one second after each selected row when no dialog is shown. For
                        // example, five selected rows take at least five seconds.
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                return true;
            }
            catch (Exception)
            {
                // Any exception stops the remaining rows and gives false. Rows already queried
                // keep their results.
                return false;
            }
        }

        /// <summary>
        /// Removes non-CFe rows that fall in a period with a fiscal closing before the pending
        /// resolution starts.
        /// </summary>
        private async void ResolverPendnete_Click(object sender, EventArgs e)
        {
            List<DataGridViewRow> Rows = new List<DataGridViewRow>();

            bool msg = false;

            foreach (DataGridViewRow row in DtgMonitor.Rows)
            {
                if (Convert.ToBoolean(row.Cells["Selecionados"].Value) && Convert.ToInt32(row.Cells["modelo"].Value) != (int)CodigoModelo.CFe)
                {
                    int empresa = Convert.ToInt32(row.Cells["Filial"].Value);
                    DateTime data = Convert.ToDateTime(row.Cells["Data"].Value);
                    // Each row is checked against its own branch and date, so one selection can
                    // mix skipped and processed rows.
                    if (EvneNex.Util.PossuiFechamentoFiscal(empresa, data))
                    {
                        // Unticks the skipped row, so the grid shows which notes were left out.
                        row.Cells["Selecionados"].Value = false;
                        msg = true;
                    }
                    else
                        Rows.Add(row);
                }
            }

            // A single notice covers all skipped rows, however many there were.
            if (msg)
                MessageBox.Show(null, "Período com Fechamento Fiscal.\n Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);


            // The confirmation and the worker only start when at least one row is left.
            if (Rows.Count > 0)
                ResolverPendente_NFCe(Rows);
        }

        /// <summary>
        /// Pool-thread worker for ResolverPendente_NFCe. For each row it advances the wait bar and
        /// then asks the web service to check that note's pending key.
        /// </summary>
        private bool ThResolverPendentes(dynamic dtgRows)
        {
            try
            {
                XmlDocument xDoc = new XmlDocument();
                int iCaixa = 0;
                int iLoja = 0;
                int iSerie = 0;
                long lNumNFCe = 0;
                string strChave = "";
                string StrData;
                long lNumRV;
                double dbID;
                int iTipoArq = 3;

                foreach (DataGridViewRow row in dtgRows)
                {
                    // This inner catch swallows errors for each row, so one bad row does not stop
                    // the rest. As a result, the method still returns true when every row failed.
                    try
                    {
                        this.Invoke(new MethodInvoker(() =>
                        {
                            try
                            {
                                CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value++;
                                CydeRo.Model.clsGeralPainel.FrmWait.AtualizarContador();
                            }
                            catch (Exception w)
                            {
                                CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value = CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Maximum;
                            }
                        }));

                        // The row's cell values overwrite the shared locals on each pass, so the
                        // service call always receives the current row's values.
                        iCaixa = Convert.ToInt32(row.Cells["Caixa"].Value);
                        iSerie = Convert.ToInt32(row.Cells["Serie"].Value);
                        lNumNFCe = Convert.ToInt64(row.Cells["NumNFCe"].Value);
                        strChave = row.Cells["chavefe"].Value.ToString();
                        iLoja = Convert.ToInt32(row.Cells["Filial"].Value);
                        StrData = Convert.ToDateTime(row.Cells["Data"].Value).ToString("yyyy-MM-dd");
                        lNumRV = Convert.ToInt32(row.Cells["RV"].Value);
                        dbID = Convert.ToDouble(row.Cells["id"].Value);
                        iTipoArq = Convert.ToInt32(row.Cells["tipo_arq"].Value);
                        clsGeralPainel.WsVerificarPendenteChave(iCaixa, iLoja, iSerie, lNumNFCe, strChave, lNumRV, StrData, dbID, iTipoArq);
                    }
                    catch (Exception ex)
                    {
                    }
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Checks one pending note using the form's current-record fields instead of grid rows.
        /// Those fields must be filled before this is called.
        /// </summary>
        private bool ThrVerificaPendente()
        {
            try
            {
                clsGeralPainel.WsVerificarPendenteChave(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, lNRV, strDataRec, idregistro, iTipoArq);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        #endregion //Background processos

        #region Inutilizar numeração

        /// <summary>
        /// Voids a range made of a single number, since the current NFCe number is used as both
        /// start and end. The default reason is applied.
        /// </summary>
        private void inutilizarNumeraçãoToolStripMenuItem_Click(object sender, EventArgs e)
        {
            object retorno = null;
            object retWS = null;
            InutilizarNumeracao(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, lNumNFCe, ref retorno, ref retWS);
        }

        /// <summary>
        /// Asks for confirmation and then sends a number-range void request for the given register,
        /// store and series. It then reports the result according to the cStat that comes back.
        /// </summary>
        private void InutilizarNumeracao(int nCaixa, int nLojaNFCe, int iSerieNFCe, long lNumNFCe, long lNumNFCeFin, ref object retorno, ref object retWS, string MotivoInutilizacao = "")
        {
            try
            {
                if (MessageBox.Show(this, "Confirma a Inutilização da Numeração Inicial " + lNumNFCe + " , Numeração Final " + lNumNFCeFin +
                    ", da Filial " + nLojaNFCe + ", Caixa " + nCaixa + " e Serie " + iSerieNFCe + "?", "Inutilizar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    // Opens the wait dialog with 0 as its count. Every path that leaves the
                    // confirmed branch sets FecharAguarde to close it.
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, Inutilizando...", 0);

                    XmlDocument xDoc = new XmlDocument();

                    xDoc.PreserveWhitespace = false;
                    // A null or empty reason is replaced with the default text before the DTO is
                    // built.
                    if (string.IsNullOrEmpty(MotivoInutilizacao))

                        MotivoInutilizacao = "Falha na sequencia de numeracao";

                    // The request is stamped with the current local time. The series is sent as
                    // text.
                    EvneNex.Model.DTOs.InutilizacaoDto dto = new EvneNex.Model.DTOs.InutilizacaoDto
                    {
                        Caixa = nCaixa,
                        Loja = nLojaNFCe,
                        SerieNFCe = iSerieNFCe.ToString(),
                        NumINI = lNumNFCe,
                        NumFIM = lNumNFCeFin,
                        Data = DateTime.Now,
                        MotivoInut = MotivoInutilizacao
                    };

                    // The response wraps both the raw XML and the parsed retInutNFe.
                    EvneNex.Model.DTOs.TopWsResponseDto<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe> ret = _wsProcessosService.InutilizarFaixaXML(dto);

                    // A null response, or one with empty XML, is reported as a connection or
                    // service failure rather than a SEFAZ rejection.
                    if (ret != null && ret.Xml != "")
                    {
                        /// mostrar o devido retorno
                        if (ret.Response.infInut.cStat == 102)
                        {
                            // 102 is the NF-e standard status for an accepted void. The protocol
                            // number is shown as well.
                            System.Windows.Forms.MessageBox.Show("Inutilização de numeração realizada.\nCódigo cStat: " + ret.Response.infInut.cStat +
                                "\nInformação xMotivo: " + ret.Response.infInut.xMotivo + "\nProtocolo: " + ret.Response.infInut.nProt,
                                "Inutilizar Numeração", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else if (ret.Response.infInut.cStat == 206 || ret.Response.infInut.cStat == 256 || ret.Response.infInut.cStat == 563)
                        {
                            // Status 206, 256 and 563 are all reported the same way, as a range
                            // that is already voided.
                            System.Windows.Forms.MessageBox.Show("Faixa de numeração já está inutilizada na SEFAZ!", "Inutilizar Numeração", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            // Any other status is shown with its raw cStat and xMotivo.
                            System.Windows.Forms.MessageBox.Show("Retorno SEFAZ:\nCódigo cStat: " + ret.Response.infInut.cStat + "\nInformação xMotivo: " + ret.Response.infInut.xMotivo,
                            "Inutilizar Numeração", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                    else
                        System.Windows.Forms.MessageBox.Show("Não foi possível inutilizar numeração. Verifique se possui conexão com a SEFAZ e o serviço do WSLinear está ativo",
                                                        "Inutilizar Numeração", MessageBoxButtons.OK, MessageBoxIcon.Information);

                    clsGeralPainel.FecharAguarde = true;
                }
            }
            catch (Exception ex)
            {
                // The dialog must also be closed here, because an exception can occur after it has
                // been opened.
                clsGeralPainel.FecharAguarde = true;
                MessageBox.Show("Erro ao inutilizar numeração:\n" + ex.Message);
                // Logged under the name of the menu handler, since this method is called from
                // there.
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "inutilizarNumeraçãoToolStripMenuItem_Click", false, TrataErro: true);
            }
        }

        #endregion Inutilizar numeração

        #region Processos

        /// <summary>
        /// Runs ThResolverPendentes on a pool thread while the UI stays responsive. When the worker
        /// finishes, execution comes back to the UI thread to close the dialog and resume the
        /// timer.
        /// </summary>
        public async void ResolverPendente_NFCe(List<DataGridViewRow> Rows)
        {
            try
            {
                if (MessageBox.Show(this, "Confirma a validação das NFCe's Selecionadas?", "Resolver NFCe Pendente", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, Resolvendo Pendentes...", Rows.Count);
                    // The timer is off while the worker runs. It is turned back on after the
                    // worker and also in the catch.
                    tTimer.Enabled = false;

                    await Task.Run(() => ThResolverPendentes(Rows));

                    clsGeralPainel.FecharAguarde = true;
                    tTimer.Enabled = true;

                    // The filter text only decides whether the panel is reloaded. The reload
                    // itself works from dtPages.
                    string csql = RetornaFiltroSQLPainel();
                    if (csql.Trim() != "")
                    {
                        bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                    }
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ResolverPendente_NFCe", false, TrataErro: true);
            }
        }

        /// <summary>
        /// Same sequence as ResolverPendente_NFCe, but with the status-query worker.
        /// mensagemRetorno is passed through unchanged.
        /// </summary>
        public async void ConsultarStatus_NFCe(List<DataGridViewRow> Rows, bool mensagemRetorno = false)
        {
            try
            {
                if (MessageBox.Show(this, "Confirma a consulta de Status das NFCe's Selecionadas?", "Consulta Status de NFCe", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, Consultando...", Rows.Count);
                    tTimer.Enabled = false;

                    // The worker's return value is discarded, so a failed run still leads to the
                    // panel reload below.
                    await Task.Run(() => TrConsultarStatus(Rows, mensagemRetorno));
                    clsGeralPainel.FecharAguarde = true;
                    tTimer.Enabled = true;

                    string csql = RetornaFiltroSQLPainel();
                    if (csql.Trim() != "")
                    {
                        bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                    }
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ConsultarStatus_NFCe", false, TrataErro: true);
            }
        }

        /// <summary>
        /// Cancels the selected rows, but only after the user confirms and ValidaLiberacaoUsuario
        /// returns true. UserCode and ReasonCode are passed to the worker.
        /// </summary>
        public async void CancelarXML_NFCe(List<DataGridViewRow> Rows, bool MensagemRetorno = false)
        {
            try
            {
                // The timer is stopped before the confirmation dialog, so it stays off while the
                // user decides.
                tTimer.Enabled = false;

                if (MessageBox.Show(this, "Confirma o Cancelamento dos registros Selecionados?", "Cancelamento", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    if (ValidaLiberacaoUsuario())
                    {
                        clsGeralPainel.MensagemAguarde(this, "Aguarde, Cancelando...", Rows.Count);
                        bool ret = await Task.Run(() => ThCancelarNFCe(Rows, UserCode, ReasonCode));
                        clsGeralPainel.FecharAguarde = true;
                        tTimer.Enabled = true;

                        string csql = RetornaFiltroSQLPainel();
                        if (csql.Trim() != "")
                        {
                            bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                        }
                    }
                }
                // Turns the timer back on even when the user declined or authorization failed.
                tTimer.Enabled = true;
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                tTimer.Enabled = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "CancelarXML_NFCe", false, TrataErro: true);
            }
        }

        /// <summary>
        /// Reprocesses the rows as XML or RV. When the initial parameters request reprocessing, the
        /// confirmation is skipped and the default Yes answer is kept.
        /// </summary>
        public async void ReprocessarArquivo_NFCe(List<DataGridViewRow> Rows, TipoArquivoRecriar tipoArquivoRecriar)
        {
            try
            {
                DialogResult exibeMensagem = DialogResult.Yes;

                if (_parametrosIniciais != null && _parametrosIniciais.Reprocessar)
                {
                    // continuar
                }
                else
                {
                    string tituloMsg = "";
                    // The dialog title follows the file type. Any value other than XML is labelled
                    // as RV.
                    if (tipoArquivoRecriar == TipoArquivoRecriar.XML)
                        tituloMsg = "Reprocessamento de XML";
                    else
                        tituloMsg = "Reprocessamento de RV";

                    exibeMensagem = MessageBox.Show(this, "Confirma o Reprocessamento dos registros Selecionados?", tituloMsg, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                }

                if (exibeMensagem == DialogResult.Yes)
                {
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, Reprocessando...", Rows.Count);
                    bool ret;
                    // Any value other than XML is reprocessed as RV, matching the title choice
                    // above.
                    if (tipoArquivoRecriar == TipoArquivoRecriar.XML)
                        ret = await Task.Run(() => TrReprocessarArquivo(Rows, TipoArquivoRecriar.XML));
                    else
                        ret = await Task.Run(() => TrReprocessarArquivo(Rows, TipoArquivoRecriar.RV));

                    // Unlike the other actions, the panel is reloaded before the wait dialog
                    // closes, and tTimer is not touched.
                    string csql = RetornaFiltroSQLPainel();
                    if (csql.Trim() != "")
                    {
                        bool retPainel = await Task.Run(() => AtualizaPainelNFCe(dtPages));
                    }
                    clsGeralPainel.FecharAguarde = true;
                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
                // Logged as ReprocessarXML_NFCe for both XML and RV runs.
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ReprocessarXML_NFCe", false, TrataErro: true);
            }
        }

        #endregion //Processos

        #endregion Painel NFCe
    }
}
