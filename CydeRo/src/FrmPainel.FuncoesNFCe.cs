/*
 * Menu, toolbar and checkbox handlers on the monitor grid, which send NFC-e operations (status
 * query, cancellation, XML export and viewing, pending resolution, PDV file rebuilding, RV
 * reprocessing) to worker methods. ExecutarFuncaoNFCe is the central dispatcher: it picks either
 * the current grid row or every checked row and then switches on TipoFuncao. Export and viewing do
 * not use grid rows. They use a single WSRow copied from form fields by RetornarWSRow, so those
 * fields must already hold the current record. The grid's column 0 checkboxes are the shared
 * selection state for the select-all box, the auto-update toggle and bulk cancellation.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;
using static CydeRo.Model.clsGeralPainel;

namespace CydeRo

{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// With selecionados false it acts only on the current row and checks that row's box. With
        /// selecionados true it collects every checked row, except for ExportarXML, which leaves
        /// the list empty. The fiscal-closing and SEFAZ checks use the company and date of the
        /// current row only, even when several rows are checked.
        /// </summary>
        private void ExecutarFuncaoNFCe(TipoFuncao tipo, Boolean selecionados = false)
        {
                List<DataGridViewRow> rows = new List<DataGridViewRow>();
                //Verifica se o grid possui registro, se existir realiza as buscas, caso contrario exibe msg:
                if (!selecionados || DtgMonitor.CurrentRow == null)
                {
                    // A null CurrentRow always aborts here, whatever selecionados is, because the
                    // outer condition is true whenever the inner one is.
                    if (DtgMonitor.CurrentRow == null)
                    {
                        MessageBox.Show("Não foram selecionados registros para realizar a operação, verifique!");
                        return;
                    }
                }

                rowSelect = DtgMonitor.CurrentRow;

                // Built from form fields rather than from the grid, and used only by the
                // ExportarXML case.
                List<WSRow> Rows = RetornarWSRow();

            DateTime data = Convert.ToDateTime(rowSelect.Cells["Data"].Value);
            int empresa = Convert.ToInt32(rowSelect.Cells["Filial"].Value);


            if (!selecionados)
                {
                    rowSelect.Cells["Selecionados"].Value = true;
                    rows.Add(rowSelect);
                }
                else if (selecionados && (tipo != TipoFuncao.ExportarXML))
                {
                    foreach (DataGridViewRow row in DtgMonitor.Rows)
                    {
                        if (Convert.ToBoolean(row.Cells["selecionados"].Value))
                        {
                            rows.Add(row);
                        }
                    }

                // Only reached in the multi-select path; an empty selection stops before any
                // operation runs.
                if (!(rows.Count > 0))
                    {
                        MessageBox.Show("Não foram selecionados registros para realizar a operação, verifique!");
                        return;
                    }
                }
           

            switch (tipo)
                {
                    case TipoFuncao.ConsultaChave:
                        ConsultarStatus_NFCe(rows, true);
                        break;
                    // Cancellation is skipped silently when the current row's period has a fiscal
                    // closing. Any message is left to PossuiFechamentoFiscal.
                    case TipoFuncao.CancelarNFCe:
                    {
                        if (!Util.PossuiFechamentoFiscal(empresa, data, true)) 
                            CancelarXML_NFCe(rows, true);
                    }
                        break;
                    case TipoFuncao.ExportarXML:
                        ExportarXML_NFCe(Rows, true);
                        break;
                    case TipoFuncao.VerificarPendente:
                        // Both the SEFAZ check and the fiscal-closing check must pass before
                        // pending records are resolved; a failed SEFAZ check returns immediately.
                        if (!ValidaSefazMensagem(empresa)) return;

                        if (!Util.PossuiFechamentoFiscal(empresa, data, true))
                            ResolverPendente_NFCe(rows);
                    
                    break;
                    // These three types have no action here and fall through without effect.
                    case TipoFuncao.InutilizarNumeracao:
                        break;
                    case TipoFuncao.ProcessarContingencia:
                        break;
                    case TipoFuncao.ReprocessarXML:
                        break;
                    case TipoFuncao.RecriarRV_PDV:
                    {
                        RecriarArquivo_PDV(rows, TipoArquivoRecriar.RV);
                        break;
                    }
                    case TipoFuncao.RecriarXML_PDV:
                    {
                        RecriarArquivo_PDV(rows, TipoArquivoRecriar.XML);
                        break;                       
                    }
                    case TipoFuncao.ReprocessarRV:
                        ReprocessarRV(rows);
                        break;
                }
            
        }

        /// <summary>
        /// Always returns a list of at most one element. If copying a field throws, the error is
        /// logged under "ExecutarFuncaoNFCe", FecharAguarde is set, and the list comes back empty.
        /// </summary>
        private List<WSRow> RetornarWSRow()
        {
            List<WSRow> retorno = new List<WSRow>();
            WSRow row = new WSRow();
            try
            {
                row.strDataRec = strDataRec;
                row.StrChaveNFe = StrChaveNFe;
                row.nCaixa = nCaixa;
                row.nStatus = nStatus;
                row.StrProtocoloNFCe = StrProtocoloNFCe;
                row.nLojaNFCe = nLojaNFCe;
                row.iSerieNFCe = iSerieNFCe;
                row.lNumNFCe = lNumNFCe;
                row.lNRV = lNRV;
                // The numeric status is stored as text, while Status_arq reuses nStatus.
                row.n_cStat = ncStat.ToString();
                row.Status_arq = nStatus;
                row.StrProtocoloNFCeAut = StrProtocoloNFCeAut;
                row.iTipoArq = iTipoArq;
                row.idregistro = idregistro;
                row.modelo = codigoModelo;

                retorno.Add(row);
            }
            catch (Exception ex)
            {
                FecharAguarde = true;
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ExecutarFuncaoNFCe", false ,true);
            }

            return retorno;
        }
        /// <summary>
        /// Opens a modal release dialog for the selected branch, or branch 1 when nothing is
        /// selected in cboFilial. It stores UserCode and ReasonCode in form fields and returns
        /// whether the user was released. Any exception, including unparsable branch text, is
        /// logged and yields false.
        /// </summary>
        private bool ValidaLiberacaoUsuario()
        {
            try
            {
                LiberacaoUsuario form = new LiberacaoUsuario();
                form.Loja = cboFilial.SelectedIndex == -1 ? 1 : Convert.ToInt32(cboFilial.Text);
                form.ShowDialog();

                UserCode = form.UserCode;
                ReasonCode = form.ReasonCode;

                return form.UserReleased;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "ValidaLiberacaoUsuario",false, true);
                return false;
            }
        }

        /// <summary>
        /// Each menu handler below calls the dispatcher with the default selecionados false, so it
        /// acts on the current row only.
        /// </summary>
        private void mnuStatusSefaz_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.ConsultaChave);
        }

        private async void mnuCancelNFCe_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.CancelarNFCe);
        }


        private async void mnuRecriarXML_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.ExportarXML);
        }

        private async void mnuPendentes_Click(object sender, EventArgs e)
        {
            ExecutarFuncaoNFCe(TipoFuncao.VerificarPendente);
        }


        /// <summary>
        /// Exports the current record's XML into the Temp folder under the base directory and reads
        /// the resulting path from StrPathFile. It shows the formatted XML in a non-modal viewer
        /// and then deletes the temporary file. An empty formatted result is reported as a missing
        /// file, and any exception gets a generic message.
        /// </summary>
        private void visualizarXMLToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                string filePath = "";
                string xml = "";
                List<WSRow> rows = RetornarWSRow();

                //Cria Pasta caso não exista:
                filePath = clsGeralBM.RetornaDiretorioBase() + "\\Temp";

                bool isExists = System.IO.Directory.Exists(filePath);

                // The export target must exist before ExportarXML_Path writes into it.
                if (!isExists)
                    System.IO.Directory.CreateDirectory(filePath);

                ExportarXML_Path(rows, filePath, true);

                if (File.Exists(StrPathFile))  //Verfica se o arquivo existe
                {
                    xml = FormatXML(StrPathFile);
                }

                if (xml != "")
                {
                    FrmVisualizarcs form = new FrmVisualizarcs(xml, StrPathFile);
                    form.Show();

                    if (form.Visible || form.Enabled)
                    {
                        form.Activate();
                        form.Focus();
                        form.BringToFront();
                    }

                    // The viewer has already received the XML text, so the temporary file is
                    // removed right after opening.
                    File.Delete(StrPathFile); //Deleta o arquivo 
                }
                else
                    MessageBox.Show(this, "Não foi possível localizar o arquivo.", "Visualizar XML NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

            catch (Exception)
            {
                MessageBox.Show(this, "Não foi possível visualizar o XML. Verifique!", "Visualizar XML NFCe", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Auto-update mode hides the selection column and toolbar. Unchecking chkSelAll fires its
        /// handler, which clears every row's checkbox if it was checked. Leaving auto-update
        /// restores visibility but leaves select-all unchecked.
        /// </summary>
        private void chkAtuAuto_CheckedChanged(object sender, EventArgs e)
        {
            if (chkAtuAuto.Checked)
            {
                DtgMonitor.Columns[0].Visible = false;
                tsMenu.Visible = false;
                chkSelAll.Checked = false;
                chkSelAll.Enabled = false;
            }
            else
            {
                DtgMonitor.Columns[0].Visible = true;
                tsMenu.Visible = true;
                chkSelAll.Enabled = true;
            }
                
        }

        private void chkSelAll_CheckedChanged(object sender, EventArgs e)
        {

            foreach (DataGridViewRow row in this.DtgMonitor.Rows)
            {
                // The cast assumes column 0 is a checkbox column and throws otherwise.
                DataGridViewCheckBoxCell cell = (DataGridViewCheckBoxCell)row.Cells[0];
                cell.Value = this.chkSelAll.Checked;
            }
        }

        /// <summary>
        /// Bulk cancellation of checked rows. CFe-model rows are skipped and stay checked. Rows
        /// whose period has a fiscal closing are unchecked and excluded, and a single message
        /// reports them. Unlike the dispatcher, each row is checked against its own company and
        /// date.
        /// </summary>
        private async void cancelarToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var Rows = new List<DataGridViewRow>();
            bool msg = false;

            foreach (DataGridViewRow row in this.DtgMonitor.Rows)
            {
                if (Convert.ToBoolean(row.Cells["Selecionados"].Value))
                {
                    if (Convert.ToInt32(row.Cells["modelo"].Value)!= (int)CodigoModelo.CFe)
                    {
                        int empresa = Convert.ToInt32(row.Cells["Filial"].Value);
                        DateTime data = Convert.ToDateTime(row.Cells["Data"].Value);

                        if (Util.PossuiFechamentoFiscal(empresa, data, false))
                        {
                            row.Cells["Selecionados"].Value = false;
                            msg = true;
                        }
                        else
                            Rows.Add(row);
                    }
                }
            }

            if (msg)
                MessageBox.Show(null, "Período com Fechamento Fiscal.\n Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Information);
            

            // Nothing is sent when every checked row was excluded or none were checked.
            if (Rows.Count > 0)
                CancelarXML_NFCe(Rows);
        }
    }
}
