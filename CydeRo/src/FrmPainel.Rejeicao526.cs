/*
 * Drives part of the panel form's maintenance screen. One button, after a password check, asks the
 * WSLinear service to process pending rejection-526 items and reports the outcome. Two
 * radio-button handlers switch the screen between maintenance modes through
 * CarregaCampos_ManutencaoRegistros, which shows one group box per mode. It then reloads the
 * register list for the selected branch and lists the records for that mode.
 */
using System;
using System.Data.OleDb;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;
using static EvneNex.Util;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        private void btnProc526_Click(object sender, EventArgs e)
        {
            object xRet = null;
            object xMotivo = null;
            // When _validaEmpCFe is 59, the action is refused before any password is requested.
            if (59 == _validaEmpCFe)
            {
                MessageBox.Show("Acesso não permitido para empresas emissoras de CFe.", "Processamento Rejeição 526", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            else
            {
                dynamic objLicenca = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");
                // The date is turned into text and parsed back, so the expected password comes
                // from today's date with no time part.
                string strSenhaEsperada = objLicenca.Licenca.SenhaLinear(Convert.ToDateTime(DateTime.Now.ToString("dd-MM-yyyy")));
                string strTextoInformar = "Para Continuar, é necesário informar a Senha Linear. A senha é obrigatória.";
                string strTituloMensagem = "WSLinear";
                string strSenhaDigitada = "";
                // On machines whose name contains "desenv", the expected password is prefilled and
                // shown in the dialog title, so confirming the dialog passes the check.
                if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
                {
                    strSenhaDigitada = strSenhaEsperada;
                    strTituloMensagem = strTituloMensagem + " " + strSenhaEsperada;
                }
                // Cancelling the dialog ends the method with no message.
                if (clsGeralPainel.InputBox(strTituloMensagem, strTextoInformar, ref strSenhaDigitada, true) == DialogResult.OK)
                {
                    // The comparison ignores case.
                    if (strSenhaDigitada.ToLower() == strSenhaEsperada.ToLower())
                    {
                        try
                        {
                            clsGeralPainel.WsProcessarPendentes(ref xRet, ref xMotivo, "XML_PROCESSAR_REJ_526");
                            // A returned object with a non-null cStat means the service refused
                            // the command; its code and reason go to txtResult and a message box.
                            // A null result or a null cStat counts as success.
                            if ((dynamic)xRet != null && ((dynamic)xRet).cStat != null)
                            {
                                txtResult.Text = "Não foi possível executar o comando.\nRetorno: " + ((dynamic)xRet).cStat + " - " + ((dynamic)xRet).xMotivo;
                                MessageBox.Show("Não foi possível executar o comando.\nRetorno: " + ((dynamic)xRet).cStat + " - " + ((dynamic)xRet).xMotivo, "Painel WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            }
                            else
                                MessageBox.Show("Um comando para execução do processamento de Rejeição 526, foi enviado ao Serviço WSLinear.", "Painel WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }
                        catch (Exception)
                        {
                            // Errors from the service call are only logged, not shown to the user.
                            CriarLog("Erro ao processar Rejeições 526", "FrmPainel", "btnProc526_Click", false);
                        }
                    }
                    else
                        MessageBox.Show((IWin32Window)this, "Atenção, a Senha Linear digitada não é válida!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
        }

        /// <summary>
        /// Acts only when rbRecArquivos is the checked button, so the event raised when it is
        /// unchecked changes nothing.
        /// </summary>
        private void rbTipoProc2_CheckedChanged(object sender, EventArgs e)
        {
            if (rbRecArquivos.Checked)
                CarregaCampos_ManutencaoRegistros(tipoManutencaoRegistros.RecriarXMLFaltante);
        }

        private void CarregaCampos_ManutencaoRegistros(
          tipoManutencaoRegistros idProcessamento)
        {
            try
            {
                // Each case sets which group boxes are visible. An unlisted mode changes no
                // visibility but still reloads registers and records below.
                switch (idProcessamento)
                {
                    case tipoManutencaoRegistros.ProcessamentoRegistros:
                        gbProcRegistros.Visible = true;
                        gbRecriarArquivos.Visible = false;
                        gbSalvarLogs.Visible = false;
                        lblProcCaixas.Visible = true;
                        break;
                    case tipoManutencaoRegistros.RecriarXMLFaltante:
                        gbProcRegistros.Visible = false;
                        gbSalvarLogs.Visible = false;
                        gbRecriarArquivos.Visible = true;
                        lblProcCaixas.Visible = false;
                        // The cancel button is shown only when VerificarCancelProcesso returns
                        // true.
                        btnCancelProcessar.Visible = VerificarCancelProcesso();
                        break;
                    // This case leaves lblProcCaixas as the previous mode set it.
                    case tipoManutencaoRegistros.SalvarLogsPDV:
                        gbProcRegistros.Visible = false;
                        gbRecriarArquivos.Visible = false;
                        gbSalvarLogs.Visible = true;
                        gbSalvarLogs.BringToFront();
                        Refresh();
                        break;
                }
                // The third argument is true only in RecriarXMLFaltante mode. Without a branch,
                // the checklist is cleared so registers from an earlier branch do not remain.
                if (!string.IsNullOrEmpty(cboFilialProc.Text))
                    CarregaCaixas(cboFilialProc.Text, chkProcCaixas, idProcessamento == tipoManutencaoRegistros.RecriarXMLFaltante);
                else
                    chkProcCaixas.Items.Clear();
                ManutencaoRegistros_ExibirRegistros(idProcessamento);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Acts only when rbProcRegistros becomes checked, not when it is unchecked.
        /// </summary>
        private void rbTipoProc_CheckedChanged(object sender, EventArgs e)
        {
            if (rbProcRegistros.Checked)
                CarregaCampos_ManutencaoRegistros(tipoManutencaoRegistros.ProcessamentoRegistros);
        }

    }
}
