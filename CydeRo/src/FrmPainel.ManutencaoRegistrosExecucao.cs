/*
 * Turns the panel's maintenance controls into a filter object, checks the selected POS terminals,
 * sends a records-maintenance command to the service and shows the outcome in the status widgets.
 * ManutencaoRegistros_Executar reads the maintenance type from the radio buttons and fills
 * this.filtros, then calls ItensSelecionados_PDVLogs to add the log-file list before calling
 * clsGeralPainel.WsProcessarManutencaoRegistros. The result goes through
 * ManutencaoRegistros_AtualizarMonitoramento, which changes icons and the label and sets
 * executarManutencaoRegistros through ManutencaoRegistros_AtualizarStatus. The processing-type
 * checkbox handlers edit filtros.listaProcessamentos as they toggle, so the execute path sends
 * whatever state those events have built up. The remaining handlers keep the terminal list and the
 * select-all checkboxes in step.
 */
using LinearTransportador;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO.Compression;
using System.Net.NetworkInformation;
using System.Threading;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Returns false when no radio button is checked, a terminal fails validation or an
        /// exception is thrown. Otherwise it returns true once the service call has been made,
        /// whether or not the service rejected the command.
        /// </summary>
        private bool ManutencaoRegistros_Executar()
        {
            // Assigned in every branch before the try block, so the catch block can pass it to the
            // status update.
            tipoManutencaoRegistros tipoManutencao;
            // The radio buttons are tested in this order, and the first one that is checked
            // decides the type.
            if (this.rbProcRegistros.Checked)
            {
                tipoManutencao = tipoManutencaoRegistros.ProcessamentoRegistros;
            }
            else if (this.rbRecArquivos.Checked)
            {
                tipoManutencao = tipoManutencaoRegistros.RecriarXMLFaltante;
            }
            else if (this.rbSalvarLogsPdv.Checked)
            {
                tipoManutencao = tipoManutencaoRegistros.SalvarLogsPDV;
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Tipo de Manutenção de Registros incorreto, verifique!");
                return false;
            }

            try
            {
                // retorno is dynamic, so cStat and xMotivo below are resolved at run time from
                // whatever the service call puts in it.
                dynamic retorno = null;
                object retWS = null;
                string sVersaoPdv = "";

                // The terminal list is cleared so that terminals from an earlier run are not sent
                // again. The store number is padded with leading spaces to width 3, so "5" becomes
                // "  5", and Convert.ToInt32 still parses that as 5.
                this.filtros.caixa.Clear();
                this.filtros.loja = this.cboFilialProc.Text.Trim().PadLeft(3);
                foreach (object item in this.chkProcCaixas.CheckedItems)
                {
                    // Only the recreate-file and save-log types check each terminal's version and
                    // whether it is active. The records-processing type adds the terminal
                    // directly.
                    if (tipoManutencao == tipoManutencaoRegistros.RecriarXMLFaltante || tipoManutencao == tipoManutencaoRegistros.SalvarLogsPDV)
                    {
                        string msgErro = "";

                        sVersaoPdv = ProcessamentosAutomaticos.VersaoPDV(System.Convert.ToInt32(item.ToString()), System.Convert.ToInt32(this.filtros.loja), ref msgErro);

                        // The run stops only when an error message came back and the version is
                        // empty. An error message that comes with a version still continues.
                        if (msgErro != "" && sVersaoPdv == "")
                        {
                            MessageBox.Show(this, msgErro, "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            return false;
                        }

                        // The first, second and last dot-separated parts are each formatted to two
                        // digits and joined. For example "20.5.1" becomes "20"+"05"+"01", which is
                        // 200501.
                        string[] sVersao = sVersaoPdv.Split('.');
                        try
                        {
                            double versao =
                            System.Convert.ToDouble(System.Convert.ToInt32(sVersao[0]).ToString("00") +
                            System.Convert.ToInt32(sVersao[1]).ToString("00") +
                            System.Convert.ToInt32(sVersao[sVersao.Length - 1]).ToString("00"));

                            // Any terminal below 200501 (20.05.01) stops the whole run, not just
                            // that terminal.
                            if (versao < 200501)
                            {
                                MessageBox.Show(this, "A versão do caixa " + System.Convert.ToInt32(item.ToString()).ToString("000") + " está desatualizada e não possui a implementação de recriar arquivos." +
                                                      "\nVersão do caixa: " + System.Convert.ToInt32(sVersao[0]).ToString("00") + "." + System.Convert.ToInt32(sVersao[1]).ToString("00") + "." + System.Convert.ToInt32(sVersao[2]).ToString("00") +
                                                      "\nVersão mínima:   20.05.01" +
                                                      "\nSerá necessário providenciar a atualização do PDV para continuar.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                return false;
                            }

                            // An inactive terminal also stops the whole run.
                            if (!EvneNex.Util.ValidaCaixaAtivo(System.Convert.ToInt32(item), System.Convert.ToInt32(this.filtros.loja)))
                            {
                                MessageBox.Show(this, "O caixa " + System.Convert.ToInt32(item.ToString()).ToString("000") + " não está ativo. Será necessário inicializa-lo para continuar.",
                                                "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                return false;
                            }

                        }
                        catch (Exception)
                        {
                        }
                    }
                    // This line is also reached when anything in the inner try throws, for example
                    // a version with fewer than two parts. The empty catch swallows that error, so
                    // the terminal is added without the version and activity checks.
                    this.filtros.caixa.Add(System.Convert.ToInt32(item.ToString()));
                }

                if (tipoManutencao == tipoManutencaoRegistros.RecriarXMLFaltante)
                {
                    // Index 0 maps to type 1. With nothing selected, SelectedIndex is -1 and the
                    // type becomes 0.
                    this.filtros.tipoProcessamento = cboRecTipoArquivo.SelectedIndex + 1;
                    // Non-numeric interval text makes Convert.ToInt64 throw, which ends in the
                    // outer catch with the status reset.
                    if (this.chkRecIntervalo.Checked)
                    {
                        this.filtros.tipoConsulta = cboRecTipoConsulta.SelectedIndex;
                        this.filtros.numeroInicial = System.Convert.ToInt64(this.txtRecNumInicial.Text);
                        this.filtros.numeroFinal = System.Convert.ToInt64(this.txtRecNumFinal.Text);
                    }
                    else
                    {
                        // Zero in all three fields is what gets sent when no interval is
                        // requested.
                        this.filtros.tipoConsulta = 0;
                        this.filtros.numeroInicial = 0;
                        this.filtros.numeroFinal = 0;
                    }
                }
                // The dates are formatted with a fixed pattern, so the service receives yyyy-MM-dd
                // whatever the culture settings are.
                this.filtros.dataInicio = this.dtProcInicio.Value.ToString("yyyy-MM-dd");
                this.filtros.dataFinal = this.dtProcFinal.Value.ToString("yyyy-MM-dd");
                this.filtros.emailDestinatario = this.emailDestinatario;

                // Reset on every run so that an empty field sends 0. Text above 32767 or
                // non-numeric text makes ToInt16 throw into the outer catch.
                this.filtros.PdvLogsRV = 0;

                if (this.txtNrv.Text != "")
                {
                    this.filtros.PdvLogsRV = System.Convert.ToInt16(this.txtNrv.Text);
                }


                // Runs after the interval block, so any numeroInicial and numeroFinal it sets from
                // the RV field are the values that get sent.
                ItensSelecionados_PDVLogs(tipoManutencao);

                // The wait message stays open until FecharAguarde is set, which happens on both
                // the normal path and the exception path.
                clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...");

                clsGeralPainel.WsProcessarManutencaoRegistros(this.filtros, ref retorno, ref retWS, tipoManutencao, TipoExecProcessamento.Automatico);


                clsGeralPainel.FecharAguarde = true;

                // A non-null cStat is treated as a rejection and shown with xMotivo. A null
                // retorno counts as a command that was sent.
                if ((retorno != null) && (retorno.cStat != null))
                {
                    this.ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencao);
                    MessageBox.Show("Não foi possível executar o comando.\nRetorno: "+ retorno.cStat + " - " + retorno.xMotivo, "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                else
                {
                    // The running state sets executarManutencaoRegistros to true through
                    // ManutencaoRegistros_AtualizarStatus.
                    this.ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.EmExecucaoPainel, tipoManutencao);
                    MessageBox.Show("Um comando para execução do processamento foi enviado ao Serviço CydeRo. " +
                        "Será necessário monitorar o GRID para acompanhamento dos registros processados.", "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                
                return true;
            }
            catch (Exception exception)
            {
                // The status is reset and the wait message closed before the error is reported, so
                // the panel is not left showing a run in progress.
                this.ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencao);
                clsGeralPainel.FecharAguarde = true;
                System.Windows.Forms.MessageBox.Show("Não foi possível executar o comando. Erro: " + exception.Message + " / Linha: " + exception.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Acts only for SalvarLogsPDV; for any other type it returns without touching
        /// arquivosPdvLogs. It joins the first two characters of each checked checkbox in
        /// gbSalvarLogs with semicolons, so checked boxes titled "01 …" and "03 …" give "01;03".
        /// </summary>
        public void ItensSelecionados_PDVLogs(tipoManutencaoRegistros tipoManutencao)
        {
            try
            {
                string lista = "";

                if (tipoManutencao == tipoManutencaoRegistros.SalvarLogsPDV)
                {
                    foreach (Control ctrl in this.gbSalvarLogs.Controls)
                    {

                        // Controls in the group that are not checkboxes give null here and are
                        // skipped.
                        CheckBox chk = ctrl as CheckBox;
                        if (chk != null && chk.Checked)
                        {
                            // A checked box whose text is shorter than two characters makes
                            // Substring throw. The catch below then logs the error and leaves
                            // arquivosPdvLogs unchanged.
                            lista = lista + chk.Text.Substring(0, 2) + ";";
                        }

                        // This sits inside the loop, so it runs once per control in the group and
                        // stores the same value each time. An RV that does not parse sets both
                        // ends of the range to 0.
                        if (this.checkRV.Checked)
                        {
                            try
                            {
                                this.filtros.numeroInicial = System.Convert.ToInt16(this.txtNrv.Text);
                                this.filtros.numeroFinal = this.filtros.numeroInicial;
                            }
                            catch
                            {
                                this.filtros.numeroInicial = 0;
                                this.filtros.numeroFinal = 0;
                            }
                        }

                    }

                    if (lista != "")
                    {
                        // Removes the trailing semicolon left by the loop.
                        lista = lista.Substring(0, lista.Length - 1);
                    }
                    else
                    {
                        // "0" is sent when no checkbox in the group is checked.
                        lista = "0";
                    }
                }
                else
                    return;

                // Assigned only when the list was built without an exception.
                this.filtros.arquivosPdvLogs = lista;

            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown, so the caller goes on to send the filters
                // anyway.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "ItensSelecionados_PDVLogs");
                return;
            }
        }

        /// <summary>
        /// Maps each status to the three icons and the label text and colour. Both running states
        /// and NaoExecutado clear txtProcRetorno, while Executado and Erro keep it. Only the
        /// running states set the execution flag to true, and a status not listed in the switch
        /// changes nothing.
        /// </summary>
        private void ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento status, tipoManutencaoRegistros tipoManutencao)
        {
            try
            {
                switch (status)
                {
                    case TipoStatusProcessamento.EmExecucaoPainel:
                        this.picDesativado.Visible = false;
                        this.picAtivadoEngrenagem.Visible = true;
                        this.picDesativadoEngrenagem.Visible = false;
                        this.lblProcStatus.Text = "Processamento em Execução";
                        this.lblProcStatus.ForeColor = Color.Blue;
                        this.txtProcRetorno.Text = "";
                        ManutencaoRegistros_AtualizarStatus(tipoManutencao, true);
                        break;

                    case TipoStatusProcessamento.EmExecucaoMonitor:
                        this.picDesativado.Visible = false;
                        this.picAtivadoEngrenagem.Visible = true;
                        this.picDesativadoEngrenagem.Visible = false;
                        this.lblProcStatus.Text = "Processamento do Monitor em Execução";
                        this.lblProcStatus.ForeColor = Color.Blue;
                        this.txtProcRetorno.Text = "";
                        ManutencaoRegistros_AtualizarStatus(tipoManutencao, true);
                        break;

                    case TipoStatusProcessamento.Executado:
                        this.picDesativado.Visible = false;
                        this.picAtivadoEngrenagem.Visible = false;
                        this.picDesativadoEngrenagem.Visible = true;
                        this.lblProcStatus.Text = "Processamento Executado";
                        this.lblProcStatus.ForeColor = Color.Green;
                        ManutencaoRegistros_AtualizarStatus(tipoManutencao, false);
                        break;

                    case TipoStatusProcessamento.NaoExecutado:
                        this.picDesativado.Visible = false;
                        this.picAtivadoEngrenagem.Visible = false;
                        this.picDesativadoEngrenagem.Visible = true;
                        this.lblProcStatus.Text = "Processamento não está em Execução";
                        this.lblProcStatus.ForeColor = Color.Black;
                        this.txtProcRetorno.Text = "";
                        ManutencaoRegistros_AtualizarStatus(tipoManutencao, false);
                        break;

                    case TipoStatusProcessamento.Erro:
                        this.lblProcStatus.Text = "Processamento com Erro";
                        this.lblProcStatus.ForeColor = Color.DarkRed;
                        this.picDesativado.Visible = true;
                        this.picAtivadoEngrenagem.Visible = false;
                        this.picDesativadoEngrenagem.Visible = false;
                        ManutencaoRegistros_AtualizarStatus(tipoManutencao, false);
                        break;
                }
            }
            catch (Exception ex)
            {
                // Errors here, including any rethrown by ManutencaoRegistros_AtualizarStatus, are
                // logged and not passed on to the caller.
                Util.CriarLog("Falha ao atualizar status do processamento: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "Processamento_Execucao");
            }
        }


        /// <summary>
        /// Sets executarManutencaoRegistros to habilitado. The catch rethrows, so any exception
        /// reaches the log in ManutencaoRegistros_AtualizarMonitoramento.
        /// </summary>
        private void ManutencaoRegistros_AtualizarStatus(tipoManutencaoRegistros tipoManutencao, bool habilitado)
        {
            try
            {
                this.executarManutencaoRegistros = habilitado;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Copies the select-all state to every terminal, so clearing the box unchecks all of them.
        /// </summary>
        private void chkProcTodosCaixas_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= (chkProcCaixas.Items.Count - 1); i++)
            {
                chkProcCaixas.SetItemChecked(i, chkProcTodosCaixas.Checked);
            }
        }

        /// <summary>
        /// Reloads the terminals for the chosen store. The third argument is false only when the
        /// records-processing radio button is checked. An empty store text clears the list.
        /// </summary>
        private void cboFilialProc_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(this.cboFilialProc.Text))
                CarregaCaixas(cboFilialProc.Text, this.chkProcCaixas, rbProcRegistros.Checked ? false : true);
            else
                this.chkProcCaixas.Items.Clear();
        }

        /// <summary>
        /// This handler and the other processing-type handlers add or remove their type when the
        /// box toggles. Because the execute path does not rebuild listaProcessamentos, these events
        /// alone decide which types are sent.
        /// </summary>
        private void chkProcDivStatus_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcDivStatus.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.DivergStatus);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.DivergStatus);
        }

        private void chkProcDivValor_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcDivValor.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.DivergValor);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.DivergValor);
        }

        private void chkProcContTrans_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcContTrans.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.ContTrans);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.ContTrans);
        }

        private void chkProcPendTrans_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcPendTrans.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.PendTrans);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.PendTrans);
        }

        private void chkProcFaltWSArqs_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcFaltWSArqs.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.RegFaltWSArq);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.RegFaltWSArq);
        }

        private void chkProcFaltLogCFe_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcFaltLogCFe.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.RegFaltLogCFe);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.RegFaltLogCFe);
        }

        /// <summary>
        /// Compares only the date parts of the parsed control text, so equal days pass. The store
        /// is checked second, and the records are shown only when both checks pass.
        /// </summary>
        private void btnProcPesquisar_Click(object sender, EventArgs e)
        {
            if (System.Convert.ToDateTime(this.dtProcFinal.Text).Date < System.Convert.ToDateTime(this.dtProcInicio.Text).Date)
            {
                System.Windows.Forms.MessageBox.Show("Data Final é menor que a Data Inicio, verifique!", "Processamento Manutenção", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }

            else if (string.IsNullOrEmpty(this.cboFilialProc.Text))
            {
                System.Windows.Forms.MessageBox.Show("Número da Loja não informado, verifique!", "Processamento Manutenção", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }

            else
                ManutencaoRegistros_ExibirRegistros(tipoManutencaoRegistros.ProcessamentoRegistros);
        }
        private void chkProcContFalt_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcContFalt.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.ContFaltWSArqLogCFe);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.ContFaltWSArqLogCFe);
        }

        private void chkProcChaveDup_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkProcChaveDup.Checked)
                this.filtros.listaProcessamentos.Add(TipoProcessamento.CorrigChaveDuplicada);
            else
                this.filtros.listaProcessamentos.Remove(TipoProcessamento.CorrigChaveDuplicada);
        }

        /// <summary>
        /// Typed characters other than control keys, digits and '.' are marked as handled, so they
        /// never reach the text box.
        /// </summary>
        private void txtProcLimite_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && !(e.KeyChar == '.'))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Applies the current state of chklstFiliais to every store without toggling it, which is
        /// the same thing checkBox1_CheckedChanged does.
        /// </summary>
        private void label44_Click(object sender, EventArgs e)
        {
            for (int i = 0; i <= (this.lstFiliais.Items.Count - 1); i++)
            {
                this.lstFiliais.SetItemChecked(i, this.chklstFiliais.Checked);
            }
        }

        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= (this.lstFiliais.Items.Count - 1); i++)
            {
                this.lstFiliais.SetItemChecked(i, this.chklstFiliais.Checked);
            }
        }
    }
}
