/*
 * Handles the panel form's events for filter checkboxes, configuration grids, certificate cell
 * colors, the caixa list and the XML export search. Configuration edits in DtgInfo and
 * grdConfigEmpresa depend on an order of events: CellClick stores the cell's text in
 * valorConfigAnterior, then CellValueChanged checks for a blank value, an unchanged value, server
 * mode (bPainelAPI) and a password prompt before saving, and restores the stored text whenever a
 * check fails. The export search reads either the general or the inutilização filter controls,
 * queries into dtPagesExp and passes the result to a pagination routine. That routine fills the
 * grid from a worker task, and each row is added on the UI thread through Invoke. The
 * loadGridExportationXML flag blocks a new search while one is loading, and every
 * clsGeralPainel.MensagemAguarde call is paired with setting FecharAguarde to close the wait
 * message.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;
using ExportacaoXML = CydeRo.Model.ExportacaoXML;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        //Visão geral - paginção - Registros Processados.
        /*
            Autorizado = 1;
            Cancelado = 2;
            Pendente = 3;
            Inutilização = 4;
            Rejeitado = 5;
            Denegado = 10;
        */

        private void chkRecIntervalo_CheckedChanged(object sender, EventArgs e)
        {
            // The interval group box is enabled only while the checkbox is checked, so its inputs
            // cannot be edited when the interval filter is off.
            gbRecIntervalo.Enabled = chkRecIntervalo.Checked;
            // Unchecking clears both the visible inputs and the matching fields of filtros,
            // setting them to 0, so a later search does not keep an interval the user can no
            // longer see.
            if (!chkRecIntervalo.Checked)
            {                
                cboRecTipoConsulta.Text = "";
                txtRecNumInicial.Text = "";
                txtRecNumFinal.Text = "";
                filtros.tipoConsulta = 0;
                filtros.numeroInicial = 0;
                filtros.numeroFinal = 0;
            }
        }

        /// <summary>
        /// Setting Handled drops the typed character before it reaches the box. The check is per
        /// key only, so repeated dots such as "1..2" are still accepted.
        /// </summary>
        private void txtCodRej_KeyPress(object sender, KeyPressEventArgs e)
        {
            //recebe somente números, ponto(.) e teclas de controle.
            if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && e.KeyChar != '.')
                e.Handled = true;
        }

        private void cboFilialCaixaAtivos_SelectedIndexChanged(object sender, EventArgs e)
        {
            // An empty selection or "Todas" becomes -1, and any other text must be numeric,
            // because Convert.ToInt32 throws otherwise. For example, "12" loads the caixas of
            // filial 12 with the second argument true.
            int filial = (cboFilialCaixaAtivos.Text != "" && cboFilialCaixaAtivos.Text != "Todas") ? Convert.ToInt32(cboFilialCaixaAtivos.Text) : -1;
            Carregar_Caixas(filial, true);
        }

        /// <summary>
        /// Colors the cells of only two columns, g_validade and g_csc. It runs for every cell
        /// painted, so each column check decides whether that cell is styled at all.
        /// </summary>
        private void grdCerts_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            try
            {
                 
                if (e.ColumnIndex == grdCerts.Columns["g_validade"].Index)
                {
                    
                    // Red is the default, so a date that does not parse or that passed more than
                    // 20 days ago stays red.
                    e.CellStyle.BackColor = Color.Red;                    
                    if (DateTime.TryParse(e.Value.ToString(), out DateTime data))
                    {
                        // Example: a certificate that expired 5 days ago falls inside the 20-day
                        // window and turns orange, one that expired 30 days ago stays red, and one
                        // valid until next month turns green.
                        if (data > DateTime.Now.AddDays(-20) && data < DateTime.Now) //Menor que data Atual e maior que hoje-20
                        {
                            e.CellStyle.BackColor = Color.Orange;
                        }
                        else if (data >= DateTime.Now)
                        {
                            e.CellStyle.BackColor = Color.LightGreen;
                        }
                    }
                }

                //Highlight no cadastro de CSC.
                if (e.ColumnIndex == grdCerts.Columns["g_csc"].Index)
                {
                    // The CSC cell is green when it has any text and red when the text is empty.
                    e.CellStyle.BackColor = Color.LightGreen;
                    if (string.IsNullOrEmpty(e.Value.ToString()))
                        e.CellStyle.BackColor = Color.Red;

                }
            }
            catch (Exception)
            {
                // The catch only rethrows, so formatting errors reach the grid unchanged.
                throw;
            }
           
        }

        private void txtRecNumInicial_KeyUp(object sender, KeyEventArgs e)
        {
            // Key value 13 is Enter, which moves the cursor from the initial number box to the
            // final number box.
            if (e.KeyValue == 13)
            {
                txtRecNumFinal.Focus();
            }
        }
        /// <summary>
        /// Saves one configuration value when a DtgInfo cell is edited. It relies on
        /// DtgInfo_CellClick having stored the value shown before the edit in valorConfigAnterior,
        /// and every rejected edit writes that stored value back.
        /// </summary>
        private void DtgInfo_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                // Skips events raised while the grid is hidden or has no current cell, which can
                // happen while the grid is being filled.
                if (!DtgInfo.Visible || DtgInfo.CurrentCell == null)
                    return;

                if (DtgInfo.CurrentCell.Value == null  || string.IsNullOrEmpty(DtgInfo.CurrentCell.Value.ToString()))
                {
                    // Writing the old value back raises this event again. That nested call ends at
                    // the equality check below because the value now matches valorConfigAnterior.
                    DtgInfo.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Valor não pode ficar em branco, verifique!");
                    return;
                }

                // An unchanged value needs no save and no password prompt.
                if (DtgInfo.CurrentCell.Value.ToString().Equals(valorConfigAnterior))
                    return;

                // Changes are accepted only when bPainelAPI is set. Otherwise the cell is reverted
                // before the password is asked for.
                if (!bPainelAPI)
                {
                    DtgInfo.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Somente é permitido realizar alterações no Servidor, não será possível gravar!");
                    return;
                }
                //Solicita senha da Linear
                if (!Model.clsGeralPainel.SenhaLinear())
                {
                    // A failed or cancelled password reverts the cell without a message.
                    DtgInfo.CurrentCell.Value = valorConfigAnterior;
                    return;
                }


                // The cell's Tag names the setting. Cells without a Tag are read-only and are
                // reverted in the else branch below.
                if (DtgInfo.CurrentCell.Tag != null)
                {
                    // The wait message opened here must be closed on every path, which is why the
                    // unknown-tag branch, the end of the method and the catch all set
                    // FecharAguarde.
                    clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...");


                    //valida se caminho é válido!
                    if (DtgInfo.CurrentCell.Tag.ToString() == "PASTACONT")
                    {
                        // The folder is created if it does not exist. The path is saved to
                        // configWS and written with Gravar only when that step succeeds.
                        if (CriaeValidaPath(DtgInfo.CurrentCell.Value.ToString()))
                        {
                            clsGeralBM.configWS.PastaCONT = DtgInfo.CurrentCell.Value.ToString();
                            clsGeralBM.configWS.Gravar();
                            MessageBox.Show("Caminho da pasta de Contingência Atualizada!");
                        }                           
                        else
                        {
                            MessageBox.Show("Não é possível configurar um caminho inválido! Configure um caminho correto.");
                            // An invalid folder restores the previous path in the cell, so the
                            // grid keeps showing what configWS still holds.
                            DtgInfo.CurrentCell.Value = valorConfigAnterior;
                        }
                        
                    }
                    else if (DtgInfo.CurrentCell.Tag.ToString() == "PASTAPEND")
                    {
                        // Same steps as the contingency folder, applied to the pending folder
                        // setting PastaPEND.
                        if (CriaeValidaPath(DtgInfo.CurrentCell.Value.ToString()))
                        {
                            clsGeralBM.configWS.PastaPEND = DtgInfo.CurrentCell.Value.ToString();
                            clsGeralBM.configWS.Gravar();
                            MessageBox.Show("Caminho da pasta de PENDENTES Atualizada!");
                        }
                            
                        else
                        {
                            MessageBox.Show("Não é possível configurar um caminho inválido! Configure um caminho correto.");
                            DtgInfo.CurrentCell.Value = valorConfigAnterior;
                        }
                    }
                    else if (DtgInfo.CurrentCell.Tag.ToString() == "PROCESSARCONTPEND")
                    {
                        // The cell value must convert to a 16-bit integer. Non-numeric text
                        // throws, and the catch closes the wait message and rethrows.
                        clsGeralBM.configWS.ProcessarCONTPEND = Convert.ToInt16(DtgInfo.CurrentCell.Value);
                        clsGeralBM.configWS.Gravar();
                        MessageBox.Show("Parâmetro CONTPEND Atualizado!");
                    }
                   
                    else
                    {
                        // This tag opened the wait message above but has no save rule, so the
                        // message is closed before returning.
                        clsGeralPainel.FecharAguarde = true;
                        DtgInfo.CurrentCell.Value = valorConfigAnterior;
                        MessageBox.Show("Parâmetro não permite alteração, não será possível gravar!");                        
                        return;
                    }

                }
                else
                {
                    // No wait message was opened on this path, so only the value is restored.
                    DtgInfo.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Parâmetro não permite alteração, não será possível gravar!");
                    return;
                }
                clsGeralPainel.FecharAguarde = true;
            }
            catch (Exception)
            {
                clsGeralPainel.FecharAguarde = true;
                throw;
            }
        }

        /// <summary>
        /// Returns true when the folder already exists or could be created. Any exception from
        /// Directory.CreateDirectory, such as a path with invalid characters, an empty path or
        /// denied access, gives false instead of being thrown.
        /// </summary>
        private bool CriaeValidaPath(string path)
        {
            try
            {
                if (!Directory.Exists(path)) Directory.CreateDirectory(path);
                return true;
            }
            catch 
            {
                return false;
            }
        } 
        /// <summary>
        /// Stores the clicked cell's current text before any edit, to be compared and restored by
        /// DtgInfo_CellValueChanged. A null value leaves the previous valorConfigAnterior in place.
        /// </summary>
        private void DtgInfo_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                if (DtgInfo.Visible && DtgInfo.CurrentCell != null && DtgInfo.CurrentCell.Value != null)
                    valorConfigAnterior = DtgInfo.CurrentCell.Value.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Applies the same steps as DtgInfo_CellValueChanged to the company grid, and shares the
        /// same valorConfigAnterior field. The only editable setting here is the RX folder.
        /// </summary>
        private void grdConfigEmpresa_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                // Skips events raised while the grid is hidden or has no current cell.
                if (!grdConfigEmpresa.Visible || grdConfigEmpresa.CurrentCell == null)
                    return;

                if (grdConfigEmpresa.CurrentCell.Value == null || string.IsNullOrEmpty(grdConfigEmpresa.CurrentCell.Value.ToString()))
                {
                    // As in DtgInfo, restoring the old value raises this event again, and that
                    // call returns at the equality check.
                    grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Valor não pode ficar em branco, verifique!");
                    return;
                }

                if (grdConfigEmpresa.CurrentCell.Value.ToString().Equals(valorConfigAnterior))
                    return;

                if (!bPainelAPI)
                {
                    grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Somente é permitido realizar alterações no Servidor, não será possível gravar!");
                    return;
                }
                //Solicita senha da Linear
                if (!Model.clsGeralPainel.SenhaLinear())
                {
                    grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                    return;
                }

                // Only cells tagged "RX" can be saved. Any other tag, or no tag, reverts the cell.
                if (grdConfigEmpresa.CurrentCell.Tag != null)
                {
                    if (grdConfigEmpresa.CurrentCell.Tag.ToString() == "RX")
                    {                        
                        clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...");
                        // Inserir takes the row's filial, RX folder and CNPJ, read from fixed cell
                        // positions 1, 2 and 0. Reordering the grid columns would pass the wrong
                        // values.
                        var configRX = new ConfiguracaoWSLinearLoja();
                        var ret = configRX.Inserir(Convert.ToInt32(grdConfigEmpresa.CurrentRow.Cells[1].Value), // Filial
                                                   grdConfigEmpresa.CurrentRow.Cells[2].Value.ToString(),        // Caminho Pasta RX
                                                   Convert.ToInt64(grdConfigEmpresa.CurrentRow.Cells[0].Value)); // Cnpj
                        if(ret)
                        {
                            MessageBox.Show("Caminho da pasta de RX Atualizada!");

                        }
                        else
                        {
                            // A false return from Inserir restores the previous folder text, so
                            // the grid matches the stored setting.
                            grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                            MessageBox.Show("Falha ao atualizar o caminho da pasta de RX!");
                        }
                        clsGeralPainel.FecharAguarde = true;
                    }
                    else
                    {
                        grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                        MessageBox.Show("Parâmetro não permite alteração, não será possível gravar!");                        
                        return;
                    }

                }
                else
                {
                    grdConfigEmpresa.CurrentCell.Value = valorConfigAnterior;
                    MessageBox.Show("Parâmetro não permite alteração, não será possível gravar!");
                    return;
                }
                clsGeralPainel.FecharAguarde = true;
            }
            catch (Exception)
            {
                clsGeralPainel.FecharAguarde = true;
                throw;
            }
        }
        /// <summary>
        /// Stores the clicked cell's text for grdConfigEmpresa_CellValueChanged. Both grids share
        /// valorConfigAnterior, so the last clicked cell in either grid supplies the value to
        /// restore.
        /// </summary>
        private void grdConfigEmpresa_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                if (grdConfigEmpresa.Visible && grdConfigEmpresa.CurrentCell != null && grdConfigEmpresa.CurrentCell.Value != null)
                    valorConfigAnterior = grdConfigEmpresa.CurrentCell.Value.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Processamentos visão geral XML Cancelados
        private void chkProcXMLCancRVEfetivo_CheckedChanged(object sender, EventArgs e)
        {

            // Each check adds the processing type to the filter list and each uncheck removes it.
            // The list therefore mirrors the checkbox state as long as every change goes through
            // this handler.
            if (chkProcXMLCancRVEfetivo.Checked)
            {
                filtros.listaProcessamentos.Add(TipoProcessamento.XMLCanceladoRVEfetivo);
            }
            else
            {
                filtros.listaProcessamentos.Remove(TipoProcessamento.XMLCanceladoRVEfetivo);
            }
        }

        private void chkProcXMLEfetivoRVCancelado_CheckedChanged(object sender, EventArgs e)
        {
           
            // Same add and remove pairing as above, for the opposite case, where the XML is
            // effective and the RV is cancelled.
            if (chkProcXMLEfetivoRVCancelado.Checked)
            {
                filtros.listaProcessamentos.Add(TipoProcessamento.XMLEfetivoRVCancelado);
            }
            else
            {
                filtros.listaProcessamentos.Remove(TipoProcessamento.XMLEfetivoRVCancelado);
            }
        }



        private void LstCaixas_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void LstCaixas_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            try
            {

                // With no item selected, SelectedIndices[0] throws. The catch below logs that
                // error instead of opening a window.
                int index = LstCaixas.SelectedIndices[0];
                if (index >= 0)
                {
                    // The item's Tag holds the caixa address. It is passed to FrmVnc with port
                    // 5903, and ShowDialog blocks this form until that window closes.
                    string IPCaixa = Convert.ToString(LstCaixas.Items[LstCaixas.SelectedIndices[0]].Tag);
                    FrmVnc frm = new FrmVnc
                    {
                        IPCaixa = IPCaixa,
                        NPortaCaixa = 5903,
                    };
                    frm.ShowDialog();
                }
            }
            catch(Exception ex)
            {
                // Failures are only logged, so a double-click that opens nothing gives the user no
                // message.
                Util.CriarLog("Erro: "+ ex.Message, nameof(FrmPainel), "LstCaixas_MouseDoubleClick");
            }
        }

        #region "Navegação Grid Exportação XML"
        private void pctWarningGeneric_Click(object sender, EventArgs e)
        {
            // The help article opens only when the last warning shown was the regional-format one.
            // Other warning kinds make this click do nothing.
            if (clsGeralPainel.clickWarnning == clsGeralPainel.OptionsWarning.Regionaloptions) {
                System.Diagnostics.Process.Start("https://atendimento.example/kb/pt-br/article/95672/correcao-formatacao-formato-americano?ticketId=&q=");
            }
        }

        #endregion

        private void chkProt_CheckedChanged(object sender, EventArgs e)
        {

        }

        #region "Exportação XML"
        private void btnPesquisarExp_Click(object sender, EventArgs e)
        {
            LoadGridExportationXML();
        }

        /// <summary>
        /// Reads the filters for the requested export type, validates them, and starts LoadGrid
        /// unless a load is already running. Empty filial becomes -1, and empty serie or number
        /// boxes become 0.
        /// </summary>
        private void LoadGridExportationXML(ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacaoXML = ExportacaoXML.TipoExportacaoXMLEnum.Todos)
        {
            try
            {
                int filial;
                int serie;
                int numIni;
                int numFin;
                // The two inutilização types read a separate set of controls, so the general
                // export filters do not affect them.
                if (_tipoExportacaoXML == ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao || _tipoExportacaoXML == ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto)
                {
                    filial = cboExportInutFilial.Text != "" ? Convert.ToInt32(cboExportInutFilial.Text) : -1;
                    // Spaces are removed only to test for emptiness. int.Parse then reads the
                    // original text, so " 12 " parses to 12 while "1 2" throws and is logged by
                    // the catch.
                    serie = (txtExportInutSerie.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtExportInutSerie.Text) : 0);
                    numIni = (txtExportInutNumIni.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtExportInutNumIni.Text) : 0);
                    numFin = (txtExportInutNumFIn.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtExportInutNumFIn.Text) : 0);
                }
                else
                {
                    filial = cboFilialExp.Text != "" ? Convert.ToInt32(cboFilialExp.Text) : -1;
                    serie = (txtSerieExp.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtSerieExp.Text) : 0);
                    numIni = (txtNumIniExp.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtNumIniExp.Text) : 0);
                    numFin = (txtNumFinExp.Text.Replace(" ", string.Empty) != "" ? int.Parse(txtNumFinExp.Text) : 0);
                }
                // The filter group is disabled during the search and enabled again in finally,
                // even when parsing or loading throws.
                gbFiltroExportacaoXML.Enabled = false;
                if (ConsistsFieldsExportationXML(_tipoExportacaoXML) == true)
                {
                    // A search started while loadGridExportationXML is still true is ignored
                    // without a message.
                    if (!loadGridExportationXML)
                    {
                        loadGridExportationXML = true;
                        switch (_tipoExportacaoXML)
                        {
                            case ExportacaoXML.TipoExportacaoXMLEnum.Todos:
                                // The dates come from the general pickers through
                                // Convert.ToDateTime, so their text must parse in the current
                                // culture.
                                LoadGrid(_tipoExportacaoXML, filial, Convert.ToDateTime(dtInicialExp.Text), Convert.ToDateTime(dtFinalExp.Text), serie, numIni, numFin);
                                break;
                            case ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao:
                            case ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto:
                                LoadGrid(_tipoExportacaoXML, filial, Convert.ToDateTime(dtExportInutDataInicial.Text), Convert.ToDateTime(dtExportInutDataFim.Text), serie, numIni, numFin);
                                break;
                            default:

                                break;
                        }
                        
                    }
                }
            }
            catch (System.Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, nameof(FrmPainel), nameof(LoadGridExportationXML));
            }
            finally
            {
                gbFiltroExportacaoXML.Enabled = true;
            }
        }

        private void LoadGrid(ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacaoXML, int _filial, DateTime _dataInicial, DateTime _dataFinal, int serie = 0,
                              long numIni = 0, long numFin = 0)
        {
            try
            {
                // Runs the query for every type except Inutilizacao_MesSalto and stores the result
                // in dtPagesExp. It then hands off to the pagination routine for that type.
                clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...");
                // Inutilizacao_MesSalto skips the query, so dtPagesExp keeps the result of the
                // previous search when the finally block reads it.
                if (_tipoExportacaoXML != ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto)
                {
                    string query = clsGeralPainel.LoadQueryGridExportationXML(_filial, _dataInicial, _dataFinal, _tipoExportacaoXML, serie, numIni, numFin);
                    dtPagesExp = BaseModel.ExecutaQueryDT(query);
                    Refresh();
                }

                clsGeralPainel.MensagemAguarde(this, "Aguarde, atualizando registros...");
                switch (_tipoExportacaoXML)
                {
                    case ExportacaoXML.TipoExportacaoXMLEnum.Todos:
                        // ProcessPagination_Todos is async void, so control returns here at its
                        // first await while the grid is still filling.
                        ProcessPagination_Todos();
                        break;
                    case ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao:
                        // Passing false makes the routine load rows from dtPagesExp, not from a
                        // list of gaps.
                        ProcessPagination_Inutilizacao(false);
                        break;
                    case ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto:
                        {
                            // The monthly table comes only from _dataFinal in MMyy form, whatever
                            // _dataInicial is. Month 07 of a year ending in 25 gives
                            // cydero0725_arqs.
                            string tableArqs = "wslinear" + _dataFinal.ToString("MMyy") + "_arqs";
                            // The task is started and not awaited, so errors inside it are not
                            // caught by this method's catch.
                            Task.Run(() =>
                            UpdatesGridRecordExportationXML_MesSalto(
                               _tipoExportacaoXML,
                               tableArqs,
                               _filial,
                               _dataInicial,
                               _dataFinal));
                        }
                        break;
                    default:

                        break;
                }
            }
            catch (Exception ex)
            {
                // A failed query or hand-off clears the flag so the user can search again.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, nameof(FrmPainel), nameof(LoadGrid));
                loadGridExportationXML = false;
            }
            finally
            {
                // For Inutilizacao_MesSalto the wait message, the loadGridExportationXML flag and
                // the navigation box are left as they are here, because the task started above is
                // still running. For Todos the flag is cleared by ProcessPagination_Todos.
                if (_tipoExportacaoXML != ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto)
                {
                    clsGeralPainel.FecharAguarde = true;
                    if (_tipoExportacaoXML != ExportacaoXML.TipoExportacaoXMLEnum.Todos)
                        loadGridExportationXML = false;
                    // Navigation is enabled only when the result has more rows than qtdLinhaMax,
                    // which means more than one page.
                    grbNavegacaoExp.Enabled = (dtPagesExp.Rows.Count > 0 && dtPagesExp.Rows.Count > qtdLinhaMax);
                }
            }
        }



        #endregion

        /// <summary>
        /// Processa a paginação dos registros de Exportação XML
        /// </summary>
        private async void ProcessPagination_Inutilizacao(bool MesSalto = false, List<WSLacuna> lacunas = null)
        {
            // Clears dgExportInut, then fills it on a worker task either from the gap list
            // (MesSalto) or from dtPagesExp. It then shows the row count. Because the method is
            // async void, its own catch logs every failure.
            try
            {
                bool ret = false;

                dgExportInut.Rows.Clear();
                if (MesSalto)
                    ret = await Task.Run(() => UpdatesGridRecordExportationXML(ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto, null, ref dgExportInut, lacunas));
                else
                    ret = await Task.Run(() => UpdatesGridRecordExportationXML(ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao, dtPagesExp, ref dgExportInut));

                // Runs after the await, back on the UI thread, so the count below includes every
                // row added through Invoke.
                dgExportInut.Refresh();
                if (dgExportInut.Rows.Count > 0)
                    lblRegistrosExpInut.Text = "Total de Registros: " + dgExportInut.Rows.Count.ToString();
                else
                    lblRegistrosExpInut.Text = "Total de Registros: 0";
                // Select-all is offered only when there are rows to select.
                chkTodosExpInut.Enabled = (dgExportInut.Rows.Count > 0);
                lblRegistrosExpInut.Refresh();
                Refresh();
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao processar paginação: " + ex.Message + " / " + ex.StackTrace, nameof(FrmPainel), nameof(ProcessPagination_Inutilizacao));
            }
        }

        /// <summary>
        /// Processa a paginação dos registros de Exportação XML
        /// </summary>
        private async void ProcessPagination_Todos()
        {
            try
            {
                // Pages hold 21 rows. This local size is separate from the qtdLinhaMax field that
                // LoadGrid uses to enable navigation.
                int qtdLinhaMaxExp = 21;
                int TotalPages = 0;

                paginacaoExp.Clear();

                PosAtualExp = 0;
                PosFimExp = qtdLinhaMaxExp - 1;

                #region "Cálculo Paginação"

                if (dtPagesExp != null)
                {
                    qtdRegs = dtPagesExp.Rows.Count;
                    // The division rounds the page count up. Example: 50 rows give 50 / 21 = 2
                    // with remainder 8, so TotalPages is 3.
                    TotalPages = qtdRegs / qtdLinhaMaxExp;
                    if ((qtdRegs % qtdLinhaMaxExp) > 0)
                        TotalPages++;

                    // With fewer than 21 rows the first and only page ends at the last row. For 0
                    // rows this gives -1, and no page is created.
                    if (qtdRegs < qtdLinhaMaxExp)
                        PosFimExp = qtdRegs - 1;

                    // Each pass records the current range, then moves both bounds ahead by 21.
                    // Tracing 50 rows gives pages 0–20 and 21–41, then 42–62, which is cut to
                    // 42–49 on the last pass.
                    for (var i = 1; i <= TotalPages; i++)
                    {
                        Paginacao pagina = new Paginacao();
                        pagina.idPage = i;

                        pagina.PosIni = PosAtualExp;
                        PosAtualExp = PosFimExp + 1;
                        pagina.PosFim = PosFimExp;
                        PosFimExp += qtdLinhaMaxExp;

                        if (PosFimExp > qtdRegs && i == TotalPages)
                        {
                            PosFimExp = qtdRegs - 1;
                            pagina.PosFim = PosFimExp;
                        }
                        paginacaoExp.Add(pagina);
                    }
                    // The page position is reset so the grid opens on the first page.
                    PosAtualExp = 0;

                    clsGeralPainel.FecharAguarde = true;
                }
                else
                {
                    clsGeralPainel.FecharAguarde = true;
                    
                }
                #endregion

                dtgExportacaoXML.Rows.Clear();
                dgExportInut.Rows.Clear();
                
                bool ret = false;


                // The flag is set here and cleared after the await, which keeps new searches
                // blocked while rows are still being added.
                loadGridExportationXML = true;
                // The label shows the current page over the total, for example 1/3 for 50 rows.
                // With no rows it shows 1/0.
                lblPagesExp.Text = (PosAtualExp + 1) + "/" + paginacaoExp.Count;

                //Carrega grid de Exportação XML
                if (paginacaoExp.Count > 0)
                {
                    // Clone copies only the schema. The loop then copies the rows of the first
                    // page, so the worker receives at most 21 rows.
                    DataTable dtPage = dtPagesExp.Clone();
                    PosIniExp = paginacaoExp[PosAtualExp].PosIni;
                    for (; PosIniExp <= paginacaoExp[PosAtualExp].PosFim; PosIniExp++)
                    {
                        DataRow dr = dtPage.NewRow();
                        DataRow sourceRow = dtPagesExp.Rows[PosIniExp];
                        dr.ItemArray = sourceRow.ItemArray;
                        dtPage.Rows.Add(dr);
                    }
                    // This async void method returns to LoadGrid at this await. LoadGrid's finally
                    // then runs while rows are still being added on the worker thread, so the flag
                    // is cleared here once loading ends.
                    ret = await Task.Run(() => UpdatesGridRecordExportationXML(ExportacaoXML.TipoExportacaoXMLEnum.Todos, dtPage, ref dtgExportacaoXML));
                }
                else
                    ret = await Task.Run(() => UpdatesGridRecordExportationXML(ExportacaoXML.TipoExportacaoXMLEnum.Todos, dtPagesExp, ref dtgExportacaoXML));
             
                dtgExportacaoXML.Refresh();
                loadGridExportationXML = false;
                // Shows the full result count padded to nine digits, for example 000000050, not
                // the size of the current page.
                lblRegistrosExpInut.Text = "Registros Encontrados: " + (dtPagesExp.Rows.Count).ToString("000000000") + " ";
                chkTodosExpInut.Enabled = (dtPagesExp.Rows.Count > 0);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao processar paginação: " + ex.Message + " / " + ex.StackTrace, nameof(FrmPainel), "ProcessPagination");
                loadGridExportationXML = false;
            }
        }

        /// <summary>
        /// Seta os valores dos DateTimePickes a partir de um evento externo.
        /// </summary>
        public void SetarObjetosExternos(DateTime dataInicio, DateTime dataFim)
        {
            // Assigning Value raises each picker's ValueChanged event, and a date outside the
            // picker's MinDate to MaxDate range throws.
            cboData.Value = dataInicio;
            cboDataFim.Value = dataFim;
        }


        /// <summary>
        /// Preenche as grids com o resultado das pesquisas
        /// </summary>
        /// <param name="_dt"></param>
        private bool UpdatesGridRecordExportationXML(ExportacaoXML.TipoExportacaoXMLEnum _tipoExportacaoXML, DataTable _dt, ref DataGridView _dtgExportacaoXML, List<WSLacuna> _wsLacuna = null)
        {
            // Runs on a worker thread. Each row is built here and then added on the UI thread
            // through Invoke, which waits until the row is added, so rows keep the order of the
            // source. It returns false after logging any exception and true otherwise, including
            // when neither branch applies.
            try
            {
                string tipoNota;

                if (_dt != null && _tipoExportacaoXML != ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto)
                {
                    foreach (DataRow rs in _dt.Rows)
                    {
                        DataGridViewRow linha = new DataGridViewRow();
                        linha.CreateCells(_dtgExportacaoXML);
                        tipoNota = ReturnExportationType(rs);
                        switch (_tipoExportacaoXML)
                        {
                            case ExportacaoXML.TipoExportacaoXMLEnum.Todos:
                                UpdatesGridRecord(ref _dtgExportacaoXML, tipoNota, rs, ref linha, "", null);
                                Invoke(new MethodInvoker(delegate { dtgExportacaoXML.Rows.Add(linha); }));
                                break;
                            case ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao:
                                UpdatesGridRecord(ref _dtgExportacaoXML, tipoNota, rs, ref linha, "Inut", null);
                                Invoke(new MethodInvoker(delegate { dgExportInut.Rows.Add(linha); }));
                                break;
                            default:
                                break;
                        }

                        linha.Dispose();
                    }
                    _dtgExportacaoXML.ScrollBars = ScrollBars.Both;
                    loadGridExportationXML = false;
                }

                // Each gap entry becomes a row labeled "Inutilização Manual". UpdatesGridRecord
                // receives no DataRow and reads the entry instead.
                if (_wsLacuna != null && _tipoExportacaoXML == ExportacaoXML.TipoExportacaoXMLEnum.Inutilizacao_MesSalto)
                {
                    
                    foreach (var registro in _wsLacuna)
                    {
                        DataGridViewRow linha = new DataGridViewRow();
                        linha.CreateCells(_dtgExportacaoXML);
                        tipoNota = "Inutilização Manual";
                        UpdatesGridRecord(ref _dtgExportacaoXML, tipoNota, null, ref linha, "Inut", registro);
                        Invoke(new MethodInvoker(delegate { dgExportInut.Rows.Add(linha); }));

                        linha.Dispose();
                    }
                    _dtgExportacaoXML.ScrollBars = ScrollBars.Both;
                    loadGridExportationXML = false;
                }

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, nameof(FrmPainel), nameof(UpdatesGridRecordExportationXML));
                return false;
            }
        }

        /// <summary>
        /// Determina o tipo de nota retornada na linha a ser adicionada na grid
        /// </summary>
        /// <param name="rs"></param>
        /// <returns></returns>
        private static string ReturnExportationType(DataRow rs)
        {
            // Maps the exptipo column to the label shown in the grid. A null column value makes
            // Convert.ToInt32 throw, which the calling method logs and answers with false.
            string tipoNota;
            switch (Convert.ToInt32(rs["exptipo"]))
            {
                case 1:// "Autorizado";
                    tipoNota = "Autorizado";
                    break;
                case 2:// "Cancelado";
                    tipoNota = "Cancelado";
                    break;
                case 3:// "Pendente";
                    tipoNota = "Pendente";
                    break;
                case 4:// "Inutilização";
                    // An inutilização whose exptipoarq is 3 gets the same label as exptipo 7, so
                    // the two cases look the same in the grid.
                    if (Convert.ToInt32(rs["exptipoarq"]) == 3)
                        tipoNota = "Inutilização de Pendente";
                    else
                        tipoNota = "Inutilização";
                    break;
                // Both 0 and 5 are shown as Rejeitado.
                case 0:// "Rejeitado":
                case 5:// "Rejeitado";
                    tipoNota = "Rejeitado";
                    break;
                case 6:// CANC Pendente
                    tipoNota = "CANC Pendente";
                    break;
                case 7:// InutPendente
                    tipoNota = "Inutilização de Pendente";
                    break;
                case 9:// "Contigências";
                    tipoNota = "Contigências";
                    break;
                case 10:// "Denegado";
                    tipoNota = "Denegado";
                    break;
                case 11:// "Inutilizacao_Manual";
                    tipoNota = "Inutilização Manual";
                    break;
                default:   //"Não identificado"
                    // Codes with no case, such as 8 or 12, are labeled "Não Identificado" and are
                    // not treated as errors.
                    tipoNota = "Não Identificado";
                    break;
            }

            return tipoNota;
        }
    }
}
