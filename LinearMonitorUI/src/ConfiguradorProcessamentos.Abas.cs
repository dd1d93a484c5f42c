/*
 * Partial of the processing-configuration form that fills its tabs and keeps their controls in
 * step with the monitor's Windows service and the WSLinear API. Tab loaders read the service
 * through ServiceController, the API through ConfiguracaoWSLinear and MonitoramentoWSLinear, and
 * fill grids and combos. Small status setters then toggle icons, labels and buttons. Several
 * setters write the same controls: AtualizaStatusWSLinear(false) also hides the firewall warning.
 * So the order of calls decides what ends up on screen. Most methods log failures through
 * EvneNex.DB.DBHelper.TrataErroLog and rethrow. btnGravar_Click shows them in a message box
 * instead.
 */
using MideZo;
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Model.WSLinear;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using LinearServiceManager;
using System;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.ServiceProcess;
using System.Windows.Forms;
using System.Drawing;
using DorveTo.Model.Seguranca;
using EvneNex.Model;
using EvneNex.DB;
using System.Configuration.Assemblies;

namespace LinearMonitorUI
{
    public partial class ConfiguradorProcessamentos : Form
    {

        #region Métodos

        /// <summary>
        /// Rebuilds the user-type combo with a blank entry at index 0, then the two account choices
        /// at indexes 1 and 2.
        /// </summary>
        private void CarregaComboTipoUsuario()
        {
            try
            {
                cboTipoUsuario.Items.Clear();
                cboTipoUsuario.Items.Insert(0, "");
                cboTipoUsuario.Items.Insert(1, "SISTEMA LOCAL");
                cboTipoUsuario.Items.Insert(2, "ADMINISTRADOR DO SISTEMA");

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fills the service-permission combo with its two server choices.
        /// </summary>
        private void CarregaComboPermissoesServico()
        {
            try
            {
                cboPermissaoServico.Items.Clear();
                cboPermissaoServico.Items.Insert(0, "Servidor de Produção");
                cboPermissaoServico.Items.Insert(1, "Servidor de Homologação");

                // The combo is filled but left disabled, so the user can see the choices and
                // cannot change them here.
                cboPermissaoServico.Enabled = false;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Shows the account the monitor service runs as, and flags whether that account is
        /// accepted.
        /// </summary>
        private void AtualizaQuadroUsuario()
        {
            try
            {
                // The two built-in account names are swapped for localized labels. Any other
                // account name is shown exactly as returned.
                if (UsuarioLinearMonitor() == "NT AUTHORITY\\LocalService")
                    txtUsuarioCorrente.Text = "SERVIÇO LOCAL";
                else if (UsuarioLinearMonitor() == "LocalSystem")
                    txtUsuarioCorrente.Text = "SISTEMA LOCAL";
                else
                    txtUsuarioCorrente.Text = UsuarioLinearMonitor();

                // Only the LocalService account counts as lacking permission. It shows the invalid
                // icon and the warning, while LocalSystem and named accounts show the valid icon.
                var usuarioSemPermissao = (UsuarioLinearMonitor() == "NT AUTHORITY\\LocalService");
                picUsuarioInvalido.Visible = usuarioSemPermissao;
                picUsuarioValido.Visible = !usuarioSemPermissao;
                lblAvisoUsuario.Visible = usuarioSemPermissao;
                picAvisoUsuario.Visible = usuarioSemPermissao;

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Loads the configuration tab: the processing grid, fields locked for reading, the group
        /// filter combo, and a cleared search box.
        /// </summary>
        private void CarregaTabConfiguracoes()
        {
            try
            {
                CarregarGrid();
                HabilitaCampos(false);

                cboGrupo.Items.Clear();
                cboGrupo.Items.Insert(0, "");

                // Each group is inserted at the position given by its Id. Insert needs an index no
                // greater than the current item count, so the Ids must run 1, 2, 3… in listing
                // order after the blank at 0. MontarFiltro relies on this and uses the combo index
                // as the group id.
                foreach (var grupo in EnumHelper.ListarTodos<GrupoProcessamento>())
                    cboGrupo.Items.Insert(GrupoProcessamentoHelper.Id(grupo), EnumHelper.ResolveName<GrupoProcessamento>(grupo));
                txtBusca.Text = "";
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Sets the install, uninstall, start and stop buttons and the status icon from the monitor
        /// service's current state.
        /// </summary>
        private void AtualizaQuadroAcoes()
        {
            try
            {
                // Creating the controller does not contact the service. Its Status is read only in
                // the branch where the service is known to exist.
                var serviceController = new ServiceController(LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor());

                // Install is offered only when no installed service has the monitor's name.
                // Uninstall is always the opposite of install.
                btnInstalarServico.Enabled = !ServiceController.GetServices().Any(s => s.ServiceName == LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor());
                btnDesinstalarServico.Enabled = !btnInstalarServico.Enabled;

                // A missing service cannot be started or stopped, so both buttons are disabled and
                // the state reads as uninstalled.
                if (btnInstalarServico.Enabled)
                {
                    btnIniciarServico.Enabled = false;
                    btnPararServico.Enabled = false;
                    picServicoEmExecucao.Visible = false;
                    picServicoParado.Visible = true;
                    lblEstadoServico.Text = "Desinstalado";
                }
                else
                {
                    // Only Running, Stopped and Paused are handled. Pending states such as
                    // StartPending leave the buttons, icons and label as they were before this
                    // call.
                    if (serviceController.Status == ServiceControllerStatus.Running)
                    {
                        btnIniciarServico.Enabled = false;
                        btnPararServico.Enabled = true;
                        picServicoParado.Visible = false;
                        picServicoEmExecucao.Visible = true;
                        lblEstadoServico.Text = "Em Execução";
                    }
                    else if ((serviceController.Status == ServiceControllerStatus.Stopped) || (serviceController.Status == ServiceControllerStatus.Paused))
                    {
                        btnIniciarServico.Enabled = true;
                        btnPararServico.Enabled = false;
                        picServicoParado.Visible = true;
                        picServicoEmExecucao.Visible = false;
                        lblEstadoServico.Text = "Serviço Parado";
                    }
                }

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Rebuilds the information grid with Atributo/Valor rows. Being async void, it returns to
        /// the caller at the first await. The rows added before it show at once, and the rest
        /// follow when the update check finishes.
        /// </summary>
        private async void CarregaGridInformacoes()
        {
            try
            {
                gridInformacoes.Columns.Clear();
                gridInformacoes.Rows.Clear();

                gridInformacoes.BackgroundColor = Color.White;
                gridInformacoes.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                gridInformacoes.EnableHeadersVisualStyles = true;
                gridInformacoes.RowHeadersWidth = 15;
                gridInformacoes.ReadOnly = true;
                gridInformacoes.AllowUserToOrderColumns = false;
                gridInformacoes.AllowUserToResizeRows = false;
                gridInformacoes.RowHeadersVisible = true;
                gridInformacoes.BorderStyle = BorderStyle.FixedSingle;
                gridInformacoes.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridInformacoes.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
                gridInformacoes.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridInformacoes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
                gridInformacoes.RowTemplate.MinimumHeight = 40;
                gridInformacoes.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                gridInformacoes.AllowUserToAddRows = false;
                gridInformacoes.MultiSelect = false;

                // Both columns have the same FillWeight, so under Fill sizing each takes half the
                // grid width.
                var atributoColumn = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Atributo",
                    FillWeight = 1500,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };

                var valorColumn = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Valor",
                    FillWeight = 1500,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };


                gridInformacoes.Columns.Add(atributoColumn);
                gridInformacoes.Columns.Add(valorColumn);


                // Cells are addressed through ColGridInfo values. Those values have to match the
                // order the columns were added: Atributo first, then Valor.
                var row = new DataGridViewRow();

                row.CreateCells(gridInformacoes);
                row.Cells[(int)ColGridInfo.Atributo].Value = "Serviço";
                row.Cells[(int)ColGridInfo.Valor].Value = LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor();

                gridInformacoes.Rows.Add(row);


                row = new DataGridViewRow();

                row.CreateCells(gridInformacoes);
                row.Cells[(int)ColGridInfo.Atributo].Value = "Versão";
                row.Cells[(int)ColGridInfo.Valor].Value = MideZo.Util.VersaoAtualMideZo(false);

                gridInformacoes.Rows.Add(row);


                row = new DataGridViewRow();

                row.CreateCells(gridInformacoes);
                row.Cells[(int)ColGridInfo.Atributo].Value = "Local de execução";
                row.Cells[(int)ColGridInfo.Valor].Value = string.Format("{0}LinearMonitor.exe", AppDomain.CurrentDomain.BaseDirectory);

                gridInformacoes.Rows.Add(row);


                // This row is added with a placeholder first, so the user sees progress while the
                // update check runs.
                row = new DataGridViewRow();

                row.CreateCells(gridInformacoes);
                row.Cells[(int)ColGridInfo.Atributo].Value = "Sistema Atualizado";
                row.Cells[(int)ColGridInfo.Valor].Value = "Conectando no Servidor de Atualização...";

                gridInformacoes.Rows.Add(row);

                // The row already in the grid is updated in place once the awaited check returns.
                row.Cells[(int)ColGridInfo.Valor].Value = await MideZo.Util.VersaoMideZoAtualizada();

                // Any reply other than the exact text "Sim" paints the row red.
                if (row.Cells[(int)ColGridInfo.Valor].Value.ToString() != "Sim")
                {
                    row.DefaultCellStyle.BackColor = Color.Red;
                }

                // This row is added only after the await completes, so it appears after the update
                // check. D4 pads the count to four digits, for example 7 becomes "0007".
                row = new DataGridViewRow();

                row.CreateCells(gridInformacoes);
                row.Cells[(int)ColGridInfo.Atributo].Value = "Processamentos Habilitados";
                row.Cells[(int)ColGridInfo.Valor].Value = MideZo.Util.TotalProcessamentosHabilitados().ToString("D4");

                gridInformacoes.Rows.Add(row);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Builds condition text from the group combo and the search box. It returns an empty
        /// string when neither is set.
        /// </summary>
        private string MontarFiltro()
        {
            try
            {
                var filtro = "";

                // Index 0 is the blank entry, so only a real group adds a condition. The index is
                // used directly as the group id.
                if (cboGrupo.SelectedIndex > 0)
                    filtro = $"r.id_grupo_processamento = {cboGrupo.SelectedIndex} and ";

                // Single quotes in the search text are doubled before it goes inside the quoted
                // pattern. With group 2 and text abc'd the result is "r.id_grupo_processamento = 2
                // and descricao like '%abc''d%' ". Without search text, the trailing "and" is
                // removed and "r.id_grupo_processamento = 2  " is left.
                if (txtBusca.Text != "")
                    filtro += $"descricao like '%{txtBusca.Text.Replace("'", "''")}%' ";
                else
                    filtro = filtro.Replace("and", "");

                return filtro;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Loads only the tab that is selected, matched through SelTabsLinearMonitor. Tabs not
        /// matched load nothing here.
        /// </summary>
        private void CarregarTabLinearMonitor()
        {
            try
            {
                if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Detalhes)
                {
                    CarregaTabInformacoes();
                }
                else if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Proc)
                {
                    CarregaTabProcessos();
                }
                else if (TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Config)
                {
                    CarregaTabConfiguracoes();
                }
                // The copy-message and run-processing buttons are shown only while the
                // configuration tab is selected.
                btnCopiarMensagem.Visible = TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Config;
                btnExecutarProcessamento.Visible = TabsLinearMonitor.SelectedIndex == (int)SelTabsLinearMonitor.Config;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Clears the WSLinear details grid and sets up its two equal-width Atributo/Valor columns,
        /// with no rows.
        /// </summary>
        private void ConfiguraGridDetalhesWsLinear()
        {
            try
            {
                gridDetalhesWsLinear.Columns.Clear();
                gridDetalhesWsLinear.Rows.Clear();

                gridDetalhesWsLinear.BackgroundColor = Color.White;
                // Unlike the information grid, this one selects single cells rather than whole
                // rows.
                gridDetalhesWsLinear.SelectionMode = DataGridViewSelectionMode.CellSelect;
                gridDetalhesWsLinear.EnableHeadersVisualStyles = true;
                gridDetalhesWsLinear.RowHeadersWidth = 15;
                gridDetalhesWsLinear.ReadOnly = true;
                gridDetalhesWsLinear.AllowUserToOrderColumns = false;
                gridDetalhesWsLinear.AllowUserToResizeRows = false;
                gridDetalhesWsLinear.RowHeadersVisible = true;
                gridDetalhesWsLinear.BorderStyle = BorderStyle.FixedSingle;
                gridDetalhesWsLinear.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridDetalhesWsLinear.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
                gridDetalhesWsLinear.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridDetalhesWsLinear.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
                gridDetalhesWsLinear.RowTemplate.MinimumHeight = 40;
                gridDetalhesWsLinear.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                gridDetalhesWsLinear.AllowUserToAddRows = false;
                gridDetalhesWsLinear.MultiSelect = false;

                var atributoColumn = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Atributo",
                    FillWeight = 1550,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };

                var valorColumn = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Valor",
                    FillWeight = 1550,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };


                gridDetalhesWsLinear.Columns.Add(atributoColumn);
                gridDetalhesWsLinear.Columns.Add(valorColumn);

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Appends detail rows for the API to a grid that ConfiguraGridDetalhesWsLinear must
        /// already have set up. When wsLinear is null, nothing is added and only the columns
        /// remain.
        /// </summary>
        private async void CarregaGridDetalhesWsLinear(MonitoramentoWSLinear wsLinear)
        {
            try
            {
                if (wsLinear != null)
                {
                    var row = new DataGridViewRow();

                    row.CreateCells(gridDetalhesWsLinear);
                    row.Cells[(int)ColGridWsLinear.Atributo].Value = "Web Service";
                    row.Cells[(int)ColGridWsLinear.Valor].Value = "DorveTo";
                    gridDetalhesWsLinear.Rows.Add(row);

                    row = new DataGridViewRow();
                    row.CreateCells(gridDetalhesWsLinear);
                    row.Cells[(int)ColGridWsLinear.Atributo].Value = "Versão";
                    row.Cells[(int)ColGridWsLinear.Valor].Value = wsLinear.VersaoApp;
                    gridDetalhesWsLinear.Rows.Add(row);

                    row = new DataGridViewRow();
                    row.CreateCells(gridDetalhesWsLinear);
                    row.Cells[(int)ColGridWsLinear.Atributo].Value = "Diretório de Execução";
                    row.Cells[(int)ColGridWsLinear.Valor].Value = GerenciadorDalroNor.DiretorioArquivoApi;
                    gridDetalhesWsLinear.Rows.Add(row);

                    row = new DataGridViewRow();
                    row.CreateCells(gridDetalhesWsLinear);
                    row.Cells[(int)ColGridWsLinear.Atributo].Value = "Sistema Atualizado";
                    row.Cells[(int)ColGridWsLinear.Valor].Value = "Conectando no Servidor de Atualização...";
                    gridDetalhesWsLinear.Rows.Add(row);

                    // As in CarregaGridInformacoes, the placeholder row is already visible. It is
                    // overwritten after the await and turns red unless the reply is "Sim".
                    row.Cells[(int)ColGridWsLinear.Valor].Value = await MideZo.Util.VersaoMideZoAtualizada();

                    if (row.Cells[(int)ColGridWsLinear.Valor].Value.ToString() != "Sim")
                    {
                        row.DefaultCellStyle.BackColor = Color.Red;
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Resets the API users grid to exactly two columns. AutoGenerateColumns is off, so the
        /// columns are not rebuilt from the bound list.
        /// </summary>
        private void ConfiguraGridUsuariosWsLinear()
        {
            try
            {
                gridUsuariosWsLinear.Columns.Clear();
                gridUsuariosWsLinear.AutoGenerateColumns = false;
                gridUsuariosWsLinear.BackgroundColor = Color.White;
                gridUsuariosWsLinear.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                gridUsuariosWsLinear.EnableHeadersVisualStyles = true;
                gridUsuariosWsLinear.ReadOnly = true;
                gridUsuariosWsLinear.AllowUserToOrderColumns = false;
                gridUsuariosWsLinear.AllowUserToResizeRows = false;
                gridUsuariosWsLinear.RowHeadersVisible = false;
                gridUsuariosWsLinear.BorderStyle = BorderStyle.FixedSingle;
                gridUsuariosWsLinear.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridUsuariosWsLinear.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
                gridUsuariosWsLinear.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridUsuariosWsLinear.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
                gridUsuariosWsLinear.RowTemplate.MinimumHeight = 40;
                gridUsuariosWsLinear.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                gridUsuariosWsLinear.AllowUserToAddRows = false;
                gridUsuariosWsLinear.MultiSelect = false;

                // The columns take their values from the bound items' Login and Senha properties
                // through DataPropertyName.
                var loginColumn = new DataGridViewTextBoxColumn()
                {
                    HeaderText = "Login",
                    DataPropertyName = "Login",
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };

                var senhaColumn = new DataGridViewTextBoxColumn()
                {
                    HeaderText = "Senha",
                    DataPropertyName = "Senha",
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };

                gridUsuariosWsLinear.Columns.Add(loginColumn);
                gridUsuariosWsLinear.Columns.Add(senhaColumn);

            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Loads the API tab: base URL, running state, details grid, error text and user list.
        /// </summary>
        private void CarregaTabWsConfiguracoes()
        {
            try
            {
                var serviceController = new ServiceController(LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor());
                // The API group is usable only when the monitor service is running and the monitor
                // is activated. Status is read only when the service is installed, since reading it
                // otherwise throws.
                grupoWebService.Enabled = ServiceController.GetServices().Any(s => s.ServiceName == LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor()) && serviceController.Status == ServiceControllerStatus.Running && MideZo.Core.Model.MonitorConfig.LinearMonitorAtivado();
                lblLinearMonitorAtivado.Visible = !grupoWebService.Enabled;

                // CarregaConfiguracaoWSLinear sets the status from Habilitado. The branches below
                // then set it again, and that later call is the one left on screen.
                var wsLinear = new ConfiguracaoWSLinear();

                CarregaConfiguracaoWSLinear(wsLinear);

                if (wsLinear.Habilitado)
                {
                    MonitoramentoWSLinear monitoramento = MonitoramentoWSLinear.RecuperaDados(wsLinear.BaseUrl);

                    CarregaDetalhesWSLinear(monitoramento, wsLinear);

                    // When enabled, the API is shown as running only if monitoring data came back
                    // from the base URL and the configuration reports no error.
                    AtualizaStatusWSLinear(monitoramento != null && !wsLinear.PossuiErro);
                }
                else
                {
                    // When disabled, the details grid is reset with columns but no rows. The label
                    // gets the error or start-the-service text, and the status is forced to
                    // stopped, which also hides the firewall warning.
                    ConfiguraGridDetalhesWsLinear();
                    CarregaDadosErroWsLinear(wsLinear);
                    AtualizaStatusWSLinear(false);
                }
                CarregaGridUsuariosWSLinear();
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Clears the log panes and enables the server-log group only when the API is enabled, the
        /// monitor service is running and the monitor is activated. The disabled-state label is
        /// shown otherwise.
        /// </summary>
        private void CarregarTabWSLogServidor()
        {
            try
            {
                LimpaLogServidor();

                var wsLinear = new ConfiguracaoWSLinear();

                grupoWebServiceLog.Enabled = wsLinear.Habilitado && new ServiceController(LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor()).Status == ServiceControllerStatus.Running && MideZo.Core.Model.MonitorConfig.LinearMonitorAtivado();
                grupoDetalhesWsLinearLog.Enabled = grupoWebServiceLog.Enabled;
                lblWSHabilitado.Visible = !grupoWebServiceLog.Enabled;
                AtualizaStatusLogServidorWS(wsLinear.LogServidorHabilitado);

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Mirrors the server-log state onto its icons and buttons, and turns the log timer on or
        /// off with it.
        /// </summary>
        private void AtualizaStatusLogServidorWS(bool habilitado)
        {
            try
            {

                picWsLinearLogEmExecucao.Visible = habilitado;
                picWsLinearLogParado.Visible = !habilitado;
                lblWsLinearLogEmExecucao.Text = habilitado ? "Em Execução" : "Parado";
                btnAtivarWsLinearLog.Enabled = !habilitado;
                btnDesativarWsLinearLog.Enabled = habilitado;
                // The period combo is locked while logging runs, so the selection cannot change
                // mid-run.
                cboSelecao.Enabled = !habilitado;

                timerLogServidor.Enabled = habilitado;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fills the log period combo and selects "Dia Atual" at index 0 by default.
        /// </summary>
        private void CarregaComboSelecaoLogServidorWS()
        {
            try
            {
                cboSelecao.Items.Clear();
                cboSelecao.Items.Insert(0, "Dia Atual");
                cboSelecao.Items.Insert(1, "3 dias");
                cboSelecao.Items.Insert(2, "7 dias");
                cboSelecao.SelectedIndex = 0;

            }
            catch
            {
                throw;
            }
        }

        private void LimpaLogServidor()
        {
            try
            {
                txtAntesExecucao.Text = "";
                txtAposExecucao.Text = "";
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Fills the base URL box and the status and firewall indicators from the stored API
        /// configuration.
        /// </summary>
        private void CarregaConfiguracaoWSLinear(ConfiguracaoWSLinear wsLinear)
        {
            try
            {
                if (string.IsNullOrEmpty(wsLinear.BaseUrl))
                    txtBaseUrlWsLinear.Text = "http://" + Helper.NomeMaquina() + ":8081";
                else
                    txtBaseUrlWsLinear.Text = wsLinear.BaseUrl;

                // The status is set before the firewall state. When the status is stopped it hides
                // the firewall warning, and the next line then restores the stored firewall state.
                AtualizaStatusWSLinear(wsLinear.Habilitado);
                AtualizaStatusFirewall(wsLinear.PortaLiberadaNoFirewall);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sets up the details grid before filling it. Filling first would add rows that the setup
        /// step then clears.
        /// </summary>
        private void CarregaDetalhesWSLinear(MonitoramentoWSLinear wslinear, ConfiguracaoWSLinear configuracao)
        {
            try
            {

                ConfiguraGridDetalhesWsLinear();
                CarregaGridDetalhesWsLinear(wslinear);
                CarregaDadosErroWsLinear(configuracao);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Chooses the label text from the configuration's error flag. Whether the label is visible
        /// is decided elsewhere.
        /// </summary>
        private void CarregaDadosErroWsLinear(ConfiguracaoWSLinear configuracao)
        {
            if (configuracao.PossuiErro)
                lblLinearMonitorAtivado.Text = "Falha no WSLinear. Clique Aqui para mais informações.";
            else
                lblLinearMonitorAtivado.Text = "Inicie o serviço do Linear Monitor para Hablitar a API";
        }

        /// <summary>
        /// Binds the user list before the columns are reset. The reset clears any columns made on
        /// binding and leaves the two mapped columns.
        /// </summary>
        private void CarregaGridUsuariosWSLinear()
        {
            try
            {
                gridUsuariosWsLinear.DataSource = UsuarioWebService.RecuperaTodos();
                ConfiguraGridUsuariosWsLinear();
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Shows running or stopped for the API. The URL box is read-only while the API runs, so
        /// the address cannot change under a live service.
        /// </summary>
        private void AtualizaStatusWSLinear(bool emExecucao)
        {
            try
            {

                picWsLinearEmExecucao.Visible = emExecucao;
                picWsLinearParado.Visible = !emExecucao;
                lblWsLinearEmExecucao.Text = emExecucao ? "Em Execução" : "Parado";
                btnAtivarWsLinear.Enabled = !emExecucao;
                btnDesativarWsLinear.Enabled = emExecucao;
                txtBaseUrlWsLinear.ReadOnly = emExecucao;

                // Stopping hides the firewall warning. Callers that need the stored firewall state
                // must set it after this call.
                if (!emExecucao)
                {
                    AtualizaStatusFirewall(true);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The firewall button, label and icon appear only when the port is not known to be open.
        /// </summary>
        private void AtualizaStatusFirewall(bool portaLiberada)
        {
            try
            {
                btnInformarLiberacaoFirewall.Visible = !portaLiberada;
                lblInformacaoFirewall.Visible = !portaLiberada;
                picFirewall.Visible = !portaLiberada;

            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region Eventos

        /// <summary>
        /// Starts the API on the URL typed by the user after checking its format and trying to open
        /// its port in the firewall.
        /// </summary>
        private void btnAtivarWsLinear_Click(object sender, EventArgs e)
        {
            try
            {
                // An invalid URL stops the process here, with focus returned to the box.
                if (!MideZo.Util.VerificaSeUrlValida(txtBaseUrlWsLinear.Text))
                {
                    MessageBox.Show("A url informada é inválida. Informe o padrão 'http://' + 'Ip/Host' + '/porta'.", "WsLinear", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    txtBaseUrlWsLinear.Focus();
                    return;
                }

                int porta = new Uri(txtBaseUrlWsLinear.Text).Port;

                bool firewallLiberado = false;
                // A failed firewall change only warns the user. The service is still started, with
                // firewallLiberado left false.
                if (MideZo.Util.AbrirPortaFirewall("WSLinear", porta))
                    firewallLiberado = true;
                else
                    MessageBox.Show("Não foi possível confirmar se a porta informada está liberada no Firewall. Faça a liberação manualmente.", "WsLinear", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                MideZo.Util.IniciarServicoWSLinear(txtBaseUrlWsLinear.Text, firewallLiberado, false);

                // The firewall state is set before the running state. AtualizaStatusWSLinear(true)
                // does not touch the firewall controls, so the warning reflects this attempt.
                AtualizaStatusFirewall(firewallLiberado);
                AtualizaStatusWSLinear(true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Stops the API for the URL in the box and shows it as stopped, which also hides the
        /// firewall warning.
        /// </summary>
        private void btnDesativarWsLinear_Click(object sender, EventArgs e)
        {
            try
            {
                MideZo.Util.PararServicoWSLinear(txtBaseUrlWsLinear.Text);
                AtualizaStatusWSLinear(false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Runs the database migration and table check before loading the activation tab. The wait
        /// panel is hidden only when all three steps succeed.
        /// </summary>
        private void ConfiguradorProcessamentos_Shown(object sender, EventArgs e)
        {
            try
            {
                MideZo.Migration.Executar();
                MideZo.Migration.VerificaIntegridadeTabelas();

                CarregaTabAtivacao();
                grupoAguardeProcessando.Visible = false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Form-level key handling: Enter moves to the next control the way Tab does.
        /// </summary>
        private void ConfiguradorProcessamentos_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == (char)Keys.Enter)
            {
                SendKeys.Send("{tab}");
                e.Handled = true;
            }
            // Escape closes the form only while the exit button is enabled, so it cannot close the
            // form when exit is blocked.
            if (e.KeyChar == (char)Keys.Escape && btnSair.Enabled)
            {
                Close();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Puts the selected processing into edit mode and focuses the next-run time field.
        /// </summary>
        private void btnEditar_Click(object sender, EventArgs e)
        {
            try
            {
                HabilitaCampos(true);
                txtHoraProximaExecucao.Focus();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Saves the edited schedule for the processing whose code is in txtCodigo, then refreshes
        /// that grid row.
        /// </summary>
        private void btnGravar_Click(object sender, EventArgs e)
        {
            try
            {
                if (!ConsisteCampos())
                    return;

                // Any parse or save failure from here on lands in the catch below and is shown as
                // a message box rather than rethrown.
                int codigo = int.Parse(txtCodigo.Text);

                Processamento processamento = new Processamento(codigo);

                // The periodicity comes from the combo index cast to Periodicidade, so the combo
                // items must follow the enum order.
                processamento.AtualizarProcessamento((Periodicidade)cboPeriodicidade.SelectedIndex, int.Parse(txtIntervalo.Text), txtDataProximaExecucao.Value, txtHoraProximaExecucao.Value, chkHabilitado.Checked);

                MessageBox.Show("As configurações do processamento foram atualizadas com sucesso.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                // Only the current grid row is reloaded, so the rest of the grid keeps its earlier
                // values.
                AtualizarLinhaGrid(gridProcessamentos.CurrentRow.Index);
                HabilitaCampos(false);
                btnEditar.Focus();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Ocorreu um erro ao gravar as configurações: \n" + ex.Message, "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }
        /// <summary>
        /// Checks the interval only for the Segundos periodicity. Every other periodicity passes
        /// without checks.
        /// </summary>
        private bool ConsisteCampos()
        {
            try
            {
                if (cboPeriodicidade.SelectedIndex == (int)Periodicidade.Segundos)
                {
                    bool valido = false;

                    if (MideZo.Util.NumeroInteiro(txtIntervalo.Text))
                    {
                        int valor = int.Parse(txtIntervalo.Text);
                        // The allowed range is 10 to 999999. For example 9 is rejected and 10 is
                        // accepted, and text that is not a whole number fails before this point.
                        if (valor > 9 && valor <= 999999)
                            valido = true;
                    }

                    if (!valido)
                    {
                        MessageBox.Show("Informe um 'intervalo' válido (entre 10 e 999999).", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        return false;
                    }
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Leaves edit mode without saving and puts focus back on the edit button.
        /// </summary>
        private void btnCancelar_Click(object sender, EventArgs e)
        {
            try
            {
                HabilitaCampos(false);
                btnEditar.Focus();
            }
            catch (Exception)
            {
                throw;
            }


        }
        private void btnSair_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Lets only characters that parse as a single digit, plus Backspace, into the interval
        /// box. Anything else, for example '-', is swallowed.
        /// </summary>
        private void txtIntervalo_KeyPress(object sender, KeyPressEventArgs e)
        {
            int Key;
            if (!int.TryParse(e.KeyChar.ToString(), out Key) && e.KeyChar != (char)Keys.Back)
            {
                e.Handled = true;
                return;
            }
        }

        /// <summary>
        /// Loads the edit fields from the row that is now current.
        /// </summary>
        private void gridProcessamentos_SelectionChanged(object sender, EventArgs e)
        {
            try
            {

                // CurrentRow is null when the grid has no rows or the selection is cleared, and
                // then the fields are left as they were.
                if (gridProcessamentos.CurrentRow != null && gridProcessamentos.CurrentRow.Index > -1)
                {
                    CarregaCamposConfig(gridProcessamentos.CurrentRow.Index);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        #endregion


    }
}
