/*
 * Checks the record-maintenance form before a run starts, and returns true only when every rule
 * for the chosen mode passes. The branch, the tills and both dates are checked first. The mode is
 * then read from the radio buttons, and only that mode's rules are applied. The first failing rule
 * shows a message and returns false. The method also writes to shared form state: it clears
 * emailDestinatario and fills it only in log-saving mode, and it may reset
 * executarManutencaoRegistros.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Mail;
using System.Net.Mime;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using System.Xml.Serialization;
using TaltaBex;
using EvneNex.Model;
using EvneNex;
using Timer = System.Timers.Timer;

namespace CydeRo
{
	public partial class FrmPainel : Form
	{
		private bool ManutencaoRegistros_ValidarCampos()
		{
			try
			{
				// Cleared so that an address from an earlier call doesn't carry over into a mode
				// that never asks for one.
				emailDestinatario = "";
				tipoManutencaoRegistros tipoManutencaoRegistros = default(tipoManutencaoRegistros);
				if (string.IsNullOrEmpty(cboFilialProc.Text))
				{
					MessageBox.Show(this, "É necessário selecionar uma Filial.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return false;
				}
				if (chkProcCaixas.CheckedItems.Count <= 0)
				{
					MessageBox.Show(this, "É necessário informar o caixa.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return false;
				}
				// The mode branches below convert these texts with Convert.ToDateTime, so both
				// dates are checked here first.
				if (!Util.IsDate(dtProcInicio.Text))
				{
					MessageBox.Show(this, "Data Inicial inválida, verifique!", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return false;
				}
				if (!Util.IsDate(dtProcFinal.Text))
				{
					MessageBox.Show(this, "Data Final inválida, verifique!", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return false;
				}
				if (rbProcRegistros.Checked)
				{
					tipoManutencaoRegistros = tipoManutencaoRegistros.ProcessamentoRegistros;
				}
				else if (rbRecArquivos.Checked)
				{
					tipoManutencaoRegistros = tipoManutencaoRegistros.RecriarXMLFaltante;
				}
				else if (rbSalvarLogsPdv.Checked)
				{
					tipoManutencaoRegistros = tipoManutencaoRegistros.SalvarLogsPDV;
				}
				if (tipoManutencaoRegistros == tipoManutencaoRegistros.ProcessamentoRegistros)
				{
					// If a run is already flagged, answering Yes clears the flag, reports
					// NaoExecutado to monitoring and goes on validating. Answering No stops here
					// and leaves the flag set.
					if (executarManutencaoRegistros)
					{
						if (MessageBox.Show(this, "ATENÇÃO! Já havia sido inicializado o processamento dos registros, deseja abortar e gerar um novo?", "CydeRo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
						{
							executarManutencaoRegistros = false;
							ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencaoRegistros);
						}
						else
						{
							return false;
						}
					}
					// This order check runs first, so the month and year checks only compare
					// ranges whose end is on or after the start.
					if (Convert.ToDateTime(dtProcFinal.Text).Date < Convert.ToDateTime(dtProcInicio.Text).Date)
					{
						MessageBox.Show(this, "Data FIM não pode ser menor que a data INÍCIO.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					// Month and year are compared separately. January of one year to January of
					// the next passes this month check but is rejected by the year check below.
					if (Convert.ToDateTime(dtProcFinal.Text).Date.Month != Convert.ToDateTime(dtProcInicio.Text).Date.Month)
					{
						MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					if (Convert.ToDateTime(dtProcFinal.Text).Date.Year != Convert.ToDateTime(dtProcInicio.Text).Date.Year)
					{
						MessageBox.Show(this, "Os filtros devem ser executados dentro de um mesmo mês e mesmo ano.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					// Both a null list and an empty list of selected processings are rejected.
					if (filtros.listaProcessamentos == null || filtros.listaProcessamentos.Count <= 0)
					{
						MessageBox.Show(this, "Selecione pelo menos um Processamento a ser realizado", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					// When this call reports a fiscal closing for the branch up to the end date,
					// the method returns false and shows no message of its own.
					if (Util.PossuiFechamentoFiscal(Convert.ToInt32(cboFilialProc.SelectedItem), Convert.ToDateTime(dtProcFinal.Text), true))
					{
						return false;
					}
				}
				else if (tipoManutencaoRegistros == tipoManutencaoRegistros.RecriarXMLFaltante)
				{
					// Recreating files needs a single day, one till and a file type. The number
					// range fields are required only when chkRecIntervalo is checked.
					if (Convert.ToDateTime(dtProcFinal.Text).Date != Convert.ToDateTime(dtProcInicio.Text).Date)
					{
						MessageBox.Show(this, "Para recriar os arquivos, será permitido a seleção de apenas registros da mesma data.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					if (Util.PossuiFechamentoFiscal(Convert.ToInt32(cboFilialProc.SelectedItem), Convert.ToDateTime(dtProcFinal.Text), true))
					{
						return false;
					}
					if (chkProcCaixas.CheckedItems.Count > 1)
					{
						MessageBox.Show(this, "Para recriar os arquivos, será permitido a seleção de apenas um único caixa.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					if (string.IsNullOrEmpty(cboRecTipoArquivo.Text))
					{
						MessageBox.Show(this, "É necessário selecionar o Tipo de Arquivo a ser Recriado.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					if (chkRecIntervalo.Checked)
					{
						if (string.IsNullOrEmpty(cboRecTipoConsulta.Text))
						{
							MessageBox.Show(this, "É necessário selecionar o Tipo de Filtro de Consulta a ser recriado.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							return false;
						}
						if (string.IsNullOrEmpty(txtRecNumInicial.Text))
						{
							MessageBox.Show(this, "É necessário informar o Número Inicial.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							return false;
						}
						if (string.IsNullOrEmpty(txtRecNumFinal.Text))
						{
							MessageBox.Show(this, "É necessário informar o Número Final.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							return false;
						}
						// Convert.ToInt64 throws on text that is not numeric. The catch below
						// rethrows it, so the caller gets the exception instead of a false result.
						if (Convert.ToInt64(txtRecNumFinal.Text) < Convert.ToInt64(txtRecNumInicial.Text))
						{
							MessageBox.Show(this, "A numeração Final não pode ser menor que a numeração Inicial.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							return false;
						}
					}
				}
				else if (tipoManutencaoRegistros == tipoManutencaoRegistros.SalvarLogsPDV)
				{
					if (Convert.ToDateTime(dtProcFinal.Text).Date != Convert.ToDateTime(dtProcInicio.Text).Date)
					{
						MessageBox.Show(this, "Para salvar os arquivos, será permitido a seleção de apenas registros da mesma data.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					if (chkProcCaixas.CheckedItems.Count > 1)
					{
						MessageBox.Show(this, "Para salvar os arquivos, será permitido a seleção de apenas um único caixa.", "CydeRo Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						return false;
					}
					// An empty initial number is set to "0" in the text box before the run reads
					// it.
					if (txtRecNumInicial.Text == "")
					{
						txtRecNumInicial.Text = "0";
					}
					// InputBox returns an empty string when the user cancels. Validation still
					// returns true, so emailDestinatario can be empty afterwards.
					emailDestinatario = Microsoft.VisualBasic.Interaction.InputBox("Informe o e-mail", "Enviar E-mail", "", -1, -1);
				}
				return true;
			}
			catch (Exception)
			{
				// The exception is rethrown unchanged, so errors from the conversions and Util
				// calls reach the caller.
				throw;
			}
		}
	}
}
