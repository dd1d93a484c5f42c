/*
 * Builds the SQL text behind the panel's two grids from the filter controls, and fills the
 * integration grid from a query result. RetornaFiltroSQLPainel reads the date, status, type,
 * branch, till and document filters and checks the date range. It then appends one " and …" clause
 * per filled filter to a query on a month-specific wsLinear table, runs it into dtPages and
 * returns the SQL text. RetornaFiltroSQLIntegracao builds a similar query on integracao_logs but
 * only returns the text, which AtualizaPainelIntegracao runs and loads into dtgIntegracao through
 * Invoke. Both builders share the branch list controls, quote text values through EscapaValorSQL,
 * and return an empty string when validation fails or an exception is caught.
 */
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;
using EvneNex.Entities.Vendas;
using System;
using System.Data;
using System.Windows.Forms;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// retorna o sql do datagrid
        /// </summary>
        private string RetornaFiltroSQLPainel()
        {
            // Each filter part starts empty and a zero or empty value later means "no clause", so
            // an untouched control never narrows the query.
            string condicao = "";
            string filtro_tipoarq = "";
            string filtro_statusarq = "";
            int caixa = 0;
            string str_filial = "";
            int rv = 0;
            long nfce = 0;
            long nfcefinal = 0;
            string cpfcnpj = "";
            string chave = "";
            int registros = 0;
            string sql_filtro = "";
            // The table name is "wsLinear" plus the two-digit month and two-digit year of the
            // start date plus "_arqs", so each month-year is queried in its own table.
            wsLinear_arqs w = new wsLinear_arqs();
            string Tabela_WsLinear = "wsLinear" + Convert.ToDateTime(cboData.Text).ToString("MMyy") + "_arqs";

            // The MMyy strings are compared, so CriarTabelaWsLinear is called only when the
            // selected month or year differs from the current one. This call runs before the
            // period checks and outside the try, so an unparsable cboData text throws to the
            // caller rather than being caught below.
            if (
                Convert.ToDateTime(cboData.Text).ToString("MMyy") != DateTime.Now.ToString("MMyy")
            ) {
                w.CriarTabelaWsLinear(Convert.ToDateTime(cboData.Text));
            }

            try {
                // A period must stay inside one month and one year because the query reads a
                // single monthly table named from the start date.
                if (chkPeriodo.Checked) {
                    if (Convert.ToDateTime(cboDataFim.Text).Date < Convert.ToDateTime(cboData.Text).Date) {
                        MessageBox.Show(this, "Data FIM não pode ser menor que a data INÍCIO.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return "";
                    }

                    // Month and year are checked separately: two dates in the same month number
                    // but different years pass this test and are stopped by the next one.
                    if (Convert.ToDateTime(cboDataFim.Text).Date.Month != Convert.ToDateTime(cboData.Text).Date.Month) {
                        MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return "";
                    }

                    if (Convert.ToDateTime(cboDataFim.Text).Date.Year != Convert.ToDateTime(cboData.Text).Date.Year) {
                        MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return "";
                    }
                }

                // Checked status values are OR-ed together. Value 8 selects rows with nfedevol
                // above zero, and any other value selects rows with nfedevol zero and that
                // status_arq, so the two kinds never overlap. For example, 1 and 8 checked give "(
                // (nfedevol = 0 and status_arq = 1) or  (nfedevol > 0 ))".
                foreach (ClsItemData item in chkStatusArq.CheckedItems) {
                    if (filtro_statusarq.Trim() != "")
                        filtro_statusarq += " or ";

                    if (Convert.ToInt32(item.Valor) == 8) {
                        filtro_statusarq += " (nfedevol > 0 )";
                    }
                    else {
                        filtro_statusarq += " (nfedevol = 0 and status_arq = " + item.Valor + ")";
                    }
                }

                if (filtro_statusarq.Trim() != "")
                    condicao = string.Format("({0})", filtro_statusarq);

                filtro_tipoarq = "";
                // Checked file types become one parenthesised OR group; with none checked, no type
                // clause is added.
                foreach (ClsItemData item in chkTipoArq.CheckedItems) {
                    if (filtro_tipoarq.Trim() != "")
                        filtro_tipoarq += " or ";

                    filtro_tipoarq += " tipo_arq = " + item.Valor;
                }

                if (filtro_tipoarq.Trim() != "")
                    filtro_tipoarq = string.Format("({0})", filtro_tipoarq);

                // "0" stands for "no branch filter". It is used when the all-branches box is
                // checked or when no branch in the list is checked. Otherwise the checked item
                // texts are joined, so items 1 and 3 give "1,3" and later " and loja in (1,3)".
                if (chkFilial.Checked)
                    str_filial = "0";
                else {
                    str_filial = "";
                    for (int i = 0; i <= chkFilialList.Items.Count - 1; i++) {
                        if (chkFilialList.GetItemChecked(i)) {
                            if (str_filial != "")
                                str_filial = str_filial + ",";

                            str_filial = str_filial + chkFilialList.Items[i].ToString();
                        }
                    }
                    if (str_filial == "")
                        str_filial = "0";
                }

                // These Convert calls throw on non-numeric text; the catch below then turns the
                // status image red and the method returns "".
                if (cboCaixa.Text != "")
                    caixa = Convert.ToInt32(cboCaixa.Text);
                else
                    caixa = 0;

                if (txtRV.Text != "")
                    rv = Convert.ToInt32(txtRV.Text);
                else
                    rv = 0;

                if (txtNFCe.Text != "")
                    nfce = Convert.ToInt64(txtNFCe.Text);
                else
                    nfce = 0;
                if (txtNFCeF.Text != "")
                    nfcefinal = Convert.ToInt64(txtNFCeF.Text);
                else
                    nfcefinal = 0;

                if (txtCPFCNPJ.Text != "")
                    cpfcnpj = txtCPFCNPJ.Text;
                else
                    cpfcnpj = "";

                chave = txtChave.Text;

                // Only the record count is checked with IsNumeric first, so bad text there falls
                // back to 0, meaning no row limit.
                if (Util.IsNumeric(txtRegistros.Text))
                    registros = Convert.ToInt32(txtRegistros.Text);
                else
                    registros = 0;

                // Every clause starts with " and " because it is appended after the fixed date
                // condition in the WHERE part.
                if (filtro_tipoarq.Trim() != "")
                    sql_filtro = sql_filtro + " and " + filtro_tipoarq;

                if (condicao.Trim() != "")
                    sql_filtro = sql_filtro + " and " + condicao;

                if (str_filial != "0")
                    sql_filtro = sql_filtro + " and loja in (" + str_filial + ")";

                if (caixa != 0)
                    sql_filtro = sql_filtro + " and caixa =" + caixa.ToString();

                if (rv != 0)
                    sql_filtro = sql_filtro + " and rv =" + rv.ToString();

                // A start number alone gives an equality match, and both numbers give an inclusive
                // BETWEEN. A final number with no start number adds no clause.
                if (nfce != 0 && nfcefinal == 0)
                    sql_filtro = sql_filtro + " and num_nfce =" + nfce.ToString();

                if (nfce != 0 && nfcefinal != 0)
                    sql_filtro = sql_filtro + " and num_nfce BETWEEN " + nfce.ToString() + " AND " + nfcefinal.ToString();
             
                // Key and CPF/CNPJ are the only free-text values here, so they are quoted and
                // passed through EscapaValorSQL.
                if (chave != "")
                    sql_filtro = sql_filtro + " and chaveNFe = '" + EscapaValorSQL(chave) + "'";

                if (cpfcnpj != "")
                    sql_filtro = sql_filtro + " and cpfcnpj = '" + EscapaValorSQL(cpfcnpj) + "'";
                
                // Converting to int and back means only a whole number reaches the SQL; other text
                // throws into the catch.
                if (txtcStat.Text != "")
                    sql_filtro = sql_filtro + " and wscstat = " + Convert.ToInt32(txtcStat.Text).ToString();

                // Pending GED means rows with idGED zero or below whose status_arq is 1, 2 or 4.
                if (chkPendGED.Checked)
                    sql_filtro += " and idGED <= 0 and status_arq in (1,2,4)";
         
                string dt = "";                
                // With a period the rows come in ascending date and time order; for a single day
                // they come newest time first.
                if (chkPeriodo.Checked) {
                    dt = "SELECT '1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod  FROM "
                        + Tabela_WsLinear + " ws where data between '"
                        + Convert.ToDateTime(cboData.Text).ToString("yyyy-MM-dd") + "' and '"
                        + Convert.ToDateTime(cboDataFim.Text).ToString("yyyy-MM-dd") + "'" + sql_filtro +
                        " order by data, hora";
                }
                else {
                    // With a record count, the inner query keeps the newest N rows of the day
                    // (LIMIT N after sorting by hora descending). The outer query then sorts those
                    // rows by date ascending and time descending.
                    if (registros > 0) {
                        dt = "SELECT '1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod  FROM ("
                             + "SELECT '1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod  FROM "
                             + Tabela_WsLinear + " ws where data = '"
                             + Convert.ToDateTime(cboData.Text).ToString("yyyy-MM-dd") + "'" + sql_filtro + " ORDER BY data, hora desc LIMIT " + registros.ToString()
                             + ") as ws ";
                        dt = dt + "order by data asc, hora desc";
                    }
                    else {
                        dt = "SELECT '1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod  FROM "
                            + Tabela_WsLinear + " ws where data = '"
                            + Convert.ToDateTime(cboData.Text).ToString("yyyy-MM-dd") + "'" + sql_filtro +
                            " order by data, hora desc";
                    }
                }

                // The result is stored in dtPages for the caller, and the SQL text is returned so
                // the same query can be reused.
                this.dtPages = BaseModel.ExecutaQueryDT(dt);
                return dt;
            }
            catch (Exception ex) {
                // On any failure while building or running the query, the status image turns red
                // and the empty-string return below signals that no query was produced.
                Status_WSLinearArqs.Image = (System.Drawing.Image)global::CydeRo.Properties.Resources.Red_Button_WSLineararqs;
            }
            return "";
        }

        /// <summary>
        /// Builds the integration log query from the integration tab's controls and the branch list
        /// shared with the main panel. Unlike the panel query it checks only that the end date is
        /// not before the start date, since integracao_logs is a single table.
        /// </summary>
        private string RetornaFiltroSQLIntegracao()
        {
           
            string condicao = "";
            string str_filial = "0";
            string nome = "";
            string origem = "";
            string idOrigem = "";
            string sql = "";

            try
            {
                if (chkEntreDatas_int.Checked)
                {
                    if (Convert.ToDateTime(dtFinal_int.Text).Date < Convert.ToDateTime(dtIncio_int.Text).Date)
                    {
                        MessageBox.Show(this, "Data FIM não pode ser menor que a data INÍCIO.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return "";
                    }
                }
           
                // Same branch rule as the panel query: "0" means no Filial clause, otherwise the
                // checked item texts are joined by commas.
                if (chkFilial.Checked)
                    str_filial = "0";
                else
                {
                    str_filial = "";
                    for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
                    {
                        if (chkFilialList.GetItemChecked(i))
                        {
                            if (str_filial != "")
                                str_filial = str_filial + ",";

                            str_filial = str_filial + chkFilialList.Items[i].ToString();
                        }
                    }
                    if (str_filial == "")
                        str_filial = "0";
                }

                if (cboOrigem_int.Text != "")
                    origem = cboOrigem_int.Text;
                else
                    origem = "";

                if (cboNome_int.Text != "")
                    nome = cboNome_int.Text;
                else
                    nome = "";

                if (txtIDOrigem_int.Text != "")
                    idOrigem = txtIDOrigem_int.Text;
                else
                    idOrigem = "";

                // Origin, origin id and integration name are matched exactly, with quotes and
                // backslashes escaped first.
                if (str_filial != "0")
                    condicao = condicao + " and Filial in (" + str_filial + ")";
                if (origem != "")
                    condicao = condicao + " and origem = '" + EscapaValorSQL(origem) + "'";
                if (idOrigem != "")
                    condicao = condicao + " and id_origem = '" + EscapaValorSQL(idOrigem) + "'";
                if (nome != "")
                    condicao = condicao + " and nome_integracao = '" + EscapaValorSQL(nome) + "'";

                // With the range box checked the logs between both dates are selected; otherwise
                // only the start date's logs are, ordered by date and id.
                if (chkEntreDatas_int.Checked)
                {
                    sql = "select * from integracao_logs where data between '" + Convert.ToDateTime(dtIncio_int.Text).ToString("yyyy-MM-dd") + "' and '" + Convert.ToDateTime(dtFinal_int.Text).ToString("yyyy-MM-dd") + "'" +
                         condicao + " order by data, id";
                }
                else
                {
                    sql = "select * from integracao_logs where data = '" + Convert.ToDateTime(dtIncio_int.Text).ToString("yyyy-MM-dd") + "'" +
                          condicao + " order by data,id";
                }
                
                return sql;

            }
            catch (Exception ex)
            {
                // Errors are logged through Util.CriarLog with the form and method names, and ""
                // is returned.
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "RetornaFiltroSQLIntegracao");
            }
            return "";
        }

        /// <summary>
        /// Doubles each backslash first and then each single quote, so a value such as O'Brien
        /// becomes O''Brien inside the quoted literal. Backslashes go first so the quote step adds
        /// no backslashes that would be doubled again.
        /// </summary>
        private static string EscapaValorSQL(string valor)
        {
            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Returns a new, unattached grid with clones of every column and a copy of every row's
        /// cell values.
        /// </summary>
        public System.Windows.Forms.DataGridView CloneDataGrid(System.Windows.Forms.DataGridView mainDataGridView) {
            System.Windows.Forms.DataGridView clone = new System.Windows.Forms.DataGridView();
            if (clone.Columns.Count == 0) {
                foreach (System.Windows.Forms.DataGridViewColumn d in mainDataGridView.Columns) {
                    clone.Columns.Add(d.Clone() as System.Windows.Forms.DataGridViewColumn);
                }
            }

            System.Windows.Forms.DataGridViewRow row = new System.Windows.Forms.DataGridViewRow();
            for (int i = 0; i < mainDataGridView.Rows.Count; i++) {
                // Each row is cloned for its structure, and the values are then copied cell by
                // cell by position j, so the clone's cells hold the same values as the source row.
                row = ((System.Windows.Forms.DataGridViewRow)mainDataGridView.Rows[i].Clone());
                int j = 0;
                foreach (System.Windows.Forms.DataGridViewCell dc in mainDataGridView.Rows[i].Cells) {
                    row.Cells[j].Value = dc.Value;
                    j++;
                }
                clone.Rows.Add(row);
            }

            // Adding new rows is turned off after the rows are copied, so the clone shows no empty
            // entry row.
            clone.AllowUserToAddRows = false;
            clone.Refresh();

            return clone;
        }

        /// <summary>
        /// Atualiza dtgIntegracao
        /// </summary>
        private bool AtualizaPainelIntegracao(string csql)
        {
            DataTable dt = BaseModel.ExecutaQueryDT(csql);
          
            this.Invoke(new MethodInvoker(delegate {
                dtgIntegracao.Rows.Clear();
            }));

            int cont = 0;
            if (dt != null)
            {
                foreach (DataRow row in dt.Rows)
                {
                    System.Windows.Forms.DataGridViewRow linha = new System.Windows.Forms.DataGridViewRow();
                    cont++;
                    // CreateCells gives the row the grid's column layout, so cells can be
                    // addressed by the index of each named column.
                    linha.CreateCells(dtgIntegracao);

                    // The id is zero-padded to six digits (42 becomes "000042") and the branch to
                    // three (7 becomes "007"). A status of "1" shows SUCCESS text and any other
                    // value shows failure text.
                    linha.Cells[dtgIntegracao.Columns["int_id"].Index].Value = String.Format("{0:D6}", row["id"]);
                    if (row["status"].ToString() == "1")
                        linha.Cells[dtgIntegracao.Columns["int_status"].Index].Value = "SUCESSO";
                    else
                        linha.Cells[dtgIntegracao.Columns["int_status"].Index].Value = "FALHA";

                    linha.Cells[dtgIntegracao.Columns["int_data"].Index].Value = Convert.ToDateTime(row["data"]).ToString("dd/MM/yyyy");
                    linha.Cells[dtgIntegracao.Columns["int_hora"].Index].Value = Convert.ToDateTime(row["hora"]).ToString("HH:mm");
                    linha.Cells[dtgIntegracao.Columns["int_filial"].Index].Value = String.Format("{0:D3}", row["filial"]);
                    linha.Cells[dtgIntegracao.Columns["int_origem"].Index].Value = row["origem"].ToString();
                    linha.Cells[dtgIntegracao.Columns["int_idOrigem"].Index].Value = row["id_origem"].ToString();
                    linha.Cells[dtgIntegracao.Columns["int_NomeItengracao"].Index].Value = row["nome_integracao"].ToString();
                    linha.Cells[dtgIntegracao.Columns["int_retorno"].Index].Value = row["retorno"].ToString();
                    linha.Cells[dtgIntegracao.Columns["int_url"].Index].Value = row["url"].ToString();
                    linha.Cells[dtgIntegracao.Columns["int_payload"].Index].Value = row["payload"].ToString();

                    // Each row is added through its own synchronous Invoke, so rows appear one by
                    // one in query order.
                    this.Invoke(new MethodInvoker(delegate {
                        dtgIntegracao.Rows.Add(linha);
                    }));

                    linha.Dispose();
                }
            }

            return true;
        }
        
    }
}
