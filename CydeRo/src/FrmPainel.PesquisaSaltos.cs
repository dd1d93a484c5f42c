/*
 * Handles three jobs for the panel form: sending a command to process contingencies and pending
 * files for chosen branches, limiting what can be typed in four numeric text boxes, and listing
 * numbering gaps in a grid. The gap search runs the service query on a worker thread and then
 * fills dtgSaltos with one row per missing number. Each row's button cell reads "ExportarXML" when
 * the gap has a protocol and "Inutilizar" otherwise. SelecionarPastaExportacao returns the user's
 * export choices through ref parameters.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using EvneNex.Services;
using EvneNex.Model;
using CydeRo.Model;
using System.Threading.Tasks;

namespace CydeRo
{
	public partial class FrmPainel : Form
	{
		/// <summary>
		/// The handler checks the sender's name, so it can serve more than one button. Only
		/// "btnContPendpLoja" builds a branch list; any other sender passes an empty string to
		/// WsProcessarCont_Pend.
		/// </summary>
		private void btnContPend_Click_1(object sender, EventArgs e)
        {
            try
            {
				dynamic Retorno = null;
				dynamic RetornoWS = null;

                txtResult.Text = "";
                string sMsg = "";
                string sLojas = "";
                if (clsGeralPainel.ValidaCaminhosConfiguracaoWS(ref sMsg, this))
                {
					if (((Button)sender).Name == "btnContPendpLoja")
					{
						foreach (var l in lstFiliais.CheckedItems){
							if (sLojas.Trim() != "") sLojas += "|";
							// Each checked item must begin with a three-digit code. Parsing drops
							// leading zeros, so items "007 ..." and "012 ..." give "7|12". A
							// non-numeric prefix throws and is reported by the catch below.
							sLojas += Convert.ToInt32(l.ToString().Substring(0,3)).ToString();
						}
					}
                    clsGeralPainel.WsProcessarCont_Pend(ref Retorno, ref RetornoWS, sLojas);
                    // A returned object with a cStat is treated as a failure. A null Retorno, or
                    // one without cStat, counts as success.
                    if (Retorno != null && Retorno.cStat != null)
                    {
                        txtResult.Text = "Não foi possível executar o comando." + "\n" + "Retorno: " + Retorno.cStat + " - " + Retorno.xMotivo;
                        MessageBox.Show("Não foi possível executar o comando." + "\n" + "Retorno: " + Retorno.cStat + " - " + Retorno.xMotivo, "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show("Um comando para execução do processamento de Contingências e arquivos Pendentes das Filiais selecionadas, foi enviado ao Serviço CydeRo.", "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                else
                {
                    MessageBox.Show(sMsg, "Painel CydeRo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            catch (Exception x)
            {
                MessageBox.Show("Falha no processamento: " + x.Message + " / " + x.StackTrace);
            }
        }

		private void txtCaixaInut_KeyPress(object sender, KeyPressEventArgs e)
		{
			// Marks the key as handled to reject anything other than control keys such as
			// Backspace, digits and the dot. Pasted text is not filtered.
			if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
			{
				e.Handled = true;
			}
		}

		private void txtSerieInut_KeyPress(object sender, KeyPressEventArgs e)
		{
			// Same keystroke filter as the cashier box.
			if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
			{
				e.Handled = true;
			}
		}

		private void txtInicioInut_KeyPress(object sender, KeyPressEventArgs e)
		{
			// Same keystroke filter as the cashier box.
			if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
			{
				e.Handled = true;
			}
		}

		private void txtFinalInut_KeyPress(object sender, KeyPressEventArgs e)
		{
			// Same keystroke filter as the cashier box.
			if (!Char.IsControl(e.KeyChar) && !Char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
			{
				e.Handled = true;
			}
		}

        private async void button9_Click(object sender, EventArgs e)
        {
			try
			{
				// VerificaEmpCFe leaves its result in the static _validaEmpCFe, which is read on
				// the next line, so the two steps must stay in this order.
				EvneNex.Util.VerificaEmpCFe(cboFilialLacunas.Text, 0);
				if (EvneNex.Util._validaEmpCFe == (int)CodigoModelo.CFe)
				{
					MessageBox.Show("Acesso Inutilização XML, não permitido para empresas emissoras de CFe.", "Inutilização XML", MessageBoxButtons.OK, MessageBoxIcon.Warning);
					return;
				}

				int iFilial = 0;
                int TotRegSaltos = 0;
                // An empty selection or "TODAS" leaves iFilial at 0. Any other text must parse as
                // an integer, or Convert throws into the catch.
                if (cboFilialLacunas.Text.Trim() != "" && cboFilialLacunas.Text.Trim().ToUpper() != "TODAS") iFilial = Convert.ToInt32(cboFilialLacunas.Text);
				
                var inutService = new InutilizacaoService();
                dtgSaltos.Rows.Clear();

                DateTime datames = Convert.ToDateTime(dtMes.Text);
                lblSaltosTotal.Text = "0";
				clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando lacunas na numeração", 0);

				// The query runs on a thread-pool thread. The await resumes on the form's thread,
				// so the grid can be filled below.
				List<WSLacuna> Lacunas = await Task.Run(() => inutService.PesquisarSaltosNumeracao(iFilial, datames, false));

                int contador = 0;
				foreach (var lacuna in Lacunas)
				{
                    // Expands each gap range into single-number rows. A gap from 101 to 103 yields
                    // three rows whose start and end both read 000000101, then 000000102, then
                    // 000000103.
                    for (var i = lacuna.lNumNFCeIni; i <= lacuna.lNumNFCeFin; i++)
                    {
                        DataGridViewRow linha = new DataGridViewRow();
                        linha.CreateCells(dtgSaltos);

                        linha.Cells[dtgSaltos.Columns["filiallacuna"].Index].Value = lacuna.nLojaNFCe.ToString("000");
                        linha.Cells[dtgSaltos.Columns["caixalacuna"].Index].Value = lacuna.nCaixa.ToString("000");
                        linha.Cells[dtgSaltos.Columns["serielacuna"].Index].Value = lacuna.iSerieNFCe.ToString("000");
                        linha.Cells[dtgSaltos.Columns["iniciolacuna"].Index].Value = i.ToString("000000000");
                        linha.Cells[dtgSaltos.Columns["finallacuna"].Index].Value = i.ToString("000000000");
                        linha.Cells[dtgSaltos.Columns["nprot"].Index].Value = Convert.ToString(lacuna.protocolo);
                        if (!string.IsNullOrWhiteSpace(lacuna.protocolo))
                            linha.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "ExportarXML";
                        else
                            linha.Cells[dtgSaltos.Columns["btnInutFaixa"].Index].Value = "Inutilizar";

                        dtgSaltos.Rows.Add(linha);
                        
					} 

                    // Counts gaps, not rows, so the total label can be lower than the number of
                    // grid rows.
                    TotRegSaltos++;
                    // After every 50 gaps, pending messages are pumped and the method yields, so
                    // the wait message and form keep repainting during long loads.
                    if (++contador % 50 == 0)
                    {
                        Application.DoEvents();
                        await Task.Yield();
                    }
                }

                lblSaltosTotal.Text = TotRegSaltos.ToString();
				// The close flag is set on both the success and the error path, so the wait
				// message is dismissed either way.
				clsGeralPainel.FecharAguarde = true;
			}
			catch (Exception ex)
            {
				clsGeralPainel.FecharAguarde = true;
				MessageBox.Show("Não foi possível buscar os saltos de numeração.\nErro: " + ex.Message, "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
        }

        /// <summary>
        /// Sets exportBox from the Yes/No answer before showing the folder dialog. Returns true
        /// only when a folder was picked; on cancel, pathStorage stays empty.
        /// </summary>
        private bool SelecionarPastaExportacao(ref string pathStorage, ref bool exportBox) 
        {
			exportBox = MessageBox.Show(this, "Inserir número do caixa como extensão do arquivo exportado?", "Exportar XML Saltos Numeração", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
			// opDir is a form field and is replaced with a new dialog on each call.
			opDir = new FolderBrowserDialog();
			opDir.Description = "Selecione a pasta de Destino";
			opDir.ShowNewFolderButton = true;
			pathStorage = "";
			if (opDir.ShowDialog() == DialogResult.OK)
				pathStorage = opDir.SelectedPath;
			return pathStorage != "";
		}
	}
}
