/*
 * Backs a maintenance screen for sales tax codes on the FrmPainel form. A digits-only filter
 * guards the product code box. The update handler asks for confirmation and a daily password, then
 * rewrites the tax code in the branch's monthly sales log for each grid product whose files have a
 * listed status. The XML handler works on a pool thread: it gathers the receipts that contain the
 * grid's products, loads their file rows from the monthly WS table and sends them as a batch to be
 * recreated, while a wait message covers the work.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using EvneNex;
using EvneNex.Model;
using CydeRo.Model;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        private void txtCodProd_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Control characters stay allowed so Backspace and clipboard shortcuts still work; any
            // other non-digit key is swallowed.
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar))
            {
                //controlando para ser digitado apenas numeros
                e.Handled = true;
            }
        }

        /// <summary>
        /// Each grid row with a non-blank new tax code becomes one UPDATE; errors are only logged,
        /// with no message to the user.
        /// </summary>
        private void btnAtualizar_Click(object sender, EventArgs e)
        {
            try
            {
                dynamic class1 = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");
                // The expected password is computed by a late-bound COM object from today's date
                // alone, so it changes daily.
                string strSenhaLinear = (class1.Licenca.SenhaLinear(Convert.ToDateTime(DateTime.Now.ToString("dd-MM-yyyy"))));

                string msg = "Para Continuar, é necesário informar a Senha Linear. A senha é obrigatória.";
                string nome = "CydeRo";
                string chave = "";
                string sql = "";
                string tabelavenda = "";
                string tributoNovo = "";
                string tributoAtual = "";
                long prod = 0;

                bool bexec = false;

                // When the machine name contains "desenv", the input box opens pre-filled and its
                // title shows the password.
                if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
                {
                    chave = strSenhaLinear;
                    nome = nome + " " + strSenhaLinear;
                }

                if (MessageBox.Show(this, "Atenção, essa operação altera dados de REGISTRO DE VENDA. Deseja continuar?", "CydeRo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                {
                    // Cancelling the input box ends the handler without touching data.
                    if (clsGeralPainel.InputBox(nome, msg, ref chave, true, 0) == DialogResult.OK)
                    {
                        // The comparison ignores case.
                        if (chave.ToLower() != strSenhaLinear.ToLower())
                        {
                            MessageBox.Show(this, "Atenção, a senha digitada é inválida!", "CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return;
                        }
                    }
                    else
                        return;

                    // Both table names take the month and year of the start date only (branch 7
                    // gives "Log007venda" plus MMyy). A range that crosses a month still reads
                    // only the start month's tables.
                    tabelavenda = "Log" + Convert.ToInt32(cboFilialTrib.Text).ToString("000") + "venda" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy");
                    string tabelaws = "wslinear" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy") + "_arqs";

                    foreach (DataGridViewRow row in DtgItens.Rows)
                    {
                        // An empty tributo cell yields a blank code, and that row is then skipped.
                        if(row.Cells["tributo"].Value != null) 
                            tributoNovo = Util.Left(row.Cells["tributo"].Value.ToString(), 3);
                        else
                            tributoNovo = "";
                        tributoAtual = Util.Left(row.Cells["tributolog"].Value.ToString(), 3);

                        prod = Convert.ToInt64(row.Cells["codprod"].Value);

                        if (tributoNovo.Trim() != "")
                        {
                            sql = "UPDATE " + tabelavenda + " AS lv ";
                            //pegando os cupons que estão com os arquivos OK que estão no servidor WS
                            sql = sql + "left outer JOIN " + tabelaws + " ws ON ws.rv = lv.cupom AND ws.caixa = lv.caixa AND ws.`data` = lv.data ";
                            // Backslashes and single quotes are doubled so the value stays inside
                            // its MySQL string literal.
                            sql = sql + "SET tributo = '" + tributoNovo.Replace("\\", "\\\\").Replace("'", "''") + "' ";
                            // Because the WHERE tests ws.status_arq, log rows with no matching WS
                            // row compare against NULL and are left unchanged despite the outer
                            // join. Only rows still carrying the old code (tributolog) change.
                            sql = sql + "WHERE lv.codprod = " + prod.ToString() + " and lv.tributo = '" + tributoAtual.Replace("\\", "\\\\").Replace("'", "''") + "' AND(ws.status_arq = 9 OR ws.status_arq = 3 OR ws.status_arq = 5) AND lv.data between '" + Convert.ToDateTime(dtIniTrib.Text).ToString("yyyy-MM-dd") + "' AND '" + Convert.ToDateTime(dtFimTrib.Text).ToString("yyyy-MM-dd") + "'";
                            BaseModel.ExecutaQuery(sql);

                            // The flag records that an UPDATE was issued, not that any row was
                            // changed.
                            bexec = true;
                        }
                    }
                    if(bexec) MessageBox.Show(this, "As alterações foram executadas!!!", "CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    else MessageBox.Show(this, "Nenhuma alteração fo1 executada!!!", "CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                    // Re-runs the search so the grid shows the updated codes.
                    btnPesquisarTrib_Click(null, null);
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + "//" + ex.StackTrace, "FrmPainel", "btnAtualizar_Click");
            }
        }

        private async void btnGerarXMLs_Click(object sender, EventArgs e)
        {
            // The batch is not started while the contingency/pending send flag is set.
            if (!clsgeralpainel.bContPend_Exec)
            {
                clsGeralPainel.MensagemAguarde(this, "Aguarde, Enviados dados dos XML para recriar no Servidor CydeRo...", 0);               
                // Runs the query and send work on a pool thread so the form stays responsive while
                // the wait message shows.
                bool ret = await Task.Run(() => Enviar_Lote_XMLs_Tributacao());
                // Keeps the wait message up two more seconds on the UI thread before it is closed.
                Thread.Sleep(2000);
                // Sets the shared flag that tells the wait message to close.
                clsGeralPainel.FecharAguarde = true;
            }
            else{
                MessageBox.Show(this, "Atenção, existe um processamento de Envio de Contingências e Pendentes em execução! Aguarde alguns minutos e tente novamente!", "CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

        }

        /// <summary>
        /// Returns true once the lists are built and any send is attempted, whether or not files
        /// were found; returns false only when an exception reaches the outer catch.
        /// </summary>
        private bool Enviar_Lote_XMLs_Tributacao()
        {
            string sql = "";
            string prodIN = "";
            long prod = 0;
            DataTable dtNota = null;
            DataTable dtWs = null;
            object output = null;
            object exception = null;

            try
            {
                string NomeTabelaLog = "";
                string NomeTabelaWS = "";
                sql = "";
                prodIN = "";
                prod = 0;
                string dataIni = "";
                string dataFim = "";

                //passando campos da tela para variaveis
                this.Invoke((MethodInvoker)delegate
                {
                    NomeTabelaLog = "Log" + Convert.ToInt32(cboFilialTrib.Text).ToString("000") + "venda" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy");
                    NomeTabelaWS = "wslinear" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy") + "_arqs";
                    dataIni = Convert.ToDateTime(dtIniTrib.Text).ToString("yyyy-MM-dd");
                    dataFim = Convert.ToDateTime(dtFimTrib.Text).ToString("yyyy-MM-dd");
                });

                dtNota = null;//cupom que contém os produtos selecionadas para recriação
                dtWs = null;
                output = null;
                exception = null;

                foreach (DataGridViewRow row in DtgItens.Rows)
                {
                    prod = Convert.ToInt64(row.Cells["codprod"].Value);
                    // A comma goes before every product except the first, so products 10 and 25
                    // give "10,25".
                    if (prodIN.Trim() != "")
                        prodIN += ",";
                    prodIN += prod.ToString();
                }

                List<WSRow> lstArqsXMLp = new List<WSRow>();
                //pegando notas que tem produtos parametrizados para tributaçaõ
                sql = "SELECT DATA, cupom, caixa ";
                sql = sql + "FROM " + NomeTabelaLog + " lv ";
                sql = sql + "WHERE lv.codprod IN(" + prodIN + ") AND lv.data between '" + dataIni + "' AND '" + dataFim + "'";
                // Grouping by date and cupom means each receipt appears once, even when several
                // selected products are on it.
                sql += "GROUP BY DATA, cupom";
                dtNota = BaseModel.ExecutaQueryDT(sql);

                //nessa parte você vai carregar as notas do WS( Arquivos que estão no ws)                                       
                foreach (DataRow row in dtNota.Rows)
                {
                    // aqui vai buscar somente os xmls com STATUS_ARQ = 9 ou STATUS_ARQ = 3
                    sql = "select * from " + NomeTabelaWS + " where data = '" + Convert.ToDateTime(row["data"]).ToString("yyyy-MM-dd") + "' and rv = " + Convert.ToInt64(row["cupom"]).ToString() + " and Caixa = " + Convert.ToInt64(row["caixa"]).ToString() + " and (status_arq = 9 or status_arq = 3)";
                    // One query per receipt matches date, receipt number and register. Only
                    // statuses 9 and 3 are picked here, while the update also accepts 5.
                    dtWs = BaseModel.ExecutaQueryDT(sql);

                    foreach (DataRow rowps in dtWs.Rows)
                    {
                        // A bad WS row is logged and skipped, and the other rows still load. The
                        // failure also closes the wait message early.
                        try
                        {
                            WSRow arqs = new WSRow();
                            arqs.strDataRec = rowps["data"].ToString();
                            arqs.StrChaveNFe = rowps["chavenfe"].ToString();
                            arqs.nCaixa = Convert.ToInt32(rowps["caixa"]);
                            arqs.nStatus = Convert.ToInt32(rowps["status_arq"]);
                            arqs.StrProtocoloNFCe = rowps["wsnprot_trans"].ToString();
                            arqs.nLojaNFCe = Convert.ToInt32(rowps["loja"]);
                            arqs.iSerieNFCe = Convert.ToInt32(rowps["serie"]);
                            arqs.lNumNFCe = Convert.ToInt32(rowps["num_nfce"]);
                            arqs.lNRV = Convert.ToInt32(rowps["rv"]);
                            arqs.n_cStat = rowps["wscstat"].ToString();
                            arqs.Status_arq = Convert.ToInt32(rowps["status_arq"]);
                            arqs.iTipoArq = Convert.ToInt32(rowps["tipo_arq"]);
                            lstArqsXMLp.Add(arqs);
                        }
                        catch (Exception ex)
                        {
                            clsGeralPainel.FecharAguarde = true;
                            Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "btnGerarXMLs_Click", false, true);
                        }
                    }
                }

                //enviando os arquivos para recriação
                if (lstArqsXMLp.Count > 0)
                    clsGeralPainel.Enviar_Lote_XMLs_Recriar_Tributacao(lstArqsXMLp, ref output, ref exception);

                return true;
           }
            catch (Exception ex)
            {
                // Logged under the button handler's name.
                Util.CriarLog("Erro: " + ex.Message + "//" + ex.StackTrace, "FrmPainel", "btnGerarXMLs_Click");
                return false;
            }

        }

    }
}
