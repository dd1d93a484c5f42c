/*
 * Runs the panel's automatic processing jobs and supports its other screens. The run button reads
 * the job type, dates and branch from the form, checks them, and asks for a password derived from
 * the current date before it calls ProcessamentosAutomaticos.ExecutarProcessamento and shows the
 * returned message. Other helpers check the analytic panel's date range, build a branch and
 * register filter string, test a status row in wslinear_processamento, and send rows to
 * ThRecriarArquivosNFCe in pages, one page after another.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using System.Threading.Tasks;
using EvneNex.DB;
using EvneNex;
using Util = EvneNex.Util;
using EvneNex.Model;
using System.Media;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        private void btnProcExecutar_Click(object sender, EventArgs e)
        {
            try
            {
                int tipo;

                string msg = "";

                string dtinicio = "";

                string dtfinal = "";

                if (!string.IsNullOrEmpty(cboProcTipos.Text))
                {
                    // The combo index is zero-based but the cast to TipoProcAutomatico is
                    // one-based, so the first item becomes type 1; the combo order must match the
                    // enum order.
                    tipo = cboProcTipos.SelectedIndex + 1;

                    // If either picker is hidden, both dates stay empty strings and are passed on
                    // that way.
                    if (dtProcInicial.Visible && dtProcFim.Visible)
                    {
                        dtinicio = Convert.ToDateTime(dtProcInicial.Text).ToString("yyyy-MM-dd");
                        dtfinal = Convert.ToDateTime(dtProcFim.Text).ToString("yyyy-MM-dd");
                    }

                    // Field validation runs only while the branch combo is visible; when it is
                    // hidden the job runs with no check here and with branch 0.
                    if (cboProcFilial.Visible && !CydeRo.Model.ProcessamentosAutomaticos.ValidaCampos((CydeRo.Model.ProcessamentosAutomaticos.TipoProcAutomatico)tipo, cboProcFilial.Text, dtinicio, dtfinal))
                        return;

                    //Inserir senha
                    dynamic objeto = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");

                    string titulo = "Para Continuar, é necessário informar a Senha Linear. A senha é obrigatória.";
                    string senhatitulo = "WSLinear";

                    // The expected password depends only on today's date: DateTime.Now is turned
                    // into a "dd-MM-yyyy" string and parsed back, which drops the time of day.
                    // That parse uses the current culture.
                    string senhaLinear = objeto.Licenca.SenhaLinear(Convert.ToDateTime(DateTime.Now.ToString("dd-MM-yyyy")));
                    string senha = "";

                    // On a machine whose name contains "desenv", the password is filled in and
                    // added to the dialog title, so the input box below is skipped.
                    if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
                    {
                        senha = senhaLinear;
                        senhatitulo = senhatitulo + " " + senhaLinear;
                    }

                    // If the user cancels the input box, nothing more happens and no message is
                    // shown.
                    if (senha != "" || clsGeralPainel.InputBox(senhatitulo, titulo, ref senha, true) == DialogResult.OK)
                    {
                        // The comparison ignores case on both sides.
                        if (senha.ToLower() == senhaLinear.ToLower())
                        {
                            try
                            {
                                int loja = cboProcFilial.Visible == false ? 0 : Convert.ToInt32(cboProcFilial.Text);

                                msg = "";
                                txtRetornoProc.Text = "";
                                clsGeralPainel.MensagemAguarde(this, "Aguarde, Executando Processamento...");
                                CydeRo.Model.ProcessamentosAutomaticos.ExecutarProcessamento(ref msg, (CydeRo.Model.ProcessamentosAutomaticos.TipoProcAutomatico)tipo, DlgAbrir, loja, dtinicio, dtfinal);
                                // FecharAguarde is also set in the catch below, so the wait
                                // message from MensagemAguarde is handled the same way whether the
                                // job succeeds or fails.
                                clsGeralPainel.FecharAguarde = true;
                                txtRetornoProc.Text = msg;
                                txtRetornoProc.Refresh();
                                this.Refresh();
                            }
                            catch (Exception ex)
                            {
                                clsGeralPainel.FecharAguarde = true;
                                // msg is passed by ref, so after an exception the box shows
                                // whatever text ExecutarProcessamento had put there before it
                                // failed.
                                txtRetornoProc.Text = msg;
                                MessageBox.Show("Ocorreu um erro ao realizar o processamento: " + ex.Message + " / " + ex.StackTrace, "Execução de Processamento", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                        else
                        {
                            MessageBox.Show(this, "Atenção, a Senha Linear digitada não é válida!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
            }
            catch (Exception erro)
            {
                // This outer handler catches failures before the job starts, such as date
                // conversion or the password object call.
                MessageBox.Show("Falha ao executar processamento: " + erro.Message + " / " + erro.StackTrace, "Execução de Processamento", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// The checks run in order. The first one that fails shows a warning, moves focus to the
        /// control at fault, and makes the method return false. The method returns true only when
        /// all checks pass.
        /// </summary>
        private bool ValidarCampos_PainelAnalitico()
        {
            //data
            if (!Util.IsDate(Convert.ToDateTime(dtInicioAnalitico.Text).ToString("yyyy-MM-dd")))
            {
                MessageBox.Show("Data de início não é uma data válida, verifique.", "Painel Analítico", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicioAnalitico.Focus();
            }
            else if (!Util.IsDate(Convert.ToDateTime(dtFimAnalitico.Text).ToString("yyyy-MM-dd")))
            {
                MessageBox.Show("Data final não é uma data válida, verifique.", "Painel Analítico", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtFimAnalitico.Focus();
            }
            else if (Convert.ToDateTime(dtInicioAnalitico.Text) > Convert.ToDateTime(dtFimAnalitico.Text))
            {
                MessageBox.Show("Data de início não pode ser maior que a data final, verifique.", "Painel Analítico", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicioAnalitico.Focus();
            }
            else if (Convert.ToDateTime(dtInicioAnalitico.Text).ToString("MMyyyy") != Convert.ToDateTime(dtFimAnalitico.Text).ToString("MMyyyy"))
            {
                MessageBox.Show("As datas devem ser do mesmo mês e ano, verifique.", "Painel Analítico", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                dtInicioAnalitico.Focus();
            }
            //filial
            else if (string.IsNullOrEmpty(cboFilialAnalitico.Text))
            {
                MessageBox.Show("Filial não Informada, verifique.", "Painel Analítico", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                cboFilialAnalitico.Focus();
            }
            else
            {
                return true;
            }


            return false;
        }
		
		/// <summary>
		/// The filter is rebuilt from scratch on each call. With branch 5 and registers 1 and 3
		/// checked, the result is " loja = 5 and  caixa in(1,3)". With nothing chosen, it is an
		/// empty string.
		/// </summary>
		private void GerarFiltro(ref string sfiltro)
        {
            sfiltro = string.Empty;

            string filial = string.Empty;
            string caixa = string.Empty;

            if (this.cboFilialProc.Text != "")
            {
                // The branch text goes through Convert.ToInt32, so text that is not a number
                // throws instead of reaching the SQL fragment.
                filial = " loja = " + Convert.ToInt32(this.cboFilialProc.Text).ToString();
            }

            if (this.chkProcCaixas.CheckedItems.Count > 0)
            {
                foreach (object item in this.chkProcCaixas.CheckedItems)
                {
                    if (item.ToString() != "")
                    {
                        // The comma goes only between values, so the list never starts with one.
                        if (caixa.Trim() != "")
                            caixa += "," + Convert.ToInt32(item).ToString();
                        else
                            caixa = caixa + Convert.ToInt32(item).ToString();
                    }
                }

                if (caixa != "")
                    caixa = " caixa in(" + caixa + ")";
            }

            if (filial != "")
                sfiltro = filial;

            if (caixa != "")
            {
                if (filial != "")
                    sfiltro = sfiltro + " and ";

                sfiltro = sfiltro + caixa;
            }
        }

        private bool VerificarCancelProcesso()
        {
            try
            {
                // Any row with processamento_id 3 and status 2 makes this true. Any exception,
                // including one from the lookup, gives false.
                if (Convert.ToInt16(DBHelper.LerNome("wslinear_processamento", "processamento_id = 3 AND status = 2", "COUNT(id) AS total", "N", "", "", null)) > 0)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                return false;
            }
        }
		
		private async Task<bool> ProcessarPaginasXMLAsync(List<WSRow> allRows, List<WSRow> dtrowsErro, int tamanhoPagina = 1000)
        {
            try
            {
                bool algumErro = false;
                int total = allRows.Count;
                // The page count is rounded up: 2500 rows with pages of 1000 give 3 pages of 1000,
                // 1000 and 500. An empty list gives 0 pages and a result of true.
                int paginas = (int)Math.Ceiling((double)total / tamanhoPagina);

                for (int i = 0; i < paginas; i++)
                {
                    var paginaAtual = allRows.Skip(i * tamanhoPagina).Take(tamanhoPagina).ToList();

                    try
                    {
                        // Each page runs on a thread-pool thread, but it is awaited before the
                        // next page starts, so pages never run at the same time.
                        bool ret = await Task.Run(() => ThRecriarArquivosNFCe(paginaAtual, ref dtrowsErro));

                        if(ret == false) 
                        {
                            algumErro = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failing page is logged with its one-based number, and the loop goes on
                        // with the next page, so one bad page does not stop the rest.
                        Util.CriarLog($"Erro ao exportar página (Paginação) {i + 1}: {ex.Message}", "FrmPainel", "ProcessarPaginasXMLAsync");
                        algumErro = true;
                    }
                }

                // The result is true only if every page returned true and none threw.
                return !algumErro;
            }
            catch (Exception erro)
            {
                Util.CriarLog("Erro: " + erro.Message, "FrmPainel", "ProcessarPaginasXMLAsync", false, true);
                return false;
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The components container is released only on an explicit dispose, not from a
            // finalizer path; the base class then releases the form itself.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
