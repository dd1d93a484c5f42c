/*
 * Event handlers for the FrmPainel panel, grouped around two grids and a few toolbar buttons. A
 * click on the gaps grid reads the row into a WSLacuna and passes it to
 * clsGeralPainel.InutilizarSalto, after asking for an export folder when the row is for re-export.
 * On the integration grid, three button columns get a centred icon drawn over them, and a click
 * opens the matching cell's JSON in FrmVisualizarcs through ExibirPayload. Other handlers build
 * the integration filter and reload the grid, open folders in Explorer, or send a pending-GED
 * command. Both grid click handlers set the shared clsGeralPainel.FecharAguarde flag when an
 * exception is caught.
 */
namespace CydeRo
{
    using System;
    using System.Windows.Forms;
    using Model;
    using EvneNex.Model;
    using EvneNex;
    using System.Runtime.Serialization.Json;
    using System.Linq;
    using System.Drawing;

        public partial class FrmPainel : Form
    {
        #region Ações no datagridview de Inutilização de Saltos NFCe
        private async void dtgSaltos_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView senderGrid = (DataGridView)sender;
            try
            {
                // Reacts only to button columns on data rows; header clicks arrive with RowIndex
                // -1 and are skipped.
                if (senderGrid.Columns[e.ColumnIndex] is DataGridViewButtonColumn && e.RowIndex >= 0)
                {
                    string pathStorage = "";
                    bool exportBox = false;
                    WSLacuna l = new WSLacuna();
                    // Each Convert call throws on non-numeric cell text; the exception lands in
                    // the catch below, which only sets the close flag.
                    l.nCaixa = Convert.ToInt32 (dtgSaltos["caixalacuna", e.RowIndex].Value);
                    l.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", e.RowIndex].Value);
                    l.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", e.RowIndex].Value);
                    l.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", e.RowIndex].Value);
                    l.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", e.RowIndex].Value);
                    l.row = senderGrid.Rows[e.RowIndex];
                    // The test ignores case because the text is upper-cased first, so a button
                    // labelled "ExportarXml" also marks the row for re-export.
                    l.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", e.RowIndex].Value).ToUpper() == "EXPORTARXML";
                    // Both arguments are passed by ref, so the chosen folder and the export flag
                    // come back from this call.
                    if (l.Recriar)
                        SelecionarPastaExportacao(ref pathStorage, ref exportBox);

                    // Re-export only goes ahead when SelecionarPastaExportacao returned a non-empty
                    // path. Otherwise nothing is sent and no wait message is opened.
                    if (!l.Recriar || (l.Recriar && !string.IsNullOrEmpty(pathStorage)))
                    {
                        // The wait message opens before the call, and the month filter is passed
                        // as a two-digit month, a dash and a two-digit year.
                        clsGeralPainel.MensagemAguarde(this, "Aguarde validando numeração...", 0);
                        clsGeralPainel.InutilizarSalto(l, true, pathStorage, exportBox, dtgSaltos, this, true, dtMes.Value.ToString("MM-yy"));
                    }
                   
                }
            }
            catch (Exception ex)
            {
                // Sets the shared flag so the wait message is not left open after a failure.
                clsGeralPainel.FecharAguarde = true;
            }
        }
       

        private void DtgMonitor_DataError(object sender, DataGridViewDataErrorEventArgs e)
        {

        }

        private void txtNFCeF_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Permitir apenas teclas de controle (Backspace, Delete, etc.), dígitos e separador.
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != (char)'.')
            {
                // Marking the key as handled drops the character, so only control keys, digits and
                // '.' reach the text box.
                e.Handled = true;
            }
        }

        private void txtSerieInut_KeyPress_1(object sender, KeyPressEventArgs e)
        {

        }
        #endregion

        #region "Integração"
        private void button10_Click(object sender, EventArgs e)
        {
           
            // The grid is reloaded with the filter text built from the current integration
            // controls.
            string sql = RetornaFiltroSQLIntegracao();
            AtualizaPainelIntegracao(sql);
        }

        private void dtgIntegracao_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            // Header cells have RowIndex -1 and keep their default painting.
            if (e.RowIndex < 0)
                return;

            // Verifica se é uma das colunas de botão
            if (e.ColumnIndex == 9 || e.ColumnIndex == 10 || e.ColumnIndex == 11)
            {

                // The normal cell, including the button face, is painted first so the icon sits on
                // top of it.
                e.Paint(e.CellBounds, DataGridViewPaintParts.All);  // Desenha a célula original

                // Desenha a imagem centralizada na célula
                int imgWidth = Properties.Resources.lupa_2_ui0_icon.Width;
                int imgHeight = Properties.Resources.lupa_2_ui0_icon.Height;

                // Centres the icon; for a cell at left 20 that is 100 wide and a 16-pixel icon, x
                // = 20 + (100 - 16) / 2 = 62.
                int x = e.CellBounds.Left + (e.CellBounds.Width - imgWidth) / 2;
                int y = e.CellBounds.Top + (e.CellBounds.Height - imgHeight) / 2;

                e.Graphics.DrawImage(Properties.Resources.lupa_2_ui0_icon, new Rectangle(x, y, imgWidth, imgHeight));
                // Without this, the default painting would run afterwards and cover the icon.
                e.Handled = true;
            }
        }

        private void dtgIntegracao_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            string json = "";

            DataGridView senderGrid = (DataGridView)sender;
            try
            {
                if (senderGrid.Columns[e.ColumnIndex] is DataGridViewButtonColumn && e.RowIndex >= 0)
                {
                    // Column 9 shows the text in column 8, column 10 the text in column 12, and
                    // column 11 the text in column 13; in every case column 7 supplies the
                    // integration name.
                    switch (e.ColumnIndex)
                    {
                        case 9:
                            // If the cell Value is null, ToString throws and the catch below
                            // handles it.
                            json = senderGrid[8, e.RowIndex].Value.ToString();
                            ExibirPayload(JsonHelper.FormatJson(json), senderGrid[7, e.RowIndex].Value.ToString(), "Visualizar Retorno");
                            
                            break;
                        case 10:
                            json = senderGrid[12, e.RowIndex].Value.ToString();                            
                            ExibirPayload(JsonHelper.FormatJson(json), senderGrid[7, e.RowIndex].Value.ToString(), "Visualizar URL");                            
                            break;
                        case 11:
                            json = senderGrid[13, e.RowIndex].Value.ToString();
                            ExibirPayload(JsonHelper.FormatJson(json), senderGrid[7, e.RowIndex].Value.ToString());
                            break;
                    }

                }
            }
            catch (Exception ex)
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }
        private void ExibirPayload(string PayLoad, string Nome_Integracao, string TituloJanela = "")
        {
            try
            {
                // An empty payload shows a not-found message instead of opening the viewer.
                if (PayLoad != "")
                {
                    // Callers that give no title, such as the column 11 case, get the default
                    // payload title.
                    if (TituloJanela == "")
                        TituloJanela = "Visualizar PayLoad da Integração";
                    FrmVisualizarcs f = new FrmVisualizarcs(PayLoad, Nome_Integracao, true);
                    f.Text = TituloJanela;
                    // Opens as a modal dialog, so the click handler waits until the viewer is
                    // closed.
                    f.ShowDialog();                  
                }
                else
                {
                    MessageBox.Show(this, "Não foi possível localizar o arquivo.", "Visualizar PayLoad de Integração", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception)
            {
                MessageBox.Show(this, "Não foi possível visualizar o XML. Verifique!", "Visualizar PayLoad de Integração", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        private void chkEntreDatas_int_CheckedChanged(object sender, EventArgs e)
        {
            if (!chkEntreDatas_int.Checked)
            {
                // The end date can be edited only while the between-dates option is checked.
                dtFinal_int.Enabled = false;
            }
            else
            {
                dtFinal_int.Enabled = true;
            }
        }
        private void button11_Click(object sender, EventArgs e)
        {
            string sDir = clsGeralBM.RetornaDiretorioBase();
            // Opens Explorer at the base directory returned by clsGeralBM.
            System.Diagnostics.Process.Start("Explorer", sDir); 
        }
        private void button12_Click(object sender, EventArgs e)
        {
            bool bComando = false;
            object oRetornoNFe = null, oRetornoNFCe = null;
            // The NFe and NFCe replies come back through the ref objects; only the NFe reply is
            // checked below.
            clsGeralPainel.ProcessarPendentesGED(ref oRetornoNFe, ref oRetornoNFCe, DateTime.Now,0);
            // Because the reply is dynamic, the cStat and xMotivo members are looked up at
            // runtime.
            dynamic retornoNFe = oRetornoNFe;
            // A reply with a non-null cStat counts as a refusal, and its code and reason are
            // shown.
            if (retornoNFe != null && retornoNFe.cStat != null)
                bComando = true;

            if (bComando)
            {
                txtResult.Text = "Não foi possível executar o comando." + "\n" +
                    "Retorno: " + retornoNFe.cStat + " - " + retornoNFe.xMotivo;

                MessageBox.Show(txtResult.Text, "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Information);

            }
            else
            {
                // With no refusal in the reply, the command is reported as sent to the service.
                MessageBox.Show("Um comando para execução do processamento de Pendentes GED, foi enviado ao Serviço CydeRo.", "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        #endregion
        private void cboFilial_SelectedIndexChanged(object sender, EventArgs e)
        {
            string filtrofili = "0";
            // Text that is not numeric falls back to "0" as the branch filter.
            if (EvneNex.Util.IsNumeric(cboFilial.Text))
                filtrofili = cboFilial.Text;
            // The cashier combo is reloaded for the selected branch.
            CarregaCaixas(filtrofili, this.cboCaixa,true);
        }

        private void button13_Click(object sender, EventArgs e)
        {
           
                if (bPainelAPI)
                {
                    string sDir = clsGeralBM.RetornaDiretorioBaseINI();
                    // The test ignores case, and a path that contains DEBUG is opened as is; any
                    // other path gets the CYDERO subfolder appended, which assumes the base path
                    // ends with a separator.
                    if (!sDir.ToUpper().Contains("DEBUG"))
                        sDir = sDir +  @"CYDERO\";
                     // This folder is opened only when bPainelAPI is true; otherwise a warning is
                     // shown.
                     System.Diagnostics.Process.Start("Explorer", sDir); 
                }
                else
                    MessageBox.Show("Para acessar a pasta do diretório da API, será necessário logar no Painel do DorvaTro do Servidor da API.", "Abrir Pasta API", MessageBoxButtons.OK, MessageBoxIcon.Warning);

           
        }
    }
}
