/*
 * Fills and colors the monitor grids on the panel form. AtualizaPainelNFCe turns each row of a
 * DataTable into a DataGridViewRow for DtgMonitor, with icons, zero-padded numbers and status
 * text. When chkStatusCFe is checked it also reads a second status from a monthly log table and
 * filters rows through ValidarStatusLogCFe. Grid updates go through this.Invoke, so the method can
 * run on a worker thread. Carregar_Caixas lists only registers with a heartbeat from the last
 * minute, and InitializeDataGridView sets up both grids. The CellFormatting handlers color cells
 * by matching the exact status strings that AtualizaPainelNFCe writes, so those texts must stay in
 * step on both sides.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Returns true once the grid has been rebuilt, and false when any exception was caught and
        /// logged. A null table still counts as success and leaves the grid empty but visible. Row
        /// objects are built on the calling thread; only clearing, adding and the final refresh are
        /// marshalled to the UI thread through Invoke.
        /// </summary>
        private bool AtualizaPainelNFCe(DataTable dt)
        {
            // Takes the Reprocessar flag from the initial parameters. It becomes the value of
            // column 0 in every row, and stays false when no parameters were loaded.
            bool TxtReprocessar = false;
            if (_parametrosIniciais != null)
            {
                TxtReprocessar = _parametrosIniciais.Reprocessar;
            }
            //Update the UI.
            int x;
            int y;
            // Holds the cod_sit read from the log table for the current row. It is reset to "00"
            // for each row so that the filter at the end of the loop sees the default when the
            // status check is off.
            string StrStatusCfe = "00";
            string SQL;
            bool Resp;
            try
            {
                // Hides and clears the grid before any row is added, and sets the status image to
                // green. The catch block switches it to red on failure.
                this.Invoke(new MethodInvoker(delegate ()
                {

                    Status_WSLinearArqs.Image = Properties.Resources.Green_Button_WSLineararqs;
                    DtgMonitor.Visible = false;
                    DtgMonitor.Rows.Clear();

                }));
                // Counts every data row read, including rows that the log-status filter later
                // keeps out. The label therefore reports rows found, not rows shown.
                int ContadorReg = 0;
                if (dt != null)
                {
                    foreach (System.Data.DataRow row in dt.Rows)
                    {
                        var linha = new DataGridViewRow();

                        y = ContadorReg;
                        ContadorReg = y + 1;
                        // CreateCells gives the row the grid's column layout, which lets cells be
                        // addressed by column name before the row is added to the grid.
                        linha.CreateCells(DtgMonitor);

                        // StatusGed 0 picks the cloud icon from idGED (positive means on cloud)
                        // and also sets the check_rx icon, which is compared with the string "1".
                        // Other StatusGed values only set the cloud icon: 1 waiting, 2 on cloud, 9
                        // error. Any other value leaves both imgGED and check_rx unset.
                        if (System.Convert.ToInt32(row["StatusGed"]) == 0)// arquivo sem comunicação com o GED 
                        {
                            if (System.Convert.ToInt32(row["idGED"]) <= 0)
                                linha.Cells[DtgMonitor.Columns["imgGED"].Index].Value = Properties.Resources.ICO_NOCLoud16x16;
                            else
                                linha.Cells[DtgMonitor.Columns["imgGED"].Index].Value = Properties.Resources.ICOONCloud16x16;

                            if (row["check_rx"].ToString() == "1")
                                linha.Cells[DtgMonitor.Columns["check_rx"].Index].Value = Properties.Resources.checkrx;
                            else
                            {
                                linha.Cells[DtgMonitor.Columns["check_rx"].Index].Value = Properties.Resources._unchecked;
                            }
                        }
                        else
                        {
                            switch (System.Convert.ToInt32(row["statusged"]))
                            {
                                case 1:
                                    linha.Cells[DtgMonitor.Columns["imgGED"].Index].Value = Properties.Resources.cloud_waiting_l9X_icon;
                                    break;
                                case 2:
                                    linha.Cells[DtgMonitor.Columns["imgGED"].Index].Value = Properties.Resources.ICOONCloud16x16;
                                    break;
                                case 9:
                                    linha.Cells[DtgMonitor.Columns["imgGED"].Index].Value = Properties.Resources.cloud_error_X16;
                                    break;
                            }
                        }

                        // Column 0 is addressed by position rather than by name, so it must stay
                        // the first column of the grid.
                        linha.Cells[DtgMonitor.Columns[0].Index].Value = TxtReprocessar;
                        // Date and time come from separate fields. Only the date part of data and
                        // the hours and minutes of hora are shown.
                        linha.Cells[DtgMonitor.Columns["Data"].Index].Value = Convert.ToDateTime(row["data"]).ToString("dd/MM/yyyy");
                        linha.Cells[DtgMonitor.Columns["Hora"].Index].Value = Convert.ToDateTime(row["hora"]).ToString("HH:mm");
                        linha.Cells[DtgMonitor.Columns["qtdrej"].Index].Value = row["QtdRej"];
                        // Maps tipo_arq codes 1 to 5 to short labels in Recebido; any other code
                        // leaves the cell empty. DtgMonitor_CellFormatting bolds "PEN", and the
                        // raw code is also copied to the hidden Tipo_arq column.
                        switch (row["tipo_arq"].ToString())
                        {
                            case "1":
                                linha.Cells[DtgMonitor.Columns["Recebido"].Index].Value = "NOR";
                                break;
                            case "2":
                                linha.Cells[DtgMonitor.Columns["Recebido"].Index].Value = "CON";
                                break;
                            case "3":
                                linha.Cells[DtgMonitor.Columns["Recebido"].Index].Value = "PEN";
                                break;
                            case "4":
                                linha.Cells[DtgMonitor.Columns["Recebido"].Index].Value = "CP";
                                break;
                            case "5":
                                linha.Cells[DtgMonitor.Columns["Recebido"].Index].Value = "IP";
                                break;
                        }
                        // The D specifier pads integers with leading zeros, for example caixa 7
                        // gives "007", rv 1234 gives "001234" and serie 1 gives "001". It applies
                        // only to integral types, so these fields are expected to arrive as
                        // integers.
                        linha.Cells[DtgMonitor.Columns["Caixa"].Index].Value = string.Format("{0:D3}", row["caixa"]);
                        linha.Cells[DtgMonitor.Columns["RV"].Index].Value = string.Format("{0:D6}", row["rv"]);
                        linha.Cells[DtgMonitor.Columns["NumNFCe"].Index].Value = string.Format("{0:D9}", row["num_nfce"]);
                        linha.Cells[DtgMonitor.Columns["Serie"].Index].Value = string.Format("{0:D3}", row["serie"]);
                        linha.Cells[DtgMonitor.Columns["Filial"].Index].Value = Convert.ToString(row["loja"]);
                        linha.Cells[DtgMonitor.Columns["cpfcnpj"].Index].Value = Convert.ToString(row["cpfcnpj"]);
                        linha.Cells[DtgMonitor.Columns["vlrNFCe"].Index].Value = Convert.ToString(Util.Moeda(Convert.ToDecimal(row["vlrNFCe"]), 2));
                        // Starts with the authorization protocol. The Cancelado case below writes
                        // the same value again while protocolo gets the cancellation protocol.
                        linha.Cells[DtgMonitor.Columns["protocoloaut"].Index].Value = Convert.ToString(row["wsnprot_trans"]);
                        // nfedevol is read before the status switch. When it is positive it
                        // overwrites the status text with "Ent. Devolução" after the switch, so
                        // the switch has to run first.
                        x = Convert.ToInt32(row["nfedevol"]);
                        int iStatusArq = (Convert.ToInt32(row["status_arq"]));
                        // Maps status_arq to the StatusReg text and the protocolo cell. Only
                        // authorized, cancelled and inutilized rows show a protocol. Codes 5, 8
                        // and any unlisted value fall into the default "Rejeitado". These texts
                        // are the keys that DtgMonitor_CellFormatting matches.
                        switch (iStatusArq)
                        {
                            case 1:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Autorizada";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = Convert.ToString(row["wsnprot_trans"]);
                                break;
                            case 2:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Cancelado";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = Convert.ToString(row["wsnprot_canc"]);
                                linha.Cells[DtgMonitor.Columns["protocoloaut"].Index].Value = Convert.ToString(row["wsnprot_trans"]);
                                break;
                            case 3:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Pendente";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                            case 4:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Inutilizado";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = Convert.ToString(row["wsnprot_trans"]);
                                break;
                            case 6:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "CANC Pendente";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                            case 7:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "INUT Pendente";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                            case 9:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Contingência";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                            case 10:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Denegado";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                            case 0:
                            default:
                                linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Rejeitado";
                                linha.Cells[DtgMonitor.Columns["protocolo"].Index].Value = "";
                                break;
                        }
                        if (x > 0)
                            linha.Cells[DtgMonitor.Columns["StatusReg"].Index].Value = "Ent. Devolução";
                        linha.Cells[DtgMonitor.Columns["nfeDevol"].Index].Value = x;

                        StrStatusCfe = "00";
                        // The log lookup runs once per row only when chkStatusCFe is checked.
                        // Otherwise StatusCFe stays empty and every row is added without
                        // filtering.
                        if (chkStatusCFe.Checked)
                        {
                            // Builds the table name from "Log", the store number padded to three
                            // digits, "cfe", and yyMM of the date in cboData, so each store and
                            // month has its own table. For example, store 5 gives "Log005cfe"
                            // followed by the four yyMM digits.
                            SQL = "Log" + Convert.ToInt32(row["loja"]).ToString("000") + "cfe" + Convert.ToDateTime(cboData.Text).ToString("yyMM");
                            // Reads cod_sit for the row with the same register, series and number
                            // whose rv matches, whose key matches, or whose rv is empty. The
                            // returned string selects the StatusCFe text below and is reused by
                            // the filter when the row is added.
                            StrStatusCfe = DBHelper.LerNome(SQL, "caixa = " + row["caixa"].ToString() + " and serie = " + row["serie"].ToString() + " and num_cfe = " + row["num_nfce"].ToString() + " and (rv = " + row["rv"].ToString() + " or chv_cfe = '" + row["chavenfe"].ToString() + "' or rv = '')", "cod_sit");
                            // Only the listed two-digit codes get a status name; any other value
                            // shows "Não Encontrado". The filter later converts this string with
                            // Convert.ToInt32, so "02" becomes 2 and "99" becomes 99.
                            switch (StrStatusCfe)
                            {
                                case "00":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Autorizada";
                                    break;
                                case "02":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Cancelado";
                                    break;
                                case "04":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Denegado";
                                    break;
                                case "99":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Pendente";
                                    break;
                                case "05":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Inutilizado";
                                    break;
                                case "09":
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Contingência";
                                    break;
                                default:
                                    linha.Cells[DtgMonitor.Columns["StatusCFe"].Index].Value = "Não Encontrado";
                                    break;
                            }
                        }

                        //Preenche Dados Ocultos - Para serem usados na Visualização
                        linha.Cells[DtgMonitor.Columns["Tipo_arq"].Index].Value = Convert.ToString(row["tipo_arq"]);
                        linha.Cells[DtgMonitor.Columns["chavefe"].Index].Value = Convert.ToString(row["chavenfe"]);
                        linha.Cells[DtgMonitor.Columns["cstat"].Index].Value = Convert.ToString(row["wscstat"]);
                        linha.Cells[DtgMonitor.Columns["xMotivo"].Index].Value = Convert.ToString(row["wsxmotivo"]);
                        linha.Cells[DtgMonitor.Columns["status_arq"].Index].Value = Convert.ToString(row["status_arq"]);
                        linha.Cells[DtgMonitor.Columns["id"].Index].Value = Convert.ToString(row["id"]);
                        linha.Cells[DtgMonitor.Columns["modelo"].Index].Value = Convert.ToInt32(row["cod_mod"]);


                        // Decides on the UI thread whether the row is shown. With the status check
                        // off, or with an empty cod_sit, the row is always added. Otherwise
                        // ValidarStatusLogCFe compares status_arq with the numeric cod_sit.
                        this.Invoke(new MethodInvoker(delegate ()
                        {
                            if (!chkStatusCFe.Checked)
                                DtgMonitor.Rows.Add(linha);
                            else if (StrStatusCfe == "")
                                DtgMonitor.Rows.Add(linha);
                            else
                            {
                                if (ValidarStatusLogCFe(iStatusArq, Convert.ToInt32(StrStatusCfe)))
                                    DtgMonitor.Rows.Add(linha);
                            }
                        }));
                        linha.Dispose();
                    }

                    // After the loop, auto-scroll (chkRolagem) moves the current cell to column 1
                    // of the last row, which brings it into view. The label pads the count to nine
                    // digits, for example 42 gives "000000042".
                    this.Invoke(new MethodInvoker(delegate ()
                    {
                        if (chkRolagem.Checked && DtgMonitor.Rows.Count > 0)
                            DtgMonitor.CurrentCell = DtgMonitor.Rows[DtgMonitor.Rows.Count - 1].Cells[1];

                        lblRegistros.Text = "Registros encontrados: " + ContadorReg.ToString("000000000");
                        DtgMonitor.Visible = true;
                        DtgMonitor.Refresh();
                    }));

                }
                else //mesmo sem atualizar as linhas, terá este update
                {
                    // With a null table ContadorReg is still 0, so the label reads "Registros
                    // encontrados: 000000000" and the empty grid is shown again.
                    lblRegistros.Text = "Registros encontrados: " + ContadorReg.ToString("000000000");
                    this.Invoke(new MethodInvoker(delegate ()
                    {
                        DtgMonitor.Visible = true;
                        DtgMonitor.Refresh();
                    }));
                }
                Resp = true;
            }
            catch (Exception ex)
            {
                // The red status image is set only while the form and its status control are
                // visible and enabled. The exception is logged with message and stack trace either
                // way, and the method returns false.
                if (this.Visible && this.Enabled && Status_WSLinearArqs.Visible && Status_WSLinearArqs.Enabled)
                {
                    this.Invoke(new MethodInvoker(delegate ()
                    {
                        Status_WSLinearArqs.Image = Properties.Resources.Red_Button_WSLineararqs;
                        DtgMonitor.Visible = true;
                    }));
                }

                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "AtualizaPainelNFCe");
                Resp = false;
            }
            return Resp;
        }
        /// <summary>
        /// Tells whether a row passes the filter built from the checked items of chkLogCFe. Their
        /// Valor numbers are collected in order until 99 is met. No checked items means every row
        /// passes. Without 99 a row passes only when its cod_sit is in the list. With 99 the list
        /// is ignored and a row passes only when the two statuses disagree. Any exception returns
        /// false.
        /// </summary>
        private bool ValidarStatusLogCFe(int StatusWSLinear, int StatusLogCFe)
        {
            List<int> statusLogCFe = new List<int>();
            int cont = 0;
            try
            {
                foreach (ClsItemData item in chkLogCFe.CheckedItems)
                {
                    cont = Convert.ToInt32(item.Valor);
                    statusLogCFe.Add(cont);
                    // Because the loop stops at 99, cont ends as 99 exactly when 99 is among the
                    // checked items; otherwise it holds the last checked value.
                    if (cont == 99) break;
                }

                if (statusLogCFe.Count == 0)
                {
                    return true;
                }

                if (cont != 99)
                {
                    if (statusLogCFe.Contains(Convert.ToInt32(StatusLogCFe))) return true; else return false;
                }

                // status_arq and cod_sit use different codes for some states: authorized is 1
                // against 0, inutilized is 4 against 5, denied is 10 against 4. Each case returns
                // true when they disagree, for example status_arq 1 with cod_sit 2 gives true. The
                // default compares the numbers directly, so status_arq 2 with cod_sit "02" gives
                // false.
                switch (StatusWSLinear)
                {
                    case 1: // Autorizada
                        return StatusLogCFe != 0;
                    case 4: // Inutilizado
                        return StatusLogCFe != 5;
                    case 10: // Denegado
                        return StatusLogCFe != 4;
                    default:
                        return StatusWSLinear != StatusLogCFe;
                }
            }
            catch (Exception) { return false; }
        }


        /// <summary>
        /// Lists registers of type 2 or 3 in LstCaixas, or only type 3 when carregarSAT is false.
        /// The list is limited to one filial unless that argument is -1. Only registers whose
        /// heartbeat is both from today and from the last minute are added, with image index 1 and
        /// the register IP in Tag.
        /// </summary>
        private void Carregar_Caixas(int filial = -1, bool carregarSAT = true)
        {
            try
            {
                //Grava LOG 
                Util.CriarLog("Carregando Caixas", "FrmPainel", "FrmPainel_Load");

                // okData is 1 when the heartbeat datahora falls on today. okHora is 1 when its
                // time is within the last 60 seconds. Registers with no heartbeat row get a null
                // datahora from the left join; the IF then yields 0, so they are not listed.
                string SQL = "SELECT ws.ipcaixa, c.tipo, c.caixa,c.filial, if(CURRENT_DATE()=DATE(ws.datahora),1,0) as okData, ";
                SQL += "if (TIME(ws.datahora) BETWEEN SEC_TO_TIME(TIME_TO_SEC(CURRENT_TIME())-60) AND CURRENT_TIME(),1,0) as okHora ";
                SQL += "FROM cadecf c ";
                SQL += "left outer join wslinear_cxlive ws on ws.caixa = c.caixa and ws.loja = c.filial where ";

                if (carregarSAT)
                    SQL += "c.tipo in(2,3) ";
                else
                    SQL += "c.tipo = 3 ";

                // The filial number is placed directly into the SQL text as an integer.
                if (filial != -1)
                    SQL += string.Format(" and c.filial = {0} ", filial);

                // Grouping by filial, register and type gives one line per register even if the
                // heartbeat table has several rows for it.
                SQL += "group by c.filial, c.caixa, c.tipo order by c.filial, c.caixa";

                DataTable dt = BaseModel.ExecutaQueryDT(SQL);

                // The list is cleared only after the query returns. If the query call throws, the
                // catch block is reached first and the previous items stay.
                LstCaixas.Items.Clear();
                this.Refresh();

                int img;
                foreach (DataRow row in dt.Rows)
                {
                    if (Convert.ToInt32(row["okData"]) == 1 && Convert.ToInt32(row["okhora"]) == 1)
                    {
                        img = 1;

                        LstCaixas.Items.Add("Caixa: " + Convert.ToString(row["caixa"]) + " || Filial: " + Convert.ToString(row["filial"]), img);
                        LstCaixas.Items[LstCaixas.Items.Count - 1].Tag = Convert.ToString(row["ipcaixa"]);
                    }
                }
                dt.Dispose();
                this.Refresh();
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "CarregarCampos_Caixas");
            }
        }
        /// <summary>
        /// Gives both grids the same fixed behaviour: no user-added or deleted rows, reorderable
        /// columns, single full-row selection, and no resizing of rows, columns or headers. The
        /// cstat and int_status columns use an 8-point bold font.
        /// </summary>
        private void InitializeDataGridView()
        {
            try
            {
                //Faz com que não acrescente uma linha a mais nova.
                DtgMonitor.AllowUserToAddRows = false;
                DtgMonitor.AllowUserToDeleteRows = false;
                DtgMonitor.AllowUserToOrderColumns = true;
                //Selecionar toda linha
                DtgMonitor.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                //Evita muiltipla seleção na grid
                DtgMonitor.MultiSelect = false;
                DtgMonitor.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                DtgMonitor.AllowUserToResizeColumns = false;
                DtgMonitor.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
                DtgMonitor.AllowUserToResizeRows = false;
                DtgMonitor.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
                dtgIntegracao.AllowUserToAddRows = false;
                dtgIntegracao.AllowUserToDeleteRows = false;
                dtgIntegracao.AllowUserToOrderColumns = true;
                //Selecionar toda linha
                dtgIntegracao.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                //Evita muiltipla seleção na grid
                dtgIntegracao.MultiSelect = false;
                dtgIntegracao.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                dtgIntegracao.AllowUserToResizeColumns = false;
                dtgIntegracao.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
                dtgIntegracao.AllowUserToResizeRows = false;
                dtgIntegracao.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
                DtgMonitor.Columns["cstat"].DefaultCellStyle.Font = new Font(DtgMonitor.DefaultCellStyle.Font.FontFamily, 8, FontStyle.Bold);
                dtgIntegracao.CellFormatting += new DataGridViewCellFormattingEventHandler(dtgIntegracao_CellFormatting);


                dtgIntegracao.Columns["int_status"].DefaultCellStyle.Font = new Font(dtgIntegracao.DefaultCellStyle.Font.FontFamily, 8, FontStyle.Bold);
                dtgIntegracao.CellFormatting += new DataGridViewCellFormattingEventHandler(dtgIntegracao_CellFormatting);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "InitializeDataGridView");
            }
        }

        /// <summary>
        /// Colors only the int_status column of dtgIntegracao. Exact text "FALHA" gets bold red on
        /// salmon, and "SUCESSO" gets bold green on light green. Any other value keeps the default
        /// style.
        /// </summary>
        private void dtgIntegracao_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.ColumnIndex == dtgIntegracao.Columns["int_status"].Index)
            {
                switch (e.Value.ToString())
                {
                    case "FALHA":
                        e.CellStyle.Font = new Font(e.CellStyle.Font, FontStyle.Bold);
                        e.CellStyle.SelectionForeColor = Color.Tomato;
                        e.CellStyle.ForeColor = Color.Red;
                        e.CellStyle.BackColor = Color.LightSalmon;
                        break;
                    case "SUCESSO":
                        e.CellStyle.Font = new Font(e.CellStyle.Font, FontStyle.Bold);
                        e.CellStyle.SelectionForeColor = Color.Green;
                        e.CellStyle.ForeColor = Color.Green;
                        e.CellStyle.BackColor = Color.LightGreen;
                        break;
                }
            }
        }
        /// <summary>
        /// Colors three DtgMonitor columns by the texts AtualizaPainelNFCe writes: Recebido,
        /// StatusReg and StatusCFe. Some branches read sibling cells of the same row (Tipo_arq,
        /// cstat, qtdrej), so those hidden columns must be filled. Any exception is logged, and the
        /// cell keeps the style set up to that point.
        /// </summary>
        private void DtgMonitor_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            string statusCfe = "";
            int regRej;
            try
            {
                // Only the "PEN" label is bolded. Other Recebido values keep the default font.
                if (e.ColumnIndex == DtgMonitor.Columns["Recebido"].Index)
                {
                    switch (e.Value.ToString())
                    {
                        case "PEN":
                            e.CellStyle.Font = new Font(e.CellStyle.Font, FontStyle.Bold);
                            break;
                    }

                }


                if (e.ColumnIndex == DtgMonitor.Columns["StatusReg"].Index)
                {
                    switch (e.Value.ToString())
                    {
                        // An authorized row is normally green. When its hidden Tipo_arq is "3",
                        // shown as PEN, it is painted white on red instead.
                        case "Autorizada":
                            if (DtgMonitor["Tipo_arq", e.RowIndex].Value.ToString() != "3")
                            {
                                e.CellStyle.SelectionForeColor = Color.Green;
                                e.CellStyle.ForeColor = Color.Green;
                                e.CellStyle.BackColor = Color.LightGreen;
                            }
                            else
                            {
                                e.CellStyle.SelectionForeColor = Color.Black;
                                e.CellStyle.ForeColor = Color.White;
                                e.CellStyle.BackColor = Color.Red;
                            }
                            break;
                        // A contingency row is colored by its cstat. "150" gives blue on light
                        // green, the listed codes (including "0" and an empty value) give blue on
                        // sky blue, and any other cstat gives blue on red.
                        case "Contingência":
                            statusCfe = DtgMonitor["cstat", e.RowIndex].Value.ToString();
                            switch (statusCfe)
                            {
                                case "150":// Autorizada fora do prazo
                                    e.CellStyle.SelectionForeColor = Color.Blue;
                                    e.CellStyle.ForeColor = Color.Blue;
                                    e.CellStyle.BackColor = Color.LightGreen;
                                    break;

                                case "0": //Contingência sem CSTAT,
                                          //Contingência por Transmitido sem download e retorno
                                case "":
                                case "217": // Contingência por nota não transmitida
                                case "9001": // Sem comunicação com a SEFAZ local/ problema de rede
                                case "9002": // SEFAZ autorizador indisponível                                
                                case "9003": // SEFAZ autorizador em contingência
                                case "9005": // Serviço paralisado tecnicamente. Cabe a contingência SVC.    
                                case "9007": // Intermitência de rede    
                                case "9008": // Ocorreu um erro de t r a n s p o r t e ou o serviço retornou indisponível. Contingência SVC_AN caso a UF não seja autorizada pelo SVC-RS / Reenviar caso a UF esteja autorizada
                                case "9009": // Erro interno fonte não mapeado. Cabe a contingência SVC
                                case "9010": // Erro transporte transmissao WS_PROXY. Cabe a contingência SVC                            
                                case "9011": // Erro do tipo de ambiente de envio. Origem em desenvolvimento tentando acessar produção. Verificar o arquivo .pfx, validade, certificado cadeia, senha 
                                case "9012": // Trapaça documento emitido no ambiente de desenvolvimento - tentando enviar para validar no ambiente de produção   
                                case "9013": // Trapaça documento emitido no ambiente de produção tentando enviar para validar no ambiente de desenvolvimento (não pode)                                
                                case "9014": // Erro Versao XML NFce, validar lote, ver acesso SEFAZ
                                case "9015": // Certificado vencido ou problema de certificado, fazer novamente a requisição com o certificado válido.
                                case "9016": // NFCE-AP - Adicione a CSC válida e reenvie o lote.
                                case "9017": // CSRT inválido. Contacte o emitente. Reenvie caso corrigido.o caso o CSRT esteja correto.               
                                case "9018": // Trapaça, mudança do ambiente de desenvolvimento para produção  
                                case "9019": // Tentando transmitir para autorizadora que não faz parte do sefaz nacional  - só esta aberto pra RS, SVAN, MG, PR
                                case "9020": // Versao do leiaute informada incorretamente. 4.00
                                case "9021": // Rejeicao: Erro de leitura do codigo - fora de padrao
                                case "9022": // Rejeicao: Erro de leitura do codigo - fora de padrao
                                    e.CellStyle.SelectionForeColor = Color.Blue;
                                    e.CellStyle.ForeColor = Color.Blue;
                                    e.CellStyle.BackColor = Color.LightSkyBlue;
                                    break;
                                default:
                                    e.CellStyle.SelectionForeColor = Color.Blue;
                                    e.CellStyle.ForeColor = Color.Blue;
                                    e.CellStyle.BackColor = Color.Red;
                                    break;
                            }
                            break;
                        // The three pending texts come from status_arq 3, 6 and 7. A cstat of
                        // "150" shows light green; any other value shows purple on slate gray.
                        case "Pendente":
                        case "CANC Pendente":
                        case "INUT Pendente":
                            statusCfe = DtgMonitor["cstat", e.RowIndex].Value.ToString();
                            switch (statusCfe)
                            {
                                // Trata o caso de consumo fora do prazo, CFe Pendente - e mensagem do webservice ainda como contingência
                                case "150": // Autorizada fora do prazo, e o webservice ainda está em contingência
                                    e.CellStyle.SelectionForeColor = Color.Blue;
                                    e.CellStyle.ForeColor = Color.Blue;
                                    e.CellStyle.BackColor = Color.LightGreen;
                                    break;
                                default:
                                    e.CellStyle.SelectionForeColor = Color.Purple;
                                    e.CellStyle.ForeColor = Color.Purple;
                                    e.CellStyle.BackColor = Color.LightSlateGray;
                                    break;
                            }
                            break;
                        case "Inutilizado":
                            e.CellStyle.SelectionForeColor = Color.Black;
                            e.CellStyle.ForeColor = Color.Black;
                            e.CellStyle.BackColor = Color.Gainsboro;
                            break;
                        // The color depends on the rejection count in the hidden qtdrej cell. Up
                        // to 20 gives dark red on salmon, while 21 or more switches the background
                        // to red.
                        case "Rejeitado":
                            regRej = Convert.ToInt32(DtgMonitor["qtdrej", e.RowIndex].Value);
                            if (regRej <= 20)
                            {
                                e.CellStyle.SelectionForeColor = Color.DarkRed;
                                e.CellStyle.ForeColor = Color.DarkRed;
                                e.CellStyle.BackColor = Color.LightSalmon;
                            }
                            else
                            {
                                e.CellStyle.SelectionForeColor = Color.Black;
                                e.CellStyle.ForeColor = Color.DarkRed;
                                e.CellStyle.BackColor = Color.Red;
                            }
                            break;
                        case "Cancelado":
                            e.CellStyle.SelectionForeColor = Color.Red;
                            e.CellStyle.ForeColor = Color.Red;
                            e.CellStyle.BackColor = Color.LightSalmon;
                            break;
                        // This text appears when nfedevol is positive, whatever status_arq was.
                        case "Ent. Devolução":
                            e.CellStyle.SelectionForeColor = Color.MediumBlue;
                            e.CellStyle.ForeColor = Color.MediumBlue;
                            e.CellStyle.BackColor = Color.Aqua;
                            break;
                        case "Denegado":
                            e.CellStyle.SelectionForeColor = Color.Red;
                            e.CellStyle.ForeColor = Color.Red;
                            e.CellStyle.BackColor = Color.LightGray;
                            break;
                        // Any StatusReg text not matched above is painted blue on red.
                        default:
                            e.CellStyle.SelectionForeColor = Color.Blue;
                            e.CellStyle.ForeColor = Color.Blue;
                            e.CellStyle.BackColor = Color.Red;
                            break;
                    }
                }
                // StatusCFe is filled only when the log check was on, so its Value can be null and
                // is checked first. "Não Encontrado" has no case of its own and falls to the
                // blue-on-red default.
                if (e.ColumnIndex == DtgMonitor.Columns["StatusCFe"].Index && e.Value != null)
                {
                    switch (e.Value.ToString())
                    {
                        case "Autorizada":
                            e.CellStyle.SelectionForeColor = Color.Green;
                            e.CellStyle.ForeColor = Color.Green;
                            e.CellStyle.BackColor = Color.LightGreen;
                            break;
                        case "Contingência":
                            e.CellStyle.SelectionForeColor = Color.Blue;
                            e.CellStyle.ForeColor = Color.Blue;
                            e.CellStyle.BackColor = Color.LightSkyBlue;
                            break;
                        case "Pendente":
                        case "CANC Pendente":
                        case "INUT Pendente":
                            e.CellStyle.SelectionForeColor = Color.Purple;
                            e.CellStyle.ForeColor = Color.Purple;
                            e.CellStyle.BackColor = Color.LightSlateGray;
                            break;
                        case "Inutilizado":
                            e.CellStyle.SelectionForeColor = Color.Black;
                            e.CellStyle.ForeColor = Color.Black;
                            e.CellStyle.BackColor = Color.Gainsboro;
                            break;
                        case "Rejeitado":
                            e.CellStyle.SelectionForeColor = Color.DarkRed;
                            e.CellStyle.ForeColor = Color.DarkRed;
                            e.CellStyle.BackColor = Color.LightSalmon;
                            break;
                        case "Cancelado":
                            e.CellStyle.SelectionForeColor = Color.Red;
                            e.CellStyle.ForeColor = Color.Red;
                            e.CellStyle.BackColor = Color.LightSalmon;
                            break;
                        case "Denegado":
                            e.CellStyle.SelectionForeColor = Color.Red;
                            e.CellStyle.ForeColor = Color.Red;
                            e.CellStyle.BackColor = Color.LightGray;
                            break;
                        default:
                            e.CellStyle.SelectionForeColor = Color.Blue;
                            e.CellStyle.ForeColor = Color.Blue;
                            e.CellStyle.BackColor = Color.Red;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs message and stack trace under the handler's name; formatting of the
                // remaining cells goes on normally.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "DtgMonitor_CellFormatting");

            }
        }


    }
}
