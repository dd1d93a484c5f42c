/*
 * Lists the numbering gaps of one store and month in a grid and sends them for invalidation,
 * either one row at a time or in bulk. PesquisarePreencherSaltos must run first: it stores the
 * month in _mesAno and fills the grid from InutilizacaoService. Every later action rebuilds a
 * WSLacuna from the grid's cell text, not from the service data. Row clicks and InutilizarTodos
 * both pass each gap to clsGeralPainel.InutilizarSalto, with the month formatted as MM-yy. The
 * first grid column holds the selection tick that InutilizarTodos filters on.
 */
using System;
using System.Windows.Forms;
using System.Reflection;
using EvneNex.DB;
using EvneNex;
using System.Net.NetworkInformation;
using CydeRo.Model;
using EvneNex.Services;
using EvneNex.Model;
using System.Collections.Generic;

namespace ConsomeWS
{
    public partial class Inutilizacao : Form
    {
        /// <summary>
        /// Holds the month passed to PesquisarePreencherSaltos. Until that call it is the default
        /// DateTime, so any action taken before the grid is filled sends that default's MM-yy.
        /// </summary>
        private DateTime _mesAno = new DateTime();
        readonly InutilizacaoService _inutilizacaoService;
        public Inutilizacao()
        {
            InitializeComponent();
            _inutilizacaoService = new InutilizacaoService();
        }
        public int PesquisarePreencherSaltos(int iFilial, DateTime datames)
        {
            int totReg = 0;
            try
            {
                _mesAno = datames;
                // The title placeholders are replaced in place. For example, store 7 and month 3
                // give "007" and "03". A second call finds no placeholders left, so the title
                // stays as it is.
                grpSaltos.Text = grpSaltos.Text.Replace("@mes", datames.ToString("MM")).Replace("@ano", datames.ToString("yyyy")).Replace("@emp", iFilial.ToString("000"));
                var dados = _inutilizacaoService.PesquisarSaltosNumeracao(iFilial, datames, false);

                foreach (var salto in dados)
                {
                    DataGridViewRow myRowNow = new DataGridViewRow();
                    myRowNow.CreateCells(dtgSaltos);
                    // Numbers are zero-padded for display, so 123 becomes "000000123" in the
                    // nine-digit columns. The click and bulk handlers convert the text back with
                    // Convert, so the padding does not change the values sent.
                    myRowNow.Cells[dtgSaltos.Columns["filiallacuna"].Index].Value = salto.nLojaNFCe.ToString("000");
                    myRowNow.Cells[dtgSaltos.Columns["caixalacuna"].Index].Value = salto.nCaixa.ToString("000");
                    myRowNow.Cells[dtgSaltos.Columns["serielacuna"].Index].Value = salto.iSerieNFCe.ToString("000");
                    myRowNow.Cells[dtgSaltos.Columns["iniciolacuna"].Index].Value = salto.lNumNFCeIni.ToString("000000000");
                    myRowNow.Cells[dtgSaltos.Columns["finallacuna"].Index].Value = salto.lNumNFCeFin.ToString("000000000");
                    // The hidden protocol column decides the button label. A gap that already has
                    // a protocol shows ExportarXML; any other gap shows Inutilizar. That label
                    // later sets Recriar.
                    myRowNow.Cells[dtgSaltos.Columns["nprot"].Index].Value = salto.protocolo;
                    if (!String.IsNullOrEmpty(salto.protocolo))
                        myRowNow.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "ExportarXML";
                    else
                        myRowNow.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "Inutilizar";

                    dtgSaltos.Rows.Add(myRowNow);
                    totReg++;
                }
                lblSaltosTotal.Text = totReg.ToString();
            }
            catch (Exception ex)
            {
                // On any exception the error is logged and the count of rows added so far is
                // returned. The grid may then be partly filled and the total label left unchanged.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return totReg;
        }

        private void Inutilizacao_Load(object sender, EventArgs e)
        {

        }

        private void dtgSaltos_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            var dataGrid = ((DataGridView)sender);
            // Only clicks on the button column of a data row go on; a header click has RowIndex
            // -1.
            if (dataGrid.Columns[e.ColumnIndex] is DataGridViewButtonColumn && e.RowIndex >= 0)
            {
                string mensagem = "";

                bool validarRet = false;

                WSLacuna salto = new WSLacuna();
                salto.nCaixa = Convert.ToInt32(dtgSaltos["caixalacuna", e.RowIndex].Value);
                salto.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", e.RowIndex].Value);
                salto.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", e.RowIndex].Value);
                salto.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", e.RowIndex].Value);
                salto.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", e.RowIndex].Value);
                salto.row = dataGrid.Rows[e.RowIndex];
                // Recriar is true when the button label reads ExportarXML in any letter case.
                salto.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", e.RowIndex].Value).ToUpper() == "EXPORTARXML";

                // mensagem is still empty at this point, so only rows labelled Inutilizar reach
                // InutilizarSalto. An ExportarXML row passes this check only when mensagem is
                // non-empty.
                if (!salto.Recriar || (salto.Recriar && !String.IsNullOrEmpty(mensagem)))
                {
                    clsGeralPainel.InutilizarSalto(salto, true, mensagem, validarRet, dtgSaltos, this, true, _mesAno.ToString("MM-yy"));
                }


            }
        }

        private void chkSelTodos_CheckedChanged(object sender, EventArgs e)
        {
            // Copies the header checkbox state into column 0, the chkSel column, of every row.
            for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
            {
                dtgSaltos.Rows[i].Cells[0].Value = chkSelTodos.Checked;
            }
        }

        private void btnInutTodos_Click(object sender, EventArgs e)
        {
            // Runs the bulk invalidation on the form's UI thread, limited to ticked rows and
            // reporting to progressBar1.
            this.Invoke((MethodInvoker)(() =>
            {
                InutilizarTodos(true, progressBar1);
            }));
        }

        /// <summary>
        /// When apenasmarcados is false, every row is processed. The header checkbox state is first
        /// copied to all rows, and the filter below accepts each row whatever its tick.
        /// </summary>
        public void InutilizarTodos(bool apenasmarcados = true, ProgressBar progressBar = null, Label lblProgress = null)
        {
            if (!apenasmarcados)
            {
                chkSelTodos_CheckedChanged(new object(), new EventArgs());
            }
            progressBar?.Invoke((MethodInvoker)(() => {
                if (progressBar != null)
                {
                    progressBar.Value = 0;
                    // The maximum reserves one step for gathering rows plus one step per grid row,
                    // counting all rows and not just selected ones. With 5 rows and 3 ticked,
                    // Maximum is 6 and the bar ends at 4.
                    progressBar.Maximum = dtgSaltos.Rows.Count + 1;
                }
            }));
            List<WSLacuna> infoSalto = new List<WSLacuna>();
            try
            {
                WSLacuna salto;
                string mensagem = "";

                bool validarRet = false;
                for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
                {
                    // A null cell means the row was never ticked. Such a row is skipped unless all
                    // rows are wanted.
                    if ((dtgSaltos.Rows[i].Cells[0].Value != null && Convert.ToBoolean(dtgSaltos.Rows[i].Cells[0].Value)) || !apenasmarcados)
                    {
                        salto = new WSLacuna();
                        salto.nCaixa = Convert.ToInt32(dtgSaltos["caixalacuna", i].Value);
                        salto.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", i].Value);
                        salto.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", i].Value);
                        salto.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", i].Value);
                        salto.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", i].Value);
                        salto.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", i].Value).ToUpper() == "EXPORTARXML";
                        salto.row = dtgSaltos.Rows[i];
                        infoSalto.Add(salto);
                    }
                }
                progressBar?.Invoke((MethodInvoker)(() => {
                    if (progressBar != null) progressBar.Value++;
                }));

                if (infoSalto.Count > 0)
                {
                    foreach (var info in infoSalto)
                    {
                        // DoEvents lets the window repaint and handle input between gaps.
                        Application.DoEvents();
                        clsGeralPainel.InutilizarSalto(info, false, mensagem, validarRet, dtgSaltos, this, true, _mesAno.ToString("MM-yy"));
                        progressBar?.Invoke((MethodInvoker)(() => {
                            if (progressBar != null) progressBar.Value++;
                        }));
                        if (lblProgress != null && progressBar != null)
                            lblProgress.Invoke((MethodInvoker)(() => {
                                // The label leaves out the gathering step. After the first of 3
                                // gaps in a 5-row grid it shows 1/5.
                                lblProgress.Text = (progressBar.Value - 1).ToString() + "/" + (progressBar.Maximum - 1).ToString();
                            }));
                    }
                    //efetua a desmarcacao dos itens selecionados
                    for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
                    {
                        // Writing 0 clears the tick, because Convert.ToBoolean(0) is false in the
                        // selection check.
                        dtgSaltos.Rows[i].Cells[0].Value = 0;
                    }
                    MessageBox.Show("Todos os registros foram enviados para Inutilização. Os registros que não forem afetados deverão ser verificados manualmente!", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                    MessageBox.Show("Não há nenhum registro selecionado no GRID para inutilização, verifique.", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Warning);

            }
            catch (Exception ex)
            {
                // An exception from any gap ends the loop. Later gaps are not sent and their ticks
                // stay set; the error is logged and shown.
                Util.CriarLog("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "FrmPainel", "btnInutTodos_Click");
                MessageBox.Show("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void btnCancelar_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
