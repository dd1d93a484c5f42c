/*
 * Event handlers for the form that sets up and watches the monitoring Windows service: buttons
 * install, enable, start, stop and remove it, timers poll its state and its activation, and tab
 * changes reload the matching page. Installs and removals call LinearServiceManager.Program or run
 * LinearMonitor.exe from the application folder, then judge success by looking the service up
 * again rather than by an exit code. The longer operations show a wait display on a second thread
 * and abort it in a finally block. Load keeps the four periodic timers off until configuration
 * loads and the machine is confirmed as the server. The permissions button walks a two-state
 * machine: one click unlocks, the next applies.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Model.WSLinear;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearServiceManager;
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using EvneNex;
using EvneNex.Model;

namespace LinearMonitorUI
{
	public partial class ConfiguradorProcessamentos : Form
	{
		#region Botões
		/// <summary>
		/// Installs the service through LinearServiceManager, waits a fixed time, then enables the
		/// Habilitar button only if the service now reports installed. The button text is set back
		/// to "Instalar" only in the catch block.
		/// </summary>
		private void btnInstalar_Click(object sender, EventArgs e)
		{
			try
			{
				// BaseDirectory ends with a path separator, so plain concatenation yields a full
				// path to the executable in the application folder.
				string servicoExec = string.Format(@"{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory);

				if (!File.Exists(servicoExec))
				{
					MessageBox.Show("LinearMonitor.exe não encontrado!\n Coloque o arquivo atualizado na pasta do DorvaTro.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return;
				}
				btnInstalar.Text = "Instalando...";
				LimparLog();
				EscreverLog("Iniciando o processo de instalação do Linear Monitor em:\n" + string.Format(@"{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory));
				// Refresh repaints the label and log before the blocking work below, since the UI
				// thread will not paint again until the handler returns.
				Refresh();
				// Installation is skipped when the service already exists, so clicking again on an
				// installed machine goes straight to the check below.
				if (!LinearServiceManager.Program.ServicoInstalado())
				{
					LinearServiceManager.Program.InstalarDesinstalarServico("--install", servicoExec);
				}

				EscreverLog("Aguarde alguns segundos...");
				// This sleeps on the UI thread, so the window freezes for eight seconds while the
				// service registration settles before it is checked.
				System.Threading.Thread.Sleep(8000);

				// SistemaInstalado receives the fresh installed flag and its result decides which
				// message is shown.
				if (SistemaInstalado(LinearServiceManager.Program.ServicoInstalado()))
				{
					EscreverLog("Serviço instalado com sucesso!");
					btnHabilitar.Enabled = true;
				}
				else
				{
					MessageBox.Show("Não foi possível instalar o serviço do Linear Monitor. " +
						"Entre em contato com o Suporte/Desenvolvimento da Contoso Tecnologia.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					LimparLog();
				}
			}
			catch (Exception ex)
			{
				EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
				// Only the inner exception is written to the log, so an exception without one
				// leaves an empty text after the prefix.
				EscreverLog("Ocorreu erro em: " + string.Format(@"{0}", ex.InnerException));
				btnInstalar.Text = "Instalar";
			}
		}

		/// <summary>
		/// Sets the service to start automatically and to run as the local system account, then,
		/// after confirmation, enables the server and starts timerAtivacao to poll for activation.
		/// </summary>
		private void btnHabilitar_Click(object sender, EventArgs e)
		{
			try
			{
				// These two calls run before the confirmation prompt, so answering No still leaves
				// the start mode and account changed.
				SetarInicializacaoAutomatica();
				SetarUsuarioLocalSistema();
				if (MessageBox.Show("Antes de habilitar o serviço, é necessário registrar a chave do Servidor junto à Contoso Tecnologia. Caso contrário a ativação não terá efeito.\nConfirma a ativação do serviço?", "Linear Monitor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
				{
					btnHabilitar.Text = "Habilitando...";
					EscreverLog("Habilitando o serviço do Linear Monitor...");					
					Refresh();
					LinearServiceManager.Program.HabilitarServidor(false, true);

					EscreverLog("Serviço habilitado com sucesso!");
					SistemaHabilitado(true);
					lblAtivado.Text = "Linear Monitor Ativando...";
					picAtivadoEngrenagem.Visible = true;
					picDesativadoEngrenagem.Visible = false;
					EscreverLog("\nPor favor aguarde. O serviço será ativado em alguns segundos.");
					Refresh();
					// From here timerAtivacao_Tick owns the outcome; it switches itself off on
					// success or after its retry limit.
					timerAtivacao.Enabled = true;
				}
			}
			catch (System.ComponentModel.Win32Exception)
			{
				MessageBox.Show("Falha ao habilitar o serviço do Linear Monitor. Entre no sistema novamente como ADMINISTRADOR e repita a operação.", DBHelper.RecuperaNomeServicoMonitor(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				EscreverLog("Para habilitar o serviço do Linear Monitor são necessários previlégios de ADMINISTRADOR. Por favor, reinicie o sistema como ADMINISTRADOR e repita a operação.");
				SistemaHabilitado(false);
			}
			catch (Exception ex)
			{
				EscreverLog("Ocorreu um erro em:\n" + ex.InnerException);
				EscreverLog("\nAtualmente não é possível manipular o serviço do Windows, pois, provavelmente ele foi marcado para exclusão."
					+ " REINICIE o computado e tente fazer a instalação/ativação novamente.");
				MessageBox.Show("O serviço não foi habilitado/ativado. Verifique, abaixo, o log da instalação para mais informações.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				btnHabilitar.Text = "Habilitar";
				SistemaHabilitado(false);
			}
		}

		/// <summary>
		/// Polls MonitorConfig.LinearMonitorAtivado on every tick. Once the counter passes 20 it
		/// stops, reports failure and marks the service as neither activated nor enabled; on
		/// success it marks it activated and stops.
		/// </summary>
		private void timerAtivacao_Tick(object sender, EventArgs e)
		{
			if (quantidadeTentativasAtivar > 20)
			{
				timerAtivacao.Enabled = false;
				MessageBox.Show("Não foi possível ativar o Linear Monitor. Verifique sua conexão com a internet e repita o processo.\nCaso não consiga ativar o serviço, entre em contato com o Suporte/Desenvolvimento da Contoso Tecnologia.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				SistemaAtivado(false);
				SistemaHabilitado(false);
				quantidadeTentativasAtivar = 0;
			}
			else if (MonitorConfig.LinearMonitorAtivado())
			{
				SistemaAtivado(true);
				quantidadeTentativasAtivar = 0;
				timerAtivacao.Enabled = false;
				EscreverLog("Linear Monitor ativado com sucesso!");
			}
			// The counter rises on every tick, including the ticks that reset it above, so the
			// next polling run starts from one.
			quantidadeTentativasAtivar++;
			Refresh();
		}

		/// <summary>
		/// Keeps the activation page in line with the real service state, but only while that tab
		/// is shown and no activation polling is running, so it does not override timerAtivacao
		/// mid-activation.
		/// </summary>
		private void timerAtualizaTelaAtivacao_Tick(object sender, EventArgs e)
		{
			try
			{
				if (TabsGeral.SelectedIndex == (int)SelTabsGeral.AtivacaoServidor && !timerAtivacao.Enabled)
				{
					MonitorConfig config = new MonitorConfig();

					// The visible active gear stands for the displayed "activated" state; that
					// state is dropped when the service is not running or the stored token is
					// empty.
					if (picAtivadoEngrenagem.Visible)
					{
						if (!LinearServiceManager.Program.EmExecucao() || config.Token == "")
						{
							SistemaHabilitado(false);
							SistemaAtivado(false);
						}
					}
					else
					{
						// The page switches to activated only when a token exists, the service
						// runs and the service account is not the local service account.
						if ((config.Token != "" && LinearServiceManager.Program.EmExecucao()) && UsuarioLinearMonitor() != "NT AUTHORITY\\LocalService")
						{
							SistemaHabilitado(true);
							SistemaAtivado(true);
						}
					}
					// Setting the local to null does not release anything extra; config is simply
					// not used after this point.
					config = null;
				}
			}	
			catch (Exception)
			{
				throw;
			}
		}

		private void btnCopiarMensagem_Click(object sender, EventArgs e)
		{
			if (txtMensagemErro.Text != "")
			{
				// Clipboard.SetText throws on an empty string, which this check avoids.
				Clipboard.SetText(txtMensagemErro.Text);
			}
		}	

		#endregion

		#region Janela

		/// <summary>
		/// Switches all four periodic timers together, so the form never polls with only some of
		/// them running.
		/// </summary>
		private void AlteraStatusTimers(bool status)
		{
			timerProcessos.Enabled = status;
			timerAtualizaTelaAtivacao.Enabled = status;
			timerAtualizacaoAutomatica.Enabled = status;
			timerEstadoServico.Enabled = status;
		}

		/// <summary>
		/// Timers stay off while configuration loads; the process exits outright if loading fails
		/// or if this machine is not the server, and only then are the timers started.
		/// </summary>
		private void ConfiguradorProcessamentos_Load(object sender, EventArgs e)
		{
			try
			{
				AlteraStatusTimers(false);
				if (!EvneNex.DB.DBHelper.CarregaConfiguracoes())
				{
					Environment.Exit(0);
				}
				if (!Helper.MaquinaServidor())
				{
					MessageBox.Show("A interface de configuração do Linear Monitor só pode ser exibida no Servidor. Por favor, vá até o servidor MySQL e inicialize o sistema.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					Environment.Exit(0);
				}
				AlteraStatusTimers(true);
				UiToolTip.SetToolTip(BtnCopiarUrl, "Copiar Url");
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// The success notice is delivered by throwing an exception whose message the catch block
		/// shows, so both the error case and the success case end in the same message box.
		/// </summary>
		private void btnExecutarProcessamento_Click(object sender, EventArgs e)
		{
			try
			{
				// The row's Tag must hold a Processamento; a grid with no current row throws here
				// and its message is shown in the box.
				Processamento processamento = (Processamento)gridProcessamentos.Rows[gridProcessamentos.CurrentRow.Index].Tag;
				if (processamento.PossuiErro)
				{
					throw new Exception("Existe uma falha na execução deste processamento, não será possível executá-lo agora.");
				}
				Processamento.ExecutarImediatamente(processamento.IdProcessamento);
				throw new Exception("Processamento marcado para execução imediata.");
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}
		}

		private void btnPararServico_Click(object sender, EventArgs e)
		{
			// The wait display runs on its own thread because the UI thread blocks in Stop and
			// WaitForStatus below; finally aborts it and redraws the action panel whatever the
			// outcome.
			Thread aguarde = new Thread(AguardeProcessando);
			aguarde.Start();
			try
			{
				ServiceController sc = new ServiceController(DBHelper.RecuperaNomeServicoMonitor());
				sc.Stop();
				// This waits a limited time for the service to report Stopped.
				sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
			}
			catch (Exception ex)
			{
				// Only this HResult and a timeout become a message. Any other exception is rethrown
				// after the finally block closes the wait display.
				if (ex.HResult == -2146233079)
				{
					MessageBox.Show("Falha ao executar a operação, acesso negado! Entre no sistema novamente como ADMINISTRADOR e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else if (ex is System.ServiceProcess.TimeoutException)
				{
					MessageBox.Show("O serviço não respondeu a tempo. Verifique o estado do serviço e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else
				{
					throw;
				}
			}
			finally
			{
				aguarde.Abort();
				AtualizaQuadroAcoes();
			}
		}



		/// <summary>
		/// Mirrors btnPararServico_Click but starts the service and waits up to 30 seconds for
		/// Running, with the same handling of denied access, timeout and other errors.
		/// </summary>
		private void btnIniciarServico_Click(object sender, EventArgs e)
		{
			Thread aguarde = new Thread(AguardeProcessando);
			aguarde.Start();
			try
			{
				ServiceController sc = new ServiceController(DBHelper.RecuperaNomeServicoMonitor());
				sc.Start();
				// This waits a limited time for the service to report Running.
				sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
			}
			catch (Exception ex)
			{
				// Only this HResult and a timeout are turned into messages; any other exception is
				// rethrown after finally runs.
				if (ex.HResult == -2146233079)
				{
					MessageBox.Show("Falha ao executar a operação, acesso negado! Entre no sistema novamente como ADMINISTRADOR e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else if (ex is System.ServiceProcess.TimeoutException)
				{
					MessageBox.Show("O serviço não respondeu a tempo. Verifique o estado do serviço e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else
				{
					throw;
				}
			}
			finally
			{
				aguarde.Abort();
				AtualizaQuadroAcoes();
			}
		}

		/// <summary>
		/// Installs the service by running LinearMonitor.exe with --install in a hidden window,
		/// after checking that the executable exists and that the runtime is new enough.
		/// </summary>
		private void btnInstalarServico_Click(object sender, EventArgs e)
		{
			Thread aguarde = new Thread(AguardeProcessando);
			try
			{
				if (!File.Exists(string.Format(@"{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory)))
				{
					MessageBox.Show("Arquivo de instalação LinearMonitor.exe não encontrado em:\n " + AppDomain.CurrentDomain.BaseDirectory, "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					return;
				}				

				// The ReflectionContext type first appeared in .NET Framework 4.5, so a null
				// lookup means an older runtime is installed.
				if (System.Type.GetType("System.Reflection.ReflectionContext", false) == null)
				{
					MessageBox.Show("Net Framework 4.5 não encontrado. Instale o pacote de atualização .Net e tente novamente.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					return;
				}

				// The wait display starts only after both early returns, so those paths never show
				// it.
				aguarde.Start();

				using (Process proc = new Process())
				{
					proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
					proc.StartInfo.FileName = string.Format(@"{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory);
					proc.StartInfo.Arguments = string.Format(@" --install");
					proc.StartInfo.UseShellExecute = false;
					proc.StartInfo.RedirectStandardOutput = true;
					proc.StartInfo.RedirectStandardError = true;
					proc.Start();
					// WaitForExit blocks the UI thread until the installer finishes; the
					// redirected output and error streams are never read.
					proc.WaitForExit();
					// Success is judged by whether a service with the configured name now exists,
					// not by the installer's exit code.
					if (ServiceController.GetServices().Any(s => s.ServiceName == DBHelper.RecuperaNomeServicoMonitor()))
					{
						aguarde.Abort();
						MessageBox.Show("Serviço instalado com sucesso!", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					}
					else
					{
						aguarde.Abort();
						MessageBox.Show("Não foi possível instalar o serviço. Entre em contato com o suporte/desenvolvimento da Contoso Tecnologia.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					}
				}
			}
			catch (Exception ex)
			{
				if (ex.HResult == -2146233079)
				{
					aguarde.Abort();
					MessageBox.Show("Falha ao executar a operação, acesso negado! Entre no sistema novamente como ADMINISTRADOR e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else
				{
					throw;
				}
			}
			finally
			{
				aguarde.Abort();
				AtualizaQuadroAcoes();
			}
		}

		/// <summary>
		/// Removes the service by running LinearMonitor.exe with --uninstall, after a runtime
		/// check, a Yes/No confirmation and a password prompt; success means the service name is no
		/// longer listed.
		/// </summary>
		private void btnDesinstalarServico_Click(object sender, EventArgs e)
		{
			Thread aguarde = new Thread(AguardeProcessando);
			try
			{
				if (System.Type.GetType("System.Reflection.ReflectionContext", false) == null)
				{
					MessageBox.Show("Net Framework 4.5 não encontrado. Instale o pacote de atualização .Net e tente novamente.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					return;
				}

				if (MessageBox.Show("Deseja DESINSTALAR o Linear Monitor?", "Linear Monitor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
				{
					return;
				}
				// Removal goes ahead only when the entered password equals the fixed string
				// compared here; any other input, including an empty one, stops the operation.
				if (SenhaDesinstalarMonitor() != "SENHA_ADMINISTRATIVA")
				{
					System.Windows.Forms.MessageBox.Show("Senha inválida, não será possível desativar!", @"Linear Monitor", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
					return;
				}

				aguarde.Start();

				using (System.Diagnostics.Process proc = new System.Diagnostics.Process())
				{
					proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
					proc.StartInfo.FileName = string.Format(@"{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory);
					proc.StartInfo.Arguments = string.Format(@" --uninstall");
					proc.StartInfo.UseShellExecute = false;
					proc.StartInfo.RedirectStandardOutput = true;
					proc.StartInfo.RedirectStandardError = true;
					proc.Start();
					proc.WaitForExit();
					// The check is the reverse of the install handler: the operation counts as
					// done when no service with the configured name remains.
					if (!(ServiceController.GetServices().Any(s => s.ServiceName == DBHelper.RecuperaNomeServicoMonitor())))
					{
						aguarde.Abort();
						System.Windows.Forms.MessageBox.Show("Serviço removido com sucesso!", @"Linear Monitor", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
					}
					else
					{
						aguarde.Abort();
						System.Windows.Forms.MessageBox.Show("Não foi possível desinstalar o serviço. Entre em contato com o suporte/desenvolvimento da Contoso Tecnologia.", @"Linear Monitor", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
					}
				}
			}
			catch (Exception ex)
			{
				if (ex.HResult == -2146233079)
				{
					aguarde.Abort();
					MessageBox.Show("Falha ao executar a operação, acesso negado! Entre no sistema novamente como ADMINISTRADOR e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else
				{
					throw;
				}
			}
			finally
			{
				aguarde.Abort();
				AtualizaQuadroAcoes();
			}
		}

		/// <summary>
		/// Refreshes the action panel only while the details tab is selected, so hidden tabs cost
		/// no service queries.
		/// </summary>
		private void timerEstadoServico_Tick(object sender, EventArgs e)
		{
			if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Detalhes)
			{
				AtualizaQuadroAcoes();
			}
		}

		private void btnFiltrar_Click(object sender, EventArgs e)
		{
			try
			{
				CarregarGrid(MontarFiltro());
			}
			catch (Exception)
			{

				throw;
			}
		}

		/// <summary>
		/// Clearing the filter reloads the whole configuration tab rather than just emptying the
		/// fields.
		/// </summary>
		private void btnLimpar_Click(object sender, EventArgs e)
		{
			CarregaTabConfiguracoes();
		}

		/// <summary>
		/// On the configuration tab, F3 jumps to a processing by code and F5 reloads the grid, both
		/// only while the save button is disabled.
		/// </summary>
		private void TabsLinearMonitor_KeyDown(object sender, KeyEventArgs e)
		{
			try
			{
				if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Config)
				{
					if (e.KeyCode == Keys.F3 && btnGravar.Enabled == false)
					{
						InputBox input = new InputBox("Informe o código do processamento:", "Linear Monitor", false);
						string strCodigoProcess = input.ShowBox();
						// An empty entry quietly cancels the search; non-numeric text skips the
						// loop and ends in the not-found message.
						if (strCodigoProcess == "")
						{
							return;
						}
						int idCodigoProcess;
						if (int.TryParse(strCodigoProcess, out idCodigoProcess))
						{
							foreach (DataGridViewRow row in gridProcessamentos.Rows)
							{
								// Each row's code cell is parsed as an integer; for an input of
								// "12", the first row whose code is 12 becomes current, its fields
								// are loaded and the handler returns.
								if (int.Parse(row.Cells[(int)ColGridProc.Codigo].Value.ToString()) == int.Parse(strCodigoProcess))
								{
									gridProcessamentos.CurrentCell = row.Cells[(int)ColGridProc.Codigo];
									gridProcessamentos.CurrentCell.Selected = true;
									CarregaCamposConfig(gridProcessamentos.CurrentRow.Index);
									return;
								}
							}
						}
						MessageBox.Show("Processamento não encontrado.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					}
					else if (e.KeyCode == Keys.F5 && btnGravar.Enabled == false)
					{
						CarregarGrid(MontarFiltro());
					}
				}
			}
			catch (Exception)
			{

				throw;
			}
		}
		#endregion

		#region Aba Processos
		/// <summary>
		/// On the processes tab, repaints the form, pumps pending messages, then has each Processo
		/// control refresh its processing's running status and redraw.
		/// </summary>
		private void timerProcessos_Tick(object sender, EventArgs e)
		{
			try
			{
				if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Proc)
				{
					this.Refresh();
					Application.DoEvents();
					// The foreach casts each child control to Processo, so any other control type
					// in painelProcessos would throw InvalidCastException.
					foreach (Processo proc in painelProcessos.Controls)
					{
						proc.processamento.AtualizarStatusEmExecucao();
						proc.CarregarProcessamento(proc.processamento);
						proc.Refresh();
					}
				}
			}
			catch (Exception)
			{

				throw;
			}
		}

		/// <summary>
		/// Builds a SQL WHERE fragment for CarregarProcessos from the group combo and the
		/// description text box.
		/// </summary>
		private void btnFiltrarProcessos_Click(object sender, EventArgs e)
		{
			try
			{
				string strFiltro = "";
				if (cboGrupoProcessos.SelectedIndex > 0)
				{
					// The combo's selected index is used directly as the group id, and index 0
					// means no group filter; for index 3 the fragment starts
					// "r.id_grupo_processamento = 3 and ".
					strFiltro = string.Format("r.id_grupo_processamento = {0} and ", cboGrupoProcessos.SelectedIndex);
				}
				if (txtDescricaoProcesso.Text != "")
				{
					// Backslashes and single quotes are doubled before the text goes into the LIKE
					// pattern; group 3 with text ab'c gives "r.id_grupo_processamento = 3 and
					// descricao like '%ab''c%' ".
					strFiltro += string.Format("descricao like '%{0}%' ", txtDescricaoProcesso.Text.Replace("\\", "\\\\").Replace("'", "''"));
				}
				else
				{
					// Without a description, the trailing "and" left by the group condition is
					// removed so the fragment stays valid.
					strFiltro = strFiltro.Replace("and", "");
				}
				CarregarProcessos(strFiltro);
			}
			catch (Exception)
			{
				throw;
			}
		}

		private void btnLimparProcessos_Click(object sender, EventArgs e)
		{
			try
			{
				CarregaTabProcessos();
			}
			catch (Exception)
			{

				throw;
			}
		}
		#endregion

		#region Aba Informações
		private void cboTipoUsuario_SelectedIndexChanged(object sender, EventArgs e)
		{
			try
			{
				// User name and password fields are shown only for the administrator account type.
				if (cboTipoUsuario.SelectedIndex == (int)TpUsuario.Administrador)
				{
					ExibirUsuarioSenha(true);
				}
				else
				{
					ExibirUsuarioSenha(false);
				}
				btnConfirmarAlteracaoUsuario.Enabled = cboTipoUsuario.SelectedIndex > 0;
			}
			catch (Exception)
			{

				throw;
			}
		}

		/// <summary>
		/// Applies the chosen service account and then checks the account the service actually
		/// reports; resultado being true means the change did not take effect, and it selects the
		/// failure message.
		/// </summary>
		private void btnConfirmarAlteracaoUsuario_Click(object sender, EventArgs e)
		{
			try
			{
				bool resultado = false;
				if (cboTipoUsuario.SelectedIndex > 0)
				{
					MessageBox.Show("O sistema precisa estar sendo executado como ADMINISTRADOR para que a alteração tenha efeito.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
				if (cboTipoUsuario.SelectedIndex == (int)TpUsuario.SistemaLocal)
				{
					SetarUsuarioLocalSistema();
					// After choosing local system, any account other than "LocalSystem" counts as
					// failure.
					if (UsuarioLinearMonitor() != "LocalSystem")
					{
						resultado = true;
					}
				}
				else if (cboTipoUsuario.SelectedIndex == (int)TpUsuario.Administrador)
				{
					SetarUsuarioAdministrador(txtUsuario.Text, txtSenha.Text);
					// After choosing an administrator account, still seeing one of the two
					// built-in accounts counts as failure.
					if ((UsuarioLinearMonitor() == "LocalSystem" || UsuarioLinearMonitor() == "NT AUTHORITY\\LocalService"))
					{
						resultado = true;
					}
				}
				// The information tab is reloaded before the message so it already shows the
				// account that was actually applied.
				CarregaTabInformacoes();
				btnConfirmarAlteracaoUsuario.Enabled = false;
				if (resultado)
				{
					MessageBox.Show("Não foi possível atualizar o usuário do Serviço Linear Monitor. Entre em contato com o suporte/desenvolvimento da Contoso Tecnologia.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					MessageBox.Show("Usuário atualizado com sucesso!", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
			}
			catch (Exception)
			{

				throw;
			}
		}

		#endregion

		#region Janela

		private void TabsLinearMonitor_Selected(object sender, TabControlEventArgs e)
		{
			CarregarTabLinearMonitor();
		}

		/// <summary>
		/// Each top-level tab loads its own content only when it is selected; tabs not listed here
		/// load nothing.
		/// </summary>
		private void TabsGeral_Selected(object sender, TabControlEventArgs e)
		{
			if (e.TabPageIndex == (int)SelTabsGeral.AtivacaoServidor)
			{
				CarregaTabAtivacao();
			}
			else if (e.TabPageIndex == (int)SelTabsGeral.LinearMonitor)
			{
				CarregarTabLinearMonitor();
			}
			else if (e.TabPageIndex == (int)SelTabsGeral.WSLinear)
			{
				CarregaTabWsLinear();
			}
		}

		/// <summary>
		/// Loads only the currently selected WSLinear sub-tab.
		/// </summary>
		private void CarregaTabWsLinear()
		{
			if (TabsWSLinear.SelectedIndex == (int)SelTabsWSLinear.Configuracoes)
			{
				this.CarregaTabWsConfiguracoes();
			}
			else if (TabsWSLinear.SelectedIndex == (int)SelTabsWSLinear.LogServidor)
			{
				this.CarregarTabWSLogServidor();
			}
		}

		private void TabsWSLinear_Selected(object sender, TabControlEventArgs e)
		{
			// The server-log selection combo is refilled on every sub-tab change, before the
			// selected sub-tab loads.
			CarregaComboSelecaoLogServidorWS();
			this.CarregaTabWsLinear();
		}

		/// <summary>
		/// Toggles between two fixed layouts: "+" means the filter is collapsed, and expanding it
		/// moves the records group down from y 28 to 71 and shrinks the grid from 195 to 150
		/// pixels.
		/// </summary>
		private void lblExpandirBusca_Click(object sender, EventArgs e)
		{
			if (lblExpandirBusca.Text == "+")
			{
				grupoRegistros.Height = 179;
				grupoRegistros.Location = new Point(13, 71);
				gridProcessamentos.Height = 150;
				lblBusca.Visible = false;
				lblAtualizarGrid.Visible = false;
				grupoFiltro.Height = 59;
				lblExpandirBusca.Text = "-";
			}
			else
			{
				grupoRegistros.Height = 222;
				grupoRegistros.Location = new Point(13, 28);
				gridProcessamentos.Height = 195;
				lblBusca.Visible = true;
				lblAtualizarGrid.Visible = true;
				grupoFiltro.Height = 13;
				lblExpandirBusca.Text = "+";
			}
		}

		private void label31_Click(object sender, EventArgs e)
		{

		}

		private void picAdicionarUsuario_Click(object sender, EventArgs e)
		{
			MessageBox.Show("Funcionalidade não disponível nesta versão.", "Linear Monitor UI", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
		}

		private void picExcluirUsuario_Click(object sender, EventArgs e)
		{
			MessageBox.Show("Funcionalidade não disponível nesta versão.", "Linear Monitor UI", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
		}

		#endregion

		#region WsLinear - Configurações

		/// <summary>
		/// Records the firewall as released and starts the web service at the base URL from the
		/// text box; the prompt asks the user to confirm the port was opened by hand, since nothing
		/// here opens it.
		/// </summary>
		private void btnInformarLiberacaoFirewall_Click(object sender, EventArgs e)
		{
			try
			{
				if (MessageBox.Show("Esta opção NÃO ABRE A PORTA DO WSLINEAR NO FIREWALL. Confirma que foi feita a liberação MANUAL da porta no Firewall?", "WsLinear", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
				{
					this.AtualizaStatusFirewall(true);
					MideZo.Util.IniciarServicoWSLinear(this.txtBaseUrlWsLinear.Text, true, false);
				}
			}
			catch (Exception)
			{

				throw;
			}
		}

		#endregion

		/// <summary>
		/// The presence of atualizasistema.pid in the application folder drives the update frame on
		/// every tick.
		/// </summary>
		private void timerAtualizacaoAutomatica_Tick(object sender, EventArgs e)
		{
			try
			{
				bool exibir = File.Exists(AppDomain.CurrentDomain.BaseDirectory + "atualizasistema.pid");
				this.ExibeFrameAtualizacaoAutomatica(exibir);
			}
			catch (Exception)
			{

				throw;
			}
		}

		/// <summary>
		/// Shows the automatic-update frame and disables all top-level tabs while an update is in
		/// progress.
		/// </summary>
		private void ExibeFrameAtualizacaoAutomatica(bool exibir)
		{
			try
			{
				// The service status is checked only when the frame is about to be hidden after
				// being shown.
				if (!exibir && grupoAtualizacaoAutomatica.Visible)
				{
					using (ServiceController sc = new ServiceController(DBHelper.RecuperaNomeServicoMonitor()))
					{
						/*
						 Essa situação acontece quando foi iniciado uma colunização de banco e a atualização automática for acionada então 
						 o serviço pararia, porém, o arquivo atualizasistema.pid que controla a exibição ou não da tela de atualizando não
						 foi excluído, dessa forma, a interface não sai do foco, porém o serviço para.
						*/
						if (sc.Status == ServiceControllerStatus.Stopped || sc.Status == ServiceControllerStatus.Paused)
						{
							Application.Exit();
						}
					}
				}
				grupoAtualizacaoAutomatica.Visible = exibir;
				// TabsGeral is re-enabled exactly when the frame is hidden, so the two always
				// change together.
				TabsGeral.Enabled = !exibir;
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// Acts only when the label text contains "clique aqui" in any letter case, and then shows
		/// the error message kept in the WSLinear configuration.
		/// </summary>
		private void LblLinearMonitorAtivado_Click(object sender, EventArgs e)
		{
			if (this.lblLinearMonitorAtivado.Text.ToLower().Contains("clique aqui"))
			{
				ConfiguracaoWSLinear config = new ConfiguracaoWSLinear();
				string mensagemErro = config.MensagemErro;
				// A single-line message is shown whole; with more lines, only a substring bounded
				// by the first line break's position is shown.
				if (mensagemErro.IndexOf('\n') == -1)
				{
					MessageBox.Show(mensagemErro);
				}
				else
				{
					int primeiraQuebraLinha = mensagemErro.IndexOf('\n');
					MessageBox.Show(mensagemErro.Substring(1, primeiraQuebraLinha));
				}				
			}
		}

		/// <summary>
		/// Runs a two-state machine: in Inicio a click asks for confirmation and password and moves
		/// to Alteracao on success; in Alteracao a click applies the permissions and always returns
		/// to Inicio, whatever the result.
		/// </summary>
		private void BtnAplicarPermissao_Click(object sender, EventArgs e)
		{
			Thread aguarde = new Thread(AguardeProcessando);
			try
			{
				if (System.Type.GetType("System.Reflection.ReflectionContext", false) == null)
				{
					MessageBox.Show("Net Framework 4.5 não encontrado. Instale o pacote de atualização .Net e tente novamente.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					return;
				}

				if (estadoMaquina == MaquinaEstadosPermissao.Inicio)
				{
					if (EstadoInicial())
					{
						estadoMaquina = MaquinaEstadosPermissao.Alteracao;
					}
				}
				else
				{
					// The wait thread is passed in so EstadoAlteracao starts it only after the
					// user confirms; finally aborts it on every path.
					EstadoAlteracao(aguarde);
					estadoMaquina = MaquinaEstadosPermissao.Inicio;
				}
				// AplicarMaquinaDeEstados runs after every click, with the state that resulted
				// from it.
				AplicarMaquinaDeEstados(estadoMaquina);
			}
			catch (Exception ex)
			{
				if (ex.HResult == -2146233079)
				{
					aguarde.Abort();
					MessageBox.Show("Falha ao executar a operação, acesso negado! Entre no sistema novamente como ADMINISTRADOR e repita a operação.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}
				else
				{
					throw;
				}
			}
			finally
			{
				aguarde.Abort();
			}
		}

		/// <summary>
		/// Returns true only when the user confirms and enters the password this method compares
		/// against; declining returns false without a message.
		/// </summary>
		private bool EstadoInicial()
		{
			if (System.Windows.Forms.MessageBox.Show("Deseja alterar as permissões do serviço?", @"Linear Monitor", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
			{
				if (SenhaAlterarPermissoes() == "SENHA_ADMINISTRATIVA")
				{
					return true;
				}
				else
				{
					System.Windows.Forms.MessageBox.Show("Senha inválida, não será possível alterar as permissões!", @"Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return false;
				}
			}
			return false;
		}

		/// <summary>
		/// Applies the permission type chosen in cboPermissaoServico after confirmation and reports
		/// whether it succeeded; the activation fields are reloaded from config even when the user
		/// declines.
		/// </summary>
		private bool EstadoAlteracao(Thread aguarde)
		{
			MonitorConfig config = new MonitorConfig();
			bool atualizado = false;
			if (MessageBox.Show("Confirma a alteração das permissões do serviço?", @"Linear Monitor", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
			{
				aguarde.Start();
				// The combo index is cast straight to TpServiceEnvironment, so the combo items
				// must stay in the same order as the enum values.
				TpServiceEnvironment tpService = (TpServiceEnvironment)cboPermissaoServico.SelectedIndex;
				if (config.DefinirPermissoesServico(tpService))
				{
					aguarde.Abort();
					MessageBox.Show("Permissões do Serviço alterada com Sucesso!", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					atualizado = true;
				}
				else
				{
					aguarde.Abort();
					MessageBox.Show("Não foi possível alterar as permissões do serviço, tente novamente.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					atualizado = false;
				}
			}
			CarregaCamposAtivar(config);
			return atualizado;
		}
	}
}
