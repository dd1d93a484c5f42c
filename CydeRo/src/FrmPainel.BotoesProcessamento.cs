/*
 * Footer button handlers for the panel's processing tab. One handler asks the CydeRo service,
 * through clsGeralPainel.WsProcessarPendentes, to process pending records. The other runs record
 * maintenance locally after validating the form. Both refuse CFe-issuing companies, using the
 * shared Util._validaEmpCFe value.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        #region Processamento - Botões do Rodapé
        private void btnProcPendMysql_Click(object sender, EventArgs e)
        {
            object response_http = null;
            object error = null;

            // Reads Util._validaEmpCFe as it already stands; unlike the other handler, it does not
            // refresh it from a branch selection first.
            if (Util._validaEmpCFe == (int)CodigoModelo.CFe)
            {
                MessageBox.Show("Acesso não permitido para empresas emissoras de CFe.", "Pendente de Processamento", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }

            Model.clsGeralPainel.WsProcessarPendentes(ref response_http, ref error, "XML_PROCESSAR_PEND_PROC");
            // Any returned cStat is treated as a failure. A null response, or one without cStat,
            // falls through to the "command sent" confirmation.
            if (response_http != null && ((dynamic)response_http).cStat != null)
            {
                #region Monta retorno de resposta
                txtResult.Text = "Não foi possível executar o comando.\n" + "Retorno: " + ((dynamic)response_http).cStat + " - " + ((dynamic)response_http).xMotivo;
                MessageBox.Show(
                    "Não foi possível executar o comando.\n" +
                    "Retorno: " + ((dynamic)response_http).cStat + " - " + ((dynamic)response_http).xMotivo,
                    "Painel CydeRo",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                );
                #endregion
            }
            else
            { 
                MessageBox.Show(
                    "Um comando para execução do processamento de 'Pendentes de Processamento', foi enviado ao Serviço CydeRo.",
                    "Painel CydeRo",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                ); 
            }            
        }

        private void btnProcProcessar_Click(object sender, EventArgs e)
        {
            try
            {
                string msgAviso = "";
                string sql = "";

                // The CFe and concurrency checks apply only when the records option is selected;
                // other modes go straight to validation.
                if (rbProcRegistros.Checked == true)
                {
                    Util.VerificaEmpCFe(this.cboFilialProc.Text);

                    if (Util._validaEmpCFe == (int)CodigoModelo.CFe)
                    {
                        MessageBox.Show("Acesso não permitido para empresas emissoras de CFe.", "Processamento de Registros", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        return;
                    }

                    // Row 1 of wslinear_processamento_dados tracks the automatic run. A value of 2
                    // is treated as an automatic run already in progress by LinearMonitor.
                    if (Convert.ToInt16(DBHelper.LerNome("wslinear_processamento_dados", "processamento_id = " + 1, "processamento_executado", "N")) == 2)
                    {
                        if (MessageBox.Show("Há um processamento automático já sendo executado pelo LinearMonitor. Deseja realmente continuar a execução?", "Processamento de Registros", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.Yes)
                        {
                            // If the user confirms, the flag is reset to 0 and
                            // executarManutencaoRegistros is cleared before the manual run
                            // proceeds.
                            sql = "update wslinear_processamento_dados set processamento_executado = 0 where processamento_id = " + 1;
                            BaseModel.ExecutaQuery(sql);
                            executarManutencaoRegistros = false;
                        }
                        else
                            return;
                    }
                }

                // Execution stops without a message here if validation fails, so
                // ManutencaoRegistros_ValidarCampos is expected to report the problem itself.
                if (!ManutencaoRegistros_ValidarCampos())
                    return;

                ManutencaoRegistros_Executar();
            }
            catch (Exception ex)
            {
                // Any exception from the checks, the query or the execution ends up here, shown
                // with its message and stack trace.
                MessageBox.Show(this, "Falha ao realizar o processamento, erro: " + ex.Message + " / " + ex.StackTrace);
            }
        }
        #endregion Processamento - Botões do Rodapé
    }
}
