/*
 * Handles the certificate grid's button columns and the tax search for sold products. A click in
 * column 8 runs a blocking status query for the row's branch and shows the reply, while column 9
 * opens a configuration dialog for that branch. The tax search builds one SQL text from the date
 * range, branch and optional product code. It joins that branch's monthly sales log to the same
 * month's archive table and fills DtgItens with one row per product and tax code. Before the rows
 * are filled, the grid's tax combo column is given the list of all "code-description" entries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using GalnoNor;
using ZenriVan;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace CydeRo
{
    public partial class FrmPainel
    {
        /// <summary>
        /// Dispatches clicks on the certificates grid by column index, so reordering grdCerts
        /// columns changes which action runs. Any exception closes the wait message and reports a
        /// query error.
        /// </summary>
        private void grdCerts_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView d = (DataGridView)sender;
            string pRetorno = "";
            try
            {
                // Header clicks arrive with RowIndex -1 and are ignored, as are clicks on
                // non-button columns.
                if (d.Columns[e.ColumnIndex] is DataGridViewButtonColumn && e.RowIndex >= 0)
                {
                    if (e.ColumnIndex == 8)
                    {
                        int filial = Convert.ToInt32(grdCerts["g_filial", e.RowIndex].Value);
                        // The wait message must be shown and painted (Refresh) before WsStatusWS,
                        // because that call blocks the UI thread until the service answers.
                        clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...");
                        Refresh();
                        // pRetorno is filled through the ref parameter; an empty string after the
                        // call is treated as no answer from the service.
                        clsGeralPainel.WsStatusWS(ref pRetorno, filial);
                        if (string.IsNullOrEmpty(pRetorno))
                        {
                            txtResult.Text = "Não houve retorno do serviço do WSLinear.";
                            MessageBox.Show(this, "Não foi possível consultar o Status da Sefaz!", "Status Sefaz", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        else
                        {
                            txtResult.Text = pRetorno;
                            MessageBox.Show(this, pRetorno, "Status Sefaz", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        // Closes the wait message on both the empty and the non-empty outcome; the
                        // catch block does the same when the query throws.
                        clsGeralPainel.FecharAguarde = true;
                    }
                    else if (e.ColumnIndex == 9)
                    {
                        int filial = Convert.ToInt32(grdCerts["g_filial", e.RowIndex].Value);
                        // The dialog receives the row's branch number and is disposed by the using
                        // block after it closes.
                        using (CydeRo.Forms.frmConfigSGR frm = new CydeRo.Forms.frmConfigSGR(filial))
                        {
                            frm.ShowDialog();
                        }
                    }
                }

            }
            catch (Exception)
            {
                clsGeralPainel.FecharAguarde = true;
                txtResult.Text = "Ocorreu um erro na rotina ao realizar a consulta, verifique.";
                MessageBox.Show(this, "Ocorreu um erro na rotina ao realizar a consulta, verifique.", "Status Sefaz", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Validates the date range and branch, then queries the monthly log and archive tables and
        /// lists each product with the tax code it was sold under. Errors, including a non-numeric
        /// product code, are only logged, and by then the grid may already be cleared.
        /// </summary>
        private void btnPesquisarTrib_Click(object sender, EventArgs e)
        {
            try
            {
                string db = "";
                string tabela = "";
                string csql = "";
                // Dates are compared without time, so an equal start and end date is accepted.
                if (Convert.ToDateTime(dtFimTrib.Text).Date < Convert.ToDateTime(dtIniTrib.Text).Date)
                {
                    MessageBox.Show(this, "Data FIM não pode ser menor que a data INÍCIO.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                // Month and year are checked separately because the tables are per month:
                // 10/01/2023 to 20/01/2024 passes the month check but is stopped by the year
                // check.
                if(Convert.ToDateTime(dtFimTrib.Text).Date.Month != Convert.ToDateTime(dtIniTrib.Text).Date.Month)
                {
                    MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                if (Convert.ToDateTime(dtFimTrib.Text).Date.Year != Convert.ToDateTime(dtIniTrib.Text).Date.Year)
                {
                    MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                if (cboFilialTrib.Text == "")
                {
                    MessageBox.Show(this, "É necessário selecionar uma Filial.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                // Each tax entry is built as the code right-padded to 3 characters, a dash, then
                // the description, e.g. code "T1" gives "T1 -" plus the description. The query
                // below formats lv.tributo the same way.
                DataTable dt = BaseModel.ExecutaQueryDT("select concat(RPAD(codpdv,3,' '),'-',descricao) as codpdv from icms");
                List<string> trib = Util.AddToList(dt);
                DtgItens.Rows.Clear();
                // Table names come from the branch and the start date: branch 7 with a start in
                // March 2024 gives Log007venda0324 and wslinear0324_arqs.
                tabela = "Log" + Convert.ToInt32(cboFilialTrib.Text).ToString("000") + "venda" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy");
                db = "wslinear" + Convert.ToDateTime(dtIniTrib.Text).ToString("MMyy") + "_arqs";
                csql = "SELECT es1p.es1_desc, lv.codprod,CONCAT(RPAD(lv.tributo,3,' '),'-', icms.descricao) AS tributo ";
                csql = csql + "FROM " + tabela + " lv ";
                csql += "left outer join es1p ON es1p.es1_cod = lv.codprod ";
                csql += "LEFT OUTER JOIN icms ON lv.tributo = icms.codpdv ";
                // Only log lines whose receipt, till and date match a row in the monthly archive
                // table are kept.
                csql = csql + "inner JOIN " + db + " ws ON ws.rv = lv.cupom AND ws.caixa = lv.caixa AND ws.`data` = lv.data ";
                // Archive rows with status 9, 3 or 5 are the only ones counted; the date range is
                // inclusive and sent as yyyy-MM-dd text.
                csql = csql + "WHERE(ws.status_arq = 9 OR ws.status_arq = 3 OR ws.status_arq = 5) AND lv.data between '" + Convert.ToDateTime(dtIniTrib.Text).ToString("yyyy-MM-dd") + "' AND '" + Convert.ToDateTime(dtFimTrib.Text).ToString("yyyy-MM-dd") + "'";
                // The product filter is applied only when the box has text. Convert.ToInt64 throws
                // on non-digits, which ends the search in the catch block.
                if(txtCodProd.Text.Trim()!="")
                {
                    csql = csql + "and codprod = " + Convert.ToInt64(txtCodProd.Text.Trim()).ToString() + " ";
                }
                // Grouping by product and tax code leaves one row per distinct pair, so a product
                // sold under two tax codes appears twice.
                csql += "GROUP BY lv.codprod, lv.tributo ";
                csql += "ORDER BY lv.codprod";
                // The combo column's DataSource is set after the query and before rows are added,
                // so the cell values can match entries in the list.
                DataTable dtI = BaseModel.ExecutaQueryDT(csql);
                ((DataGridViewComboBoxColumn)DtgItens.Columns[3]).DataSource = trib;
                foreach (DataRow dr in dtI.Rows)
                {
                    DataGridViewRow n = new DataGridViewRow();
                    n.CreateCells(DtgItens);
                    // Product codes are zero-padded to 7 digits, e.g. 123 shows as 0000123.
                    n.Cells[DtgItens.Columns["codprod"].Index].Value = Convert.ToInt64(dr["codprod"]).ToString("0000000");
                    n.Cells[DtgItens.Columns["descricao"].Index].Value = dr["es1_desc"];
                    n.Cells[DtgItens.Columns["tributolog"].Index].Value = dr["tributo"];
                    DtgItens.Rows.Add(n);
                }
            } catch(Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + "//" + ex.StackTrace, "FrmPainel", "btnPesquisarTrib_Click");
            }
        }
    }
}
