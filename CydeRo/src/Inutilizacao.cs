/*
 * Loads the numbering gaps that InutilizacaoService returns for one branch and month into a grid,
 * one row per gap. The user then acts on a single row through its button, or on the checked rows
 * in bulk. Both paths rebuild a WSLacuna from the row's cells and hand it to
 * clsGeralPainel.InutilizarSalto, with the month taken from the last search. A row's button text
 * records whether the gap already has a protocol: "ExportarXML" if it does, "Inutilizar" if not.
 * The click paths read that text back to set Recriar, so the label and the flag must stay in step.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Reflection;
using EvneNex.DB;
using CydeRo.Model;
using EvneNex.Services;
using EvneNex.Model;
using EvneNex;

namespace CydeRo
{
    public partial class Inutilizacao : Form
    {
        /// <summary>
        /// _filial and _data are set only by the two-argument constructor. Inutilizacao_Load
        /// auto-searches only when both are set.
        /// </summary>
        private readonly InutilizacaoService _inutilizacaoService;
        private readonly int? _filial = null;
        private readonly DateTime? _data = null;
        /// <summary>
        /// Set by each search and formatted as "MM-yy" for every InutilizarSalto call. Before any
        /// search it is the default DateTime, which gives "01-01".
        /// </summary>
        private DateTime _mesAno = new DateTime();

        public Inutilizacao()
        {
            InitializeComponent();
            _inutilizacaoService = new InutilizacaoService();
        }

        public Inutilizacao(int filial, DateTime data)
        {
            InitializeComponent();
            _inutilizacaoService = new InutilizacaoService();
            _filial = filial;
            _data = data;
        }

        /// <summary>
        /// Returns the number of rows added. Rows are appended without clearing the grid, so a
        /// second call adds to the rows already shown.
        /// </summary>
        public int PesquisarePreencherSaltos(int iFilial, DateTime datames, bool usarCache = false)
        {
            int iRetorno = 0;

            try
            {
                _mesAno = datames;
                // The placeholders are replaced in place, so only the first call changes the
                // caption. For example, branch 5 in month 3 yields "005" and "03".
                grpSaltos.Text = grpSaltos.Text.Replace("@mes", datames.ToString("MM")).Replace("@ano", datames.ToString("yyyy")).Replace("@emp", iFilial.ToString("000"));

                List<WSLacuna> lista = _inutilizacaoService.PesquisarSaltosNumeracao(iFilial, datames, usarCache);

                foreach (WSLacuna dados in lista)
                {
                    DataGridViewRow r = new DataGridViewRow();
                    r.CreateCells(dtgSaltos); //Here we can give our desired size as cell count to create as many columns of my data but the column is already defined in DataGridView
                    r.Cells[dtgSaltos.Columns["filiallacuna"].Index].Value = dados.nLojaNFCe.ToString("000");
                    r.Cells[dtgSaltos.Columns["caixalacuna"].Index].Value = dados.nCaixa.ToString("000");
                    r.Cells[dtgSaltos.Columns["serielacuna"].Index].Value = dados.iSerieNFCe.ToString("000");
                    r.Cells[dtgSaltos.Columns["iniciolacuna"].Index].Value = dados.lNumNFCeIni.ToString("000000000");
                    r.Cells[dtgSaltos.Columns["finallacuna"].Index].Value = dados.lNumNFCeFin.ToString("000000000");
                    // The protocol is kept in the hidden nprot column. Its presence alone picks
                    // the button text below.
                    r.Cells[dtgSaltos.Columns["nprot"].Index].Value = Convert.ToString(dados.protocolo);

                    // These two texts are compared upper-cased in both click paths to decide
                    // Recriar. Renaming either one breaks export detection.
                    if (!string.IsNullOrEmpty(dados.protocolo))
                        r.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "ExportarXML";
                    else
                        r.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "Inutilizar";

                    dtgSaltos.Rows.Add(r); //Then we have to Add the row to the DataGridView Control

                    iRetorno++;
                }
                lblSaltosTotal.Text = iRetorno.ToString();
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                // On failure it returns the count of rows added before the error, and
                // lblSaltosTotal is left unchanged.
                return iRetorno;
            }
            return iRetorno;
        }

        private void Inutilizacao_Load(object sender, EventArgs e)
        {
            // With the parameterless constructor, nothing loads here, and the caller must call
            // PesquisarePreencherSaltos itself.
            if (_filial != null && _data != null)
            {
                clsGeralPainel.MensagemAguarde(this, "Aguarde, carregando lacunas nas numerações", (short)0);
                PesquisarePreencherSaltos((int)_filial, (DateTime)_data, true);
                clsGeralPainel.FecharAguarde = true;
            }
        }

        private void dtgSaltos_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView dgvSender = (DataGridView)sender;
            // Only the button column reacts, and a header click (RowIndex -1) is ignored.
            if (dgvSender.Columns[e.ColumnIndex] is DataGridViewButtonColumn && e.RowIndex >= 0)
            {
                string sChaves = "";
                bool bInutNFCe = false;

                //Monta Struct para inutilização
                WSLacuna dados = new WSLacuna();
                // The cells hold zero-padded strings such as "005", which Convert.ToInt32 parses
                // back to 5.
                dados.nCaixa = Convert.ToInt32(dtgSaltos["caixalacuna", e.RowIndex].Value);
                dados.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", e.RowIndex].Value);
                dados.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", e.RowIndex].Value);
                dados.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", e.RowIndex].Value);
                dados.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", e.RowIndex].Value);
                dados.row = dgvSender.Rows[e.RowIndex];
                dados.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", e.RowIndex].Value).ToUpper() == "EXPORTARXML";

                // Exporting needs a destination folder, chosen as on the panel's Inutilização tab.
                if (dados.Recriar)
                    using (FolderBrowserDialog opDir = new FolderBrowserDialog { Description = "Selecione a pasta de Destino", ShowNewFolderButton = true })
                        if (opDir.ShowDialog(this) == DialogResult.OK) sChaves = opDir.SelectedPath;

                // Because && binds tighter than ||, this runs for any "Inutilizar" row. An export
                // row runs only when a folder was chosen, so cancelling the dialog leaves sChaves
                // empty and does nothing.
                if (dados.Recriar && !string.IsNullOrEmpty(sChaves)
                        || !dados.Recriar)
                {
                    // bInutNFCe is always false here. sChaves is the chosen folder, or empty when
                    // voiding.
                    clsGeralPainel.InutilizarSalto(dados, true, sChaves, bInutNFCe, dtgSaltos, this, true, _mesAno.ToString("MM-yy"));
                }
            }
        }

        /// <summary>
        /// Copies the select-all box's state into column 0, the chkSel column, of every row.
        /// </summary>
        private void chkSelTodos_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
            {
                dtgSaltos.Rows[i].Cells[0].Value = chkSelTodos.Checked;
            }
        }

        private void btnInutTodos_Click(object sender, EventArgs e)
        {
            // The click already runs on the UI thread, so Invoke runs the bulk call synchronously.
            this.Invoke(new MethodInvoker(delegate
            {
                InutilizarTodos(true, progressBar1);
            }));
        }

        /// <summary>
        /// When apenasmarcados is false, every row is collected whatever its check state. The
        /// select-all handler call only copies the box's current state into the grid.
        /// </summary>
        public void InutilizarTodos(bool apenasmarcados = true, ProgressBar progressBar = null, Label lblProgress = null)
        {
            if (!apenasmarcados)
            {
                chkSelTodos_CheckedChanged(new object(), new EventArgs());
            }

            if (progressBar != null)
                progressBar.Invoke(new MethodInvoker(
                delegate ()
                {
                    if (progressBar != null)
                    {
                        progressBar.Value = 0;
                        // One step is reserved for the collection phase and one for each row. For
                        // example, 4 rows give Maximum 5.
                        progressBar.Maximum = dtgSaltos.Rows.Count + 1;
                    }
                }));

            List<WSLacuna> lista = new List<WSLacuna>();
            try
            {
                WSLacuna dados;

                string sChaves = "";
                bool bInutNFCe = false;

                for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
                {
                    // A row counts when its checkbox cell is non-null and true, or when every row
                    // was requested.
                    if ((dtgSaltos.Rows[i].Cells[0].Value != null && Convert.ToBoolean(dtgSaltos.Rows[i].Cells[0].Value) == true)
                        || !apenasmarcados)
                    {
                        //Monta Struct para inutilização
                        dados = new WSLacuna();
                        dados.nCaixa = Convert.ToInt32(dtgSaltos["caixalacuna", i].Value);
                        dados.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", i].Value);
                        dados.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", i].Value);
                        dados.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", i].Value);
                        dados.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", i].Value);
                        dados.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", i].Value).ToUpper() == "EXPORTARXML";
                        dados.row = dtgSaltos.Rows[i];
                        lista.Add(dados);
                    }
                }

                if (progressBar != null)
                    progressBar.Invoke(new MethodInvoker(
                    delegate ()
                    {
                        // This marks the end of the collection phase before anything is sent.
                        if (progressBar != null) progressBar.Value++;
                    }));

                if (lista.Count > 0)
                {
                    // InutilizarSalto voids every open gap of the item's store and caixa, so each
                    // caixa is sent once.
                    foreach (var item in lista.GroupBy(l => new { l.nLojaNFCe, l.nCaixa }).Select(g => g.First()))
                    {
                        // Pumps pending window messages so the grid and progress bar can repaint
                        // between calls.
                        Application.DoEvents();

                        // Only the first row of each store and caixa pair is sent. For example,
                        // rows for (1,2), (1,2) and (1,3) lead to two calls. The second argument
                        // is false here, while the single-row path passes true.
                        clsGeralPainel.InutilizarSalto(item, false, sChaves, bInutNFCe, dtgSaltos, this, true, _mesAno.ToString("MM-yy"));

                        if (progressBar != null)
                            progressBar.Invoke(new MethodInvoker(
                            delegate ()
                            {
                                if (progressBar != null) progressBar.Value++;
                            }));
                        if (lblProgress != null && progressBar != null)
                            lblProgress.Invoke(new MethodInvoker(
                            delegate ()
                            {
                                // Subtracts the collection step from both numbers. With 4 rows,
                                // after the first call Value is 2, so the label shows "1/4". Fewer
                                // groups than rows leaves the bar short of Maximum.
                                lblProgress.Text = (progressBar.Value - 1) + "/" + (progressBar.Maximum - 1);
                            }));
                    }

                    for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
                    {
                        // Unchecks every row once the batch has been sent.
                        dtgSaltos.Rows[i].Cells[0].Value = 0;
                    }

                    // The warning is shown after every group has been passed on, whatever the
                    // individual results were.
                    MessageBox.Show("Todos os registros foram enviados para Inutilização. Os registros que não forem afetados deverão ser verificados manualmente!", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                    MessageBox.Show("Não há nenhum registro selecionado no GRID para inutilização, verifique.", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            catch (Exception ex)
            {
                // Any exception in collection or sending ends the batch, and is logged and shown
                // with its stack trace.
                Util.CriarLog("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "FrmPainel", "btnInutTodos_Click");
                MessageBox.Show("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void btnCancelar_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
