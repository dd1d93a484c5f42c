using System;
using System.ComponentModel;
using System.Windows.Forms;
using LinearMonitorCommons;
using EvneNex.DB;
using System.Reflection;
using LinearServiceManager;
using MideZo.Model;
using LinearMonitorCommons.Model;
using Program = LinearServiceManager.Program;
using System.Threading;
using System.Drawing;
using System.Management;
using MideZo.Core;
using MideZo.Core.Model;
using MideZo;

namespace LinearMonitorUI
{
    /// <summary>
    /// Classe Responsável pela tela de Configuração dos processamentos do Linear
    /// </summary>
    public partial class ConfiguradorProcessamentos : Form
    {
        private int quantidadeTentativasAtivar;
        private int ultimoIdLogServidor;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Timer timerAtivacao;
        private System.Windows.Forms.Timer timerAtualizaTelaAtivacao;
        private System.Windows.Forms.Timer timerEstadoServico;
        private System.Windows.Forms.Timer timerProcessos;
        private TabPage tabAtivacao;
        private GroupBox grupoProcessoAtivacao;
        private PictureBox picDesativado;
        private PictureBox picAtivado;
        private PictureBox picDesativadoEngrenagem;
        private PictureBox picAtivadoEngrenagem;
        private Label label16;
        private Button btnHabilitar;
        private Button btnInstalar;
        private Label lblAtivado;
        private PictureBox picDesinstalado;
        private PictureBox picDesabilitado;
        private PictureBox picInstalado;
        private RichTextBox txtLogInstalacao;
        private PictureBox picLogoLinear;
        private PictureBox picNuvem;
        private PictureBox picHabilitado;
        private PictureBox picSetaBaixo;
        private PictureBox picInstalar;
        private PictureBox picSetaCima;
        private GroupBox grupoDadosCadastrais;
        private TextBox txtTipoAtivacao;
        private TextBox txtEmpresa;
        private TextBox txtCNPJ;
        private RichTextBox txtChaveServidor;
        private Label label14;
        private Label label13;
        private Label label12;
        private Label label11;
        private TabPage tabLinearMonitor;
        private TabControl TabsLinearMonitor;
        private TabPage tabConfiguracao;
        private Label lblBusca;
        private Label lblAtualizarGrid;
        private Label lblExpandirBusca;
        private GroupBox grupoFiltro;
        private Label label17;
        private Label label22;
        private Button btnLimpar;
        private Button btnFiltrar;
        private TextBox txtBusca;
        private Label label21;
        private Label label20;
        private ComboBox cboGrupo;
        private GroupBox grupoAguardeProcessando;
        private PictureBox pictureBox1;
        private Button btnExecutarProcessamento;
        private Button btnSair;
        private Button btnCancelar;
        private Button btnGravar;
        private Button btnEditar;
        private GroupBox grupoConfiguracoes;
        private Label label10;
        private GroupBox grupoDados;
        private TextBox txtIntervalo;
        private Label label9;
        private Label label6;
        private Label label5;
        private DateTimePicker txtHoraProximaExecucao;
        private DateTimePicker txtDataUltimaExecucao;
        private DateTimePicker txtDataProximaExecucao;
        private Label label4;
        private Label label3;
        private ComboBox cboPeriodicidade;
        private CheckBox chkHabilitado;
        private TextBox txtDescricao;
        private TextBox txtCodigo;
        private Label label2;
        private Label label1;
        private GroupBox grupoErros;
        private DateTimePicker txtDataErro;
        private Label label8;
        private RichTextBox txtMensagemErro;
        private Label label7;
        private GroupBox grupoRegistros;
        private DataGridView gridProcessamentos;
        private DataGridViewTextBoxColumn colCodigo;
        private DataGridViewTextBoxColumn colDescricao;
        private DataGridViewTextBoxColumn colDataProximaExecucao;
        private TabPage tabInformacoes;
        private GroupBox grupoAcoes;
        private Button btnDesinstalarServico;
        private Button btnInstalarServico;
        private Button btnIniciarServico;
        private Button btnPararServico;
        private GroupBox grupoEstadoServico;
        private Label lblEstadoServico;
        private PictureBox picServicoParado;
        private PictureBox picServicoEmExecucao;
        private GroupBox grupoDetalhes;
        private DataGridView gridInformacoes;
        private DataGridViewTextBoxColumn Atributos;
        private DataGridViewTextBoxColumn Valor;
        private GroupBox grupoPermissoes;
        private PictureBox picAvisoUsuario;
        private Label lblAvisoUsuario;
        private PictureBox picUsuarioInvalido;
        private PictureBox picUsuarioValido;
        private TextBox txtUsuarioCorrente;
        private Label label15;
        private PictureBox picUsuario;
        private GroupBox groupBox5;
        private Label label19;
        private Label lblSenha;
        private Label lblUsuario;
        private Button btnConfirmarAlteracaoUsuario;
        private TextBox txtSenha;
        private TextBox txtUsuario;
        private ComboBox cboTipoUsuario;
        private TabPage tabProcessamentos;
        private GroupBox grupoProcessos;
        private GroupBox grupoFiltroProcessos;
        private Button btnLimparProcessos;
        private Button btnFiltrarProcessos;
        private TextBox txtDescricaoProcesso;
        private Label label25;
        private Label label26;
        private ComboBox cboGrupoProcessos;
        private FlowLayoutPanel painelProcessos;
        private GroupBox groupBox13;
        private GroupBox groupBox16;
        private TabControl TabsGeral;
        private TabPage tabWSLinear;
        private Button btnCopiarMensagem;
        private System.Windows.Forms.Timer timerAtualizacaoAutomatica;
        private Label label18;
        private ComboBox cboPermissaoServico;
        private Button btnAplicarPermissao;
        private ToolTip UiToolTip;
        private TabControl TabsWSLinear;
        private TabPage tabWsConfiguracao;
        private GroupBox grupoAtualizacaoAutomatica;
        private Label lblAtualizacaoAutomatica;
        private PictureBox pictureBox2;
        private Label lblInformacaoFirewall;
        private Button btnInformarLiberacaoFirewall;
        private PictureBox picFirewall;
        private Label lblLinearMonitorAtivado;
        private PictureBox picApiWsLinear;
        private GroupBox grupoUsuariosWsLinear;
        private PictureBox picExcluirUsuario;
        private DataGridView gridUsuariosWsLinear;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn3;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn4;
        private PictureBox picAdicionarUsuario;
        private GroupBox grupoEstadoAtualWsLinear;
        private PictureBox picWsLinearEmExecucao;
        private Label lblWsLinearEmExecucao;
        private PictureBox picWsLinearParado;
        private GroupBox grupoDetalhesWsLinear;
        private DataGridView gridDetalhesWsLinear;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private Label lblWsLinear;
        private PictureBox picLogoWsLinear;
        private GroupBox grupoWebService;
        private Button BtnCopiarUrl;
        private Label lblBaseUrlWSLinear;
        private RichTextBox txtBaseUrlWsLinear;
        private Button btnDesativarWsLinear;
        private Button btnAtivarWsLinear;
        private TabPage tabWsLogServidor;
        private GroupBox grupoDetalhesWsLinearLog;
        private GroupBox grupoEstadoAtualWsLinearLog;
        private PictureBox picWsLinearLogEmExecucao;
        private Label lblWsLinearLogEmExecucao;
        private PictureBox picWsLinearLogParado;
        private GroupBox grupoWebServiceLog;
        private Button btnDesativarWsLinearLog;
        private Button btnAtivarWsLinearLog;
        private Label lblAposExecucao;
        private Label lblLogAntesExecucao;
        private RichTextBox txtAposExecucao;
        private RichTextBox txtAntesExecucao;
        private ComboBox cboSelecao;
        private Label lblManterLog;
        private Label lblWSHabilitado;
        private System.Windows.Forms.Timer timerLogServidor;
        private GroupBox grupoDemaisConfiguracoesWS;
        private Label lblQuantConexoesSimultaneas;
        private Button btnAtualizarWS;
        private TextBox txtQuantConexoesSimultaneas;

        /// <summary>
        /// Máquina de estados -
        /// Essa variável é utilizada para informar qual é o estágio em que se encontra a
        /// permissão de execução do Linear Monitor (seja por linha de comandos ou por interface).
        /// No preenchimento dos campos a variável estará no estado "a", indicando o valor padrão.
        /// Caso o usuário altere uma das permissões, o valor da variável passa a ser "b", indicando
        /// que as informações foram alteradas e é necessário confirmar a alteração, que depois de
        /// confirmada a variável volta para o estado "a", indicando que o sistema foi configurado.
        /// </summary>
        private MaquinaEstadosPermissao estadoMaquina = MaquinaEstadosPermissao.Inicio;

        /// <summary>
        /// Builds the form's controls, so it must run before any method here reads or changes a
        /// control.
        /// </summary>
        public ConfiguradorProcessamentos()
        {
            // InitializeComponent creates the controls, grids and timers held in the fields above;
            // until it runs they are null.
            InitializeComponent();
        }

        /// <summary>
        /// Carrega todos os processamentos no Grid
        /// </summary>
        private void CarregarGrid(string filtro)
        {
            // Any failure is logged with the method's identity and then rethrown, so the caller
            // still decides how to react.
            try
            {
                // Existing rows are dropped before ConfigurarGrid, which also clears and rebuilds
                // the columns, so a reload never duplicates rows or columns.
                gridProcessamentos.Rows.Clear();
                ConfigurarGrid();

                // Each row's cells are indexed by ColGridProc, so those indices must match the
                // order in which ConfigurarGrid adds the columns.
                foreach (var processo in Processamento.Todos(filtro))
                {
                    DataGridViewRow linha = new DataGridViewRow();
                    linha.CreateCells(this.gridProcessamentos);
                    // The code is zero-padded to six digits, so an id of 42 is shown as "000042".
                    linha.Cells[(int)ColGridProc.Codigo].Value = string.Format("{0:000000}", processo.IdProcessamento);
                    linha.Cells[(int)ColGridProc.Descricao].Value = processo.Descricao;
                    // Only the date part of DataProximaExecucao is kept, and HoraExecucao is added
                    // to it, so a next-run day with a time of 08:15:00 displays as that day at
                    // 08:15.
                    linha.Cells[(int)ColGridProc.Data].Value = (processo.DataProximaExecucao.Date + processo.HoraExecucao).ToString();
                    linha.Tag = processo;
                    gridProcessamentos.Rows.Add(linha);
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Exibe/Oculta os Componentes de UserName e Password
        /// </summary>
        /// <param name="visivel"></param>
        private void ExibirUsuarioSenha(bool visivel)
        {
            // Both labels and both text boxes follow the same flag, so the user and password
            // inputs appear and disappear together.
            try
            {
                lblUsuario.Visible = visivel;
                lblSenha.Visible = visivel;
                txtSenha.Visible = visivel;
                txtUsuario.Visible = visivel;

                // The user and password boxes are emptied on every call, whether they are being
                // shown or hidden, so a typed password never stays in a hidden box.
                txtUsuario.Text = "";
                txtSenha.Text = "";
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Shows the Aguarde window modally, so the calling thread waits here until that window
        /// closes.
        /// </summary>
        private static void AguardeProcessando()
        {
            try
            {
                // Any exception raised while showing the dialog is swallowed, so the caller
                // continues as if the window had closed normally.
                Aguarde aguarde = new Aguarde();
                aguarde.ShowDialog();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reloads the grid with an empty filter string.
        /// </summary>
        private void CarregarGrid()
        {
            try
            {
                CarregarGrid("");
            }
            catch (Exception)
            {
                throw;
            }
            
        }

        /// <summary>
        /// Rebuilds the processings grid's columns and look from scratch; CarregarGrid calls it
        /// before adding rows.
        /// </summary>
        private void ConfigurarGrid()
        {
            try
            {
                // Columns and rows are cleared first, so calling this more than once does not add
                // a second set of columns.
                this.gridProcessamentos.Columns.Clear();
                this.gridProcessamentos.Rows.Clear();

                this.gridProcessamentos.BackgroundColor = Color.White;
                this.gridProcessamentos.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                this.gridProcessamentos.EnableHeadersVisualStyles = true;
                this.gridProcessamentos.RowHeadersWidth = 15;

                // The grid is read-only, and editing happens only in the panel fields that
                // CarregaCamposConfig fills.
                this.gridProcessamentos.ReadOnly = true;
                this.gridProcessamentos.AllowUserToOrderColumns = false;
                this.gridProcessamentos.AllowUserToResizeRows = false;

                this.gridProcessamentos.RowHeadersVisible = true;

                this.gridProcessamentos.BorderStyle = BorderStyle.FixedSingle;
                this.gridProcessamentos.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                this.gridProcessamentos.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;

                this.gridProcessamentos.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                // With Fill mode, the columns share the width in proportion to their FillWeight:
                // 600, 2800 and 1000 out of 4400 gives about 14%, 64% and 23%.
                this.gridProcessamentos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;

                this.gridProcessamentos.RowTemplate.MinimumHeight = 30;

                // This assignment overrides the None set a few lines above, so column headers end
                // up with single borders.
                this.gridProcessamentos.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                this.gridProcessamentos.AllowUserToAddRows = false;
                // Only one row can be selected at a time, so the edit panel always reflects a
                // single processing.
                this.gridProcessamentos.MultiSelect = false;

                // These columns are local variables that shadow the fields of the same names; the
                // fields are not assigned here.
                DataGridViewTextBoxColumn colCodigo = new DataGridViewTextBoxColumn();
                colCodigo.HeaderText = "Código";
                colCodigo.FillWeight = 600;

                DataGridViewTextBoxColumn colDescricao = new DataGridViewTextBoxColumn();
                colDescricao.HeaderText = "Descrição";
                colDescricao.FillWeight = 2800;

                DataGridViewTextBoxColumn colDataProximaExecucao = new DataGridViewTextBoxColumn();
                colDataProximaExecucao.HeaderText = "Data Próxima Execução";
                colDataProximaExecucao.FillWeight = 1000;
                colDataProximaExecucao.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

                this.gridProcessamentos.Columns.Add(colCodigo);
                this.gridProcessamentos.Columns.Add(colDescricao);
                this.gridProcessamentos.Columns.Add(colDataProximaExecucao);
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Switches the screen between browsing and editing: true enables the save, cancel and
        /// configuration controls and disables the grid, filter, edit and exit controls, and false
        /// does the reverse.
        /// </summary>
        private void HabilitaCampos(bool habilitado)
        {
            try
            {
                grupoRegistros.Enabled = !habilitado;
                grupoFiltro.Enabled = !habilitado;
                btnEditar.Enabled = !habilitado;
                btnGravar.Enabled = habilitado;
                btnCancelar.Enabled = habilitado;
                btnSair.Enabled = !habilitado;
                // The copy button stays enabled in both modes, so the error text can always be
                // copied.
                btnCopiarMensagem.Enabled = true;    // A partir da V. 26.3.12 não desabilita o botão 'copiar' p/n deixar o texto inacessível após houver erro

                grupoConfiguracoes.Enabled = habilitado;

                chkHabilitado.Enabled = habilitado;

                // Periodicity, interval and next-run date are only switched when a processing code
                // is loaded; with an empty code box they keep their current state.
                if (!string.IsNullOrEmpty(txtCodigo.Text))
                {
                    cboPeriodicidade.Enabled = habilitado;
                    // The interval box is only switched when the periodicity is not daily; with a
                    // daily periodicity it is left in whatever state it already had.
                    if (cboPeriodicidade.SelectedIndex != (int)Periodicidade.Diaria)
                        txtIntervalo.Enabled = habilitado;

                    txtDataProximaExecucao.Enabled = habilitado;
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Converte um TinmeSpan em um DateTime utilizando a data mínima do Banco de dados.
        /// </summary>
        /// <param name="time_">TimeSpan que será convertido em DateTime</param>
        /// <returns>Valor DateTime</returns>
        private DateTime TimeSpanDate(TimeSpan time_)
        {
            // DateTimePicker needs a full DateTime, so the time is placed on a fixed base day;
            // 14:30:00 becomes 31/12/1899 14:30, and only its TimeOfDay is read back by
            // AtualizarLinhaGrid.
            return new DateTime(1899, 12, 31) + time_;
        }

        /// <summary>
        /// Fills the edit panel from the Processamento stored in the Tag of the given grid row.
        /// </summary>
        private void CarregaCamposConfig(int indexLinha)
        {
            try
            {
                // If the row has no Tag, the property access below throws NullReferenceException;
                // that case is caught further down and the fields are cleared instead of the error
                // being rethrown.
                Processamento processamento = ((Processamento)gridProcessamentos.Rows[indexLinha].Tag);

                // A processing with an id of zero or less is treated as empty, and the panel is
                // cleared.
                if (processamento.IdProcessamento > 0)
                {
                    txtCodigo.Text = String.Format("{0:000000}", processamento.IdProcessamento);
                    txtDescricao.Text = processamento.Descricao;
                    cboPeriodicidade.SelectedIndex = (int)processamento.Periodicidade;
                    txtIntervalo.Text = processamento.SegundosIntervalo.ToString();
                    txtDataProximaExecucao.Value = processamento.DataProximaExecucao;
                    // The stored time is moved onto a base date so that the time picker can
                    // display it.
                    txtHoraProximaExecucao.Value = TimeSpanDate(processamento.HoraExecucao);

                    // The last-run and error pickers are only set when the value is present; when
                    // it is null, the picker keeps the value it already had.
                    if (processamento.DataUltimaExecucao != null)
                        txtDataUltimaExecucao.Value = (DateTime)processamento.DataUltimaExecucao;

                    if (processamento.DataErro != null)
                        txtDataErro.Value = (DateTime)processamento.DataErro;

                    chkHabilitado.Checked = processamento.Habilitado;
                    txtMensagemErro.Text = processamento.MensagemErro;
                    // Edit is only offered for processings marked Configuravel, so a
                    // non-configurable one can be viewed but not changed.
                    btnEditar.Enabled = processamento.Configuravel;
                }
                else
                {
                    // Only the code, description, interval and error message are emptied; the
                    // pickers, combo and checkbox keep their previous values.
                    LimparCampos();
                }
            }
            catch (NullReferenceException erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                LimparCampos();
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Define o usuário Administrador do serviço para a conta do sistema.
        /// </summary>
        private void SetarUsuarioLocalSistema()
        {
            // Changes the Monitor service's logon account to the local system account through the
            // WMI Change method of Win32_Service.
            try
            {
                ManagementBaseObject outParams;
                String servicoMonitor = LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor();
                ManagementObject service = new ManagementObject(@"Win32_Service.Name='" + servicoMonitor + "'");
                // GetMethodParameters gives the input parameter object for Change; only StartName
                // is filled, so the other service settings are left unset in the call.
                outParams = service.GetMethodParameters("Change");
                outParams["StartName"] = @".\LocalSystem";

                // Win32_Service.Change reports success with a ReturnValue of 0; any other code is
                // turned into an InvalidOperationException that carries the code.
                ManagementBaseObject resultado = service.InvokeMethod("Change", outParams, null);
                uint codigoRetorno = Convert.ToUInt32(resultado["ReturnValue"]);
                if (codigoRetorno != 0)
                    throw new InvalidOperationException(String.Format("Falha ao alterar a conta do serviço. Código de retorno: {0}", codigoRetorno));
            }
            catch (Win32Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Makes the Monitor service log on with the given user and password through WMI.
        /// </summary>
        private void SetarUsuarioAdministrador(string usuario, string senha)
        {
            try
            {
                // A user name with no backslash is qualified with the local machine prefix, so
                // "operador" becomes ".\operador", while "dominio\operador" is left unchanged.
                if (usuario.IndexOf(@"\") < 0 || usuario == "")
                {
                    usuario = String.Format(@".\{0}", usuario);
                }

                var servicoMonitor = LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor();

                // The ManagementObject is disposed when the using block ends, including when the
                // non-zero return code below throws.
                using (ManagementObject service = new ManagementObject(new ManagementPath(string.Format("Win32_Service.Name='{0}'", servicoMonitor))))
                {
                    // The positional arguments follow the Win32_Service.Change parameter order,
                    // where the seventh and eighth are StartName and StartPassword; the null
                    // entries leave the other settings unset.
                    object retorno = service.InvokeMethod("Change", new Object[] { null, null,
                            null, null, null, null, usuario, senha, null,
                            null, null});
                    // The value returned by InvokeMethod is the Change return code, and 0 means
                    // success.
                    uint codigoRetorno = Convert.ToUInt32(retorno);
                    if (codigoRetorno != 0)
                        throw new InvalidOperationException(String.Format("Falha ao alterar a conta do serviço. Código de retorno: {0}", codigoRetorno));
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Sets the Monitor service to start automatically by writing its Start value in the
        /// service's registry key.
        /// </summary>
        private void SetarInicializacaoAutomatica()
        {
            try
            {
                // The key is opened for writing, which requires permission to change the machine's
                // service configuration.
                var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\" + LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor(), true);
                // In the Windows service registry key, a Start value of 2 means automatic start.
                key.SetValue("Start", 2);
            }
            catch (Win32Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Carrega os dados cadastrais da empresa.
        /// </summary>
        private void CarregaCamposAtivar(MonitorConfig config)
        {
            // Fills the company, server key and activation type fields from the database and the
            // machine, and may store the server key in the config.
            try
            {
                //recupera o cnpj da empresa referente ao servidor
                txtCNPJ.Text = LinearMonitorCommons.DB.DBHelper.RecuperaCnpj();

                //recupera o nome da empresa e prenche o text box
                txtEmpresa.Text = Empresa.ObterNome(txtCNPJ.Text);

                //recupera o serial do HD

                txtChaveServidor.Text = CoreHelper.SerialHD(false).Trim();
                // Centering is applied after the text is set, so the displayed key is centered.
                txtChaveServidor.SelectionAlignment = HorizontalAlignment.Center;

                // The local server key is written to the config only while there is no token and
                // the config is not active; once activation is confirmed, the stored key is left
                // alone.
                if ((config.Token == "") && !(config.Active)) //if not active, ainda não foi confirmado o serverkey no servidor
                {
                    config.ServerKey = txtChaveServidor.Text;
                    config.AtualizarServerKey();
                }

                // The permission combo shows item 0 for a production environment and item 1
                // otherwise.
                this.cboPermissaoServico.SelectedIndex = config.AmbienteProducao() ? 0 : 1;

                // An activation type outside these four cases leaves the text box with whatever
                // text it already held.
                switch (config.ServerkeyType)
                {
                    case ServerKeyTypes.CPU://CPU
                        txtTipoAtivacao.Text = "CPU";
                        break;
                    case ServerKeyTypes.HD: //HD
                        txtTipoAtivacao.Text = "Serial do HD";
                        break;
                    case ServerKeyTypes.PlacaMae://MAC
                        txtTipoAtivacao.Text = "Placa Mãe";
                        break;
                    case ServerKeyTypes.RegEdit://Registro
                        txtTipoAtivacao.Text = "Registro do Windows";
                        break;
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Empties only the text boxes; the date pickers, periodicity combo and enabled checkbox
        /// are not reset.
        /// </summary>
        private void LimparCampos()
        {
            txtCodigo.Text = "";
            txtDescricao.Text = "";
            txtIntervalo.Text = "";
            txtMensagemErro.Text = "";
        }

        /// <summary>
        /// Copies the edit panel's values into the given grid row's cells and into the
        /// Processamento held in its Tag.
        /// </summary>
        private void AtualizarLinhaGrid(int numeroLinha)
        {
            try
            {
                // The code is formatted from the text box's string, so the cell shows exactly what
                // the box contains.
                gridProcessamentos.Rows[numeroLinha].Cells[(int)ColGridProc.Codigo].Value = String.Format("{0:000000}", txtCodigo.Text);
                gridProcessamentos.Rows[numeroLinha].Cells[(int)ColGridProc.Descricao].Value = txtDescricao.Text;
                // The date cell receives the picker's date plus the time picker's time of day as a
                // DateTime value.
                gridProcessamentos.Rows[numeroLinha].Cells[(int)ColGridProc.Data].Value = txtDataProximaExecucao.Value.Date + txtHoraProximaExecucao.Value.TimeOfDay;

                // Tag holds the same object that CarregarGrid stored, so the changes below apply
                // to that object directly.
                Processamento processamento = ((Processamento)gridProcessamentos.Rows[numeroLinha].Tag);
                processamento.HoraExecucao = this.txtHoraProximaExecucao.Value.TimeOfDay;
                processamento.DataProximaExecucao = txtDataProximaExecucao.Value;
                // Int32.Parse throws FormatException on empty or non-numeric text, for example an
                // empty interval box; the catch below logs it and rethrows it.
                processamento.SegundosIntervalo = Int32.Parse(txtIntervalo.Text);
                processamento.Descricao = txtDescricao.Text;
                processamento.IdProcessamento = Int32.Parse(txtCodigo.Text);
                processamento.Habilitado = chkHabilitado.Checked;
                // This cast, the one in CarregaCamposConfig and the check in HabilitaCampos all
                // assume the combo items are in the same order as the Periodicidade values. With
                // nothing selected, SelectedIndex is -1, and that cast yields a value outside the
                // enumeration.
                processamento.Periodicidade = (Periodicidade)cboPeriodicidade.SelectedIndex;
                // Tag is assigned the same object it already held.
                gridProcessamentos.Rows[numeroLinha].Tag = processamento;

                // Refresh redraws the grid so that the updated cells become visible at once.
                gridProcessamentos.Refresh();
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Exibe um InputBox para o usuário informar a senha.
        /// </summary>
        /// <returns>Retorna o texto da senha.</returns>
        private string SenhaDesinstalarMonitor()
        {
            // Returns whatever the user types in the InputBox; the password is not checked here.
            try
            {
                //Abre uma caixa de diálogo para informar a senha
                InputBox novaTela = new InputBox("Informe a senha para desinstalar o Linear Monitor:", "Linear Monitor", true);
                // ShowBox waits for the user to close the dialog and returns the typed text.
                string senha = novaTela.ShowBox();

                return senha;
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Abre uma janela para informar a senha a fim de alterar as permissões do Linear Monitor
        /// </summary>
        /// <returns>Retorna o texto da senha.</returns>
        private string SenhaAlterarPermissoes()
        {
            try
            {
                //Abre uma caixa de diálogo para informar a senha
                InputBox novaTela = new InputBox("Informe a senha para alterar as permissões.", "Linear Monitor", true);
                // The text is returned unchecked; the caller must compare it with the expected
                // password.
                string senha = novaTela.ShowBox();

                return senha;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Updates the install button and icons, and returns its argument so that the caller can
        /// use it directly as a condition.
        /// </summary>
        private bool SistemaInstalado(bool instalado)
        {
            try
            {
                btnInstalar.Enabled = !instalado;
                picInstalado.Visible = instalado;
                picDesinstalado.Visible = !instalado;

                if (instalado)
                {
                    // When installed, only the install controls change, and the enabled and
                    // activated indicators are left for the caller to set.
                    btnInstalar.Text = "Instalado";
                }
                else
                {
                    // When not installed, the enable and activation indicators are also reset to
                    // their off state, because they cannot apply without the service.
                    btnInstalar.Text = "Instalar";
                    btnHabilitar.Text = "Habilitar";
                    picHabilitado.Visible = false;
                    picDesabilitado.Visible = true;
                    picDesativado.Visible = true;
                    picAtivado.Visible = false;
                    lblAtivado.Text = "Linear Monitor = Desativado";
                }

                return instalado;
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private void SistemaHabilitado(bool habilitado)
        {
            try
            {
                // Each indicator pair is shown opposite to the other, so exactly one of them is
                // visible.
                picHabilitado.Visible = habilitado;
                picDesabilitado.Visible = !habilitado;
                // The enable button is disabled once enabled, so the user cannot enable twice.
                btnHabilitar.Enabled = !habilitado;
                if (habilitado)
                {
                    btnHabilitar.Text = "Habilitado";
                }
                else
                {
                    btnHabilitar.Text = "Habilitar";
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Define se o Linear Monitor foi ativado (o sistema está pronto para funcionar).
        /// </summary>
        /// <param name="ativado">Se true, é ativado.</param>
        /// <returns>Retorna a situação em que o sistema se encontra.</returns>
        private bool SistemaAtivado(bool ativado)
        {
            try
            {
                picAtivado.Visible = ativado;
                picDesativado.Visible = !ativado;
                picAtivadoEngrenagem.Visible = ativado;
                picDesativadoEngrenagem.Visible = !ativado;
                // Applying service permissions is only allowed once the Monitor is activated.
                this.btnAplicarPermissao.Enabled = ativado;

                if (ativado)
                {
                    lblAtivado.Text = "Linear Monitor Ativado";
                }
                else
                {
                    lblAtivado.Text = "Linear Monitor Desativado";
                }

                return ativado;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Limpa o Log do processo de ativação.
        /// </summary>
        private void LimparLog()
        {
            try
            {
                // Clears the activation log panel that EscreverLog appends to.
                txtLogInstalacao.Text = "";
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Carrega a tela de ativação.
        /// </summary>
        private void CarregaTabAtivacao()
        {
            // Reloads the whole activation tab, in order: log, permission combo, company data,
            // permission state, then installation and enabled state.
            try
            {
                // One config instance is shared by CarregaCamposAtivar and the enabled check
                // below, so a server key stored there belongs to the same object.
                MonitorConfig config = new MonitorConfig(-1);

                LimparLog();
                CarregaComboPermissoesServico();
                CarregaCamposAtivar(config);
                // The permission controls are set from the current estadoMaquina, so a change that
                // has not yet been confirmed stays pending across reloads.
                AplicarMaquinaDeEstados(estadoMaquina);

                // The enabled and activated indicators are only computed when the service is
                // installed; otherwise SistemaInstalado has already reset them.
                if (SistemaInstalado(Program.ServicoInstalado()))
                {
                    // Enabled requires all four conditions: an active config, a non-empty token, a
                    // running service and a service account other than NT AUTHORITY\LocalService.
                    bool habilitado = config.Active
                                      && config.Token != ""
                                      && Program.EmExecucao() && UsuarioLinearMonitor() != "NT AUTHORITY\\LocalService"; //token e active, mas o serviço não-executando pode indicar problemas de habilitação

                    // The same value drives both the enabled and the activated indicators.
                    SistemaHabilitado(habilitado);
                    SistemaAtivado(habilitado);
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns the logon account of the Monitor service as reported by WMI, or an empty string
        /// if no service with that name exists.
        /// </summary>
        private string UsuarioLinearMonitor()
        {
            try
            {
                var servicoMonitor = LinearMonitorCommons.DB.DBHelper.RecuperaNomeServicoMonitor();

                // The loop returns on the first matching service, so only that service's trimmed
                // startname is used.
                using (ManagementObjectSearcher mos = new ManagementObjectSearcher(new SelectQuery(String.Format("select name, startname from Win32_Service where name = '{0}'", servicoMonitor))))
                    foreach (ManagementObject managementObject in mos.Get()) return managementObject["startname"].ToString().Trim();
                return "";
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Apresenta um texto no painel de Log.
        /// </summary>
        /// <param name="texto">Strint que será exibida no Log.</param>
        private void EscreverLog(string texto)
        {
            try
            {
                // Each entry is followed by a newline, and scrolling to the caret keeps the newest
                // line in view.
                txtLogInstalacao.AppendText(String.Format("{0}{1}", texto, "\n")); //Escrever no painel de log;
                txtLogInstalacao.ScrollToCaret();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Refills the process group combo and the process panel, and redraws both even when
        /// loading fails.
        /// </summary>
        private void CarregaTabProcessos()
        {
            try
            {
                cboGrupoProcessos.Items.Clear();
                // Index 0 holds an empty entry for "no group".
                cboGrupoProcessos.Items.Insert(0, "");
                
                foreach (var grupo in EnumHelper.ListarTodos<GrupoProcessamento>())
                {
                    // Each group is inserted at the index given by GrupoProcessamentoHelper.Id;
                    // Insert throws when that index is beyond the current item count, so the ids
                    // must run from 1 upward in listing order.
                    cboGrupoProcessos.Items.Insert(GrupoProcessamentoHelper.Id(grupo), EnumHelper.ResolveName(grupo));
                }

                CarregarProcessos();
                // The text cleared here is the configuration tab's search box, not the processes
                // tab's description filter.
                txtBusca.Text = "";
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The finally block redraws the form and the panel after both a successful load
                // and a failed one.
                Refresh();
                painelProcessos.Refresh();
            }
        }

        private void CarregarProcessos(string filtro)
        {
            try
            {
                // The panel is emptied first, so a reload replaces the process controls instead of
                // adding to them.
                painelProcessos.Controls.Clear();

                // One Processo control is added for each processing returned for the filter.
                foreach (var processo in Processamento.Todos(filtro))
                {
                    CriarProcesso(processo);
                }
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private void CarregarProcessos()
        {
            try
            {
                // Passes an empty filter to the filtered overload.
                CarregarProcessos("");
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private void CriarProcesso(Processamento p)
        {
            try
            {
                // Each Processo control is built from its Processamento and placed in the flow
                // panel, which arranges the controls in order.
                Processo processo = new Processo(p);
                painelProcessos.Controls.Add(processo);
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        private void CarregaTabInformacoes()
        {
            try
            {
                // The user and password inputs are hidden and emptied before the rest of the tab
                // loads.
                ExibirUsuarioSenha(false);
                CarregaGridInformacoes();
                CarregaComboTipoUsuario();
                // The actions and user panels are refreshed after the grid and the user type combo
                // are loaded.
                AtualizaQuadroAcoes();
                AtualizaQuadroUsuario();
            }
            catch (Exception erro)
            {
                DBHelper.TrataErroLog(erro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }
    }
}
