namespace LinearMonitorUI {
    using System;
    
    
    /// <summary>
    ///    Representa um formulário de janela ou caixa de diálogo personalizado no aplicativo.
    /// </summary>
    public partial class ConfiguradorProcessamentos : System.Windows.Forms.Form {

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConfiguradorProcessamentos));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle10 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle11 = new System.Windows.Forms.DataGridViewCellStyle();
            this.timerAtivacao = new System.Windows.Forms.Timer(this.components);
            this.timerAtualizaTelaAtivacao = new System.Windows.Forms.Timer(this.components);
            this.timerEstadoServico = new System.Windows.Forms.Timer(this.components);
            this.timerProcessos = new System.Windows.Forms.Timer(this.components);
            this.tabAtivacao = new System.Windows.Forms.TabPage();
            this.grupoProcessoAtivacao = new System.Windows.Forms.GroupBox();
            this.picDesativado = new System.Windows.Forms.PictureBox();
            this.picAtivado = new System.Windows.Forms.PictureBox();
            this.picDesativadoEngrenagem = new System.Windows.Forms.PictureBox();
            this.picAtivadoEngrenagem = new System.Windows.Forms.PictureBox();
            this.label16 = new System.Windows.Forms.Label();
            this.btnHabilitar = new System.Windows.Forms.Button();
            this.btnInstalar = new System.Windows.Forms.Button();
            this.lblAtivado = new System.Windows.Forms.Label();
            this.picDesinstalado = new System.Windows.Forms.PictureBox();
            this.picDesabilitado = new System.Windows.Forms.PictureBox();
            this.picInstalado = new System.Windows.Forms.PictureBox();
            this.txtLogInstalacao = new System.Windows.Forms.RichTextBox();
            this.picLogoLinear = new System.Windows.Forms.PictureBox();
            this.picNuvem = new System.Windows.Forms.PictureBox();
            this.picHabilitado = new System.Windows.Forms.PictureBox();
            this.picSetaBaixo = new System.Windows.Forms.PictureBox();
            this.picInstalar = new System.Windows.Forms.PictureBox();
            this.picSetaCima = new System.Windows.Forms.PictureBox();
            this.grupoDadosCadastrais = new System.Windows.Forms.GroupBox();
            this.btnAplicarPermissao = new System.Windows.Forms.Button();
            this.label18 = new System.Windows.Forms.Label();
            this.cboPermissaoServico = new System.Windows.Forms.ComboBox();
            this.txtTipoAtivacao = new System.Windows.Forms.TextBox();
            this.txtEmpresa = new System.Windows.Forms.TextBox();
            this.txtCNPJ = new System.Windows.Forms.TextBox();
            this.txtChaveServidor = new System.Windows.Forms.RichTextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.label13 = new System.Windows.Forms.Label();
            this.label12 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.tabLinearMonitor = new System.Windows.Forms.TabPage();
            this.TabsLinearMonitor = new System.Windows.Forms.TabControl();
            this.tabConfiguracao = new System.Windows.Forms.TabPage();
            this.btnCopiarMensagem = new System.Windows.Forms.Button();
            this.lblBusca = new System.Windows.Forms.Label();
            this.lblAtualizarGrid = new System.Windows.Forms.Label();
            this.lblExpandirBusca = new System.Windows.Forms.Label();
            this.grupoFiltro = new System.Windows.Forms.GroupBox();
            this.label17 = new System.Windows.Forms.Label();
            this.label22 = new System.Windows.Forms.Label();
            this.btnLimpar = new System.Windows.Forms.Button();
            this.btnFiltrar = new System.Windows.Forms.Button();
            this.txtBusca = new System.Windows.Forms.TextBox();
            this.label21 = new System.Windows.Forms.Label();
            this.label20 = new System.Windows.Forms.Label();
            this.cboGrupo = new System.Windows.Forms.ComboBox();
            this.grupoAguardeProcessando = new System.Windows.Forms.GroupBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.btnExecutarProcessamento = new System.Windows.Forms.Button();
            this.btnSair = new System.Windows.Forms.Button();
            this.btnCancelar = new System.Windows.Forms.Button();
            this.btnGravar = new System.Windows.Forms.Button();
            this.btnEditar = new System.Windows.Forms.Button();
            this.grupoConfiguracoes = new System.Windows.Forms.GroupBox();
            this.label10 = new System.Windows.Forms.Label();
            this.grupoDados = new System.Windows.Forms.GroupBox();
            this.txtIntervalo = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.txtHoraProximaExecucao = new System.Windows.Forms.DateTimePicker();
            this.txtDataUltimaExecucao = new System.Windows.Forms.DateTimePicker();
            this.txtDataProximaExecucao = new System.Windows.Forms.DateTimePicker();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.cboPeriodicidade = new System.Windows.Forms.ComboBox();
            this.chkHabilitado = new System.Windows.Forms.CheckBox();
            this.txtDescricao = new System.Windows.Forms.TextBox();
            this.txtCodigo = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.grupoErros = new System.Windows.Forms.GroupBox();
            this.txtDataErro = new System.Windows.Forms.DateTimePicker();
            this.label8 = new System.Windows.Forms.Label();
            this.txtMensagemErro = new System.Windows.Forms.RichTextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.grupoRegistros = new System.Windows.Forms.GroupBox();
            this.gridProcessamentos = new System.Windows.Forms.DataGridView();
            this.colCodigo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDescricao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDataProximaExecucao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tabInformacoes = new System.Windows.Forms.TabPage();
            this.grupoAcoes = new System.Windows.Forms.GroupBox();
            this.btnDesinstalarServico = new System.Windows.Forms.Button();
            this.btnInstalarServico = new System.Windows.Forms.Button();
            this.btnIniciarServico = new System.Windows.Forms.Button();
            this.btnPararServico = new System.Windows.Forms.Button();
            this.grupoEstadoServico = new System.Windows.Forms.GroupBox();
            this.lblEstadoServico = new System.Windows.Forms.Label();
            this.picServicoParado = new System.Windows.Forms.PictureBox();
            this.picServicoEmExecucao = new System.Windows.Forms.PictureBox();
            this.grupoDetalhes = new System.Windows.Forms.GroupBox();
            this.gridInformacoes = new System.Windows.Forms.DataGridView();
            this.Atributos = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Valor = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.grupoPermissoes = new System.Windows.Forms.GroupBox();
            this.picAvisoUsuario = new System.Windows.Forms.PictureBox();
            this.lblAvisoUsuario = new System.Windows.Forms.Label();
            this.picUsuarioInvalido = new System.Windows.Forms.PictureBox();
            this.picUsuarioValido = new System.Windows.Forms.PictureBox();
            this.txtUsuarioCorrente = new System.Windows.Forms.TextBox();
            this.label15 = new System.Windows.Forms.Label();
            this.picUsuario = new System.Windows.Forms.PictureBox();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.label19 = new System.Windows.Forms.Label();
            this.lblSenha = new System.Windows.Forms.Label();
            this.lblUsuario = new System.Windows.Forms.Label();
            this.btnConfirmarAlteracaoUsuario = new System.Windows.Forms.Button();
            this.txtSenha = new System.Windows.Forms.TextBox();
            this.txtUsuario = new System.Windows.Forms.TextBox();
            this.cboTipoUsuario = new System.Windows.Forms.ComboBox();
            this.tabProcessamentos = new System.Windows.Forms.TabPage();
            this.grupoProcessos = new System.Windows.Forms.GroupBox();
            this.grupoFiltroProcessos = new System.Windows.Forms.GroupBox();
            this.btnLimparProcessos = new System.Windows.Forms.Button();
            this.btnFiltrarProcessos = new System.Windows.Forms.Button();
            this.txtDescricaoProcesso = new System.Windows.Forms.TextBox();
            this.label25 = new System.Windows.Forms.Label();
            this.label26 = new System.Windows.Forms.Label();
            this.cboGrupoProcessos = new System.Windows.Forms.ComboBox();
            this.painelProcessos = new System.Windows.Forms.FlowLayoutPanel();
            this.groupBox13 = new System.Windows.Forms.GroupBox();
            this.groupBox16 = new System.Windows.Forms.GroupBox();
            this.TabsGeral = new System.Windows.Forms.TabControl();
            this.tabWSLinear = new System.Windows.Forms.TabPage();
            this.TabsWSLinear = new System.Windows.Forms.TabControl();
            this.tabWsConfiguracao = new System.Windows.Forms.TabPage();
            this.grupoDemaisConfiguracoesWS = new System.Windows.Forms.GroupBox();
            this.txtQuantConexoesSimultaneas = new System.Windows.Forms.TextBox();
            this.lblQuantConexoesSimultaneas = new System.Windows.Forms.Label();
            this.btnAtualizarWS = new System.Windows.Forms.Button();
            this.grupoAtualizacaoAutomatica = new System.Windows.Forms.GroupBox();
            this.lblAtualizacaoAutomatica = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.lblInformacaoFirewall = new System.Windows.Forms.Label();
            this.btnInformarLiberacaoFirewall = new System.Windows.Forms.Button();
            this.picFirewall = new System.Windows.Forms.PictureBox();
            this.lblLinearMonitorAtivado = new System.Windows.Forms.Label();
            this.picApiWsLinear = new System.Windows.Forms.PictureBox();
            this.grupoUsuariosWsLinear = new System.Windows.Forms.GroupBox();
            this.picExcluirUsuario = new System.Windows.Forms.PictureBox();
            this.gridUsuariosWsLinear = new System.Windows.Forms.DataGridView();
            this.dataGridViewTextBoxColumn3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn4 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.picAdicionarUsuario = new System.Windows.Forms.PictureBox();
            this.grupoEstadoAtualWsLinear = new System.Windows.Forms.GroupBox();
            this.picWsLinearEmExecucao = new System.Windows.Forms.PictureBox();
            this.lblWsLinearEmExecucao = new System.Windows.Forms.Label();
            this.picWsLinearParado = new System.Windows.Forms.PictureBox();
            this.grupoDetalhesWsLinear = new System.Windows.Forms.GroupBox();
            this.gridDetalhesWsLinear = new System.Windows.Forms.DataGridView();
            this.dataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lblWsLinear = new System.Windows.Forms.Label();
            this.picLogoWsLinear = new System.Windows.Forms.PictureBox();
            this.grupoWebService = new System.Windows.Forms.GroupBox();
            this.BtnCopiarUrl = new System.Windows.Forms.Button();
            this.lblBaseUrlWSLinear = new System.Windows.Forms.Label();
            this.txtBaseUrlWsLinear = new System.Windows.Forms.RichTextBox();
            this.btnDesativarWsLinear = new System.Windows.Forms.Button();
            this.btnAtivarWsLinear = new System.Windows.Forms.Button();
            this.tabWsLogServidor = new System.Windows.Forms.TabPage();
            this.grupoDetalhesWsLinearLog = new System.Windows.Forms.GroupBox();
            this.lblAposExecucao = new System.Windows.Forms.Label();
            this.lblLogAntesExecucao = new System.Windows.Forms.Label();
            this.txtAposExecucao = new System.Windows.Forms.RichTextBox();
            this.txtAntesExecucao = new System.Windows.Forms.RichTextBox();
            this.grupoEstadoAtualWsLinearLog = new System.Windows.Forms.GroupBox();
            this.picWsLinearLogEmExecucao = new System.Windows.Forms.PictureBox();
            this.lblWsLinearLogEmExecucao = new System.Windows.Forms.Label();
            this.picWsLinearLogParado = new System.Windows.Forms.PictureBox();
            this.grupoWebServiceLog = new System.Windows.Forms.GroupBox();
            this.lblWSHabilitado = new System.Windows.Forms.Label();
            this.cboSelecao = new System.Windows.Forms.ComboBox();
            this.lblManterLog = new System.Windows.Forms.Label();
            this.btnDesativarWsLinearLog = new System.Windows.Forms.Button();
            this.btnAtivarWsLinearLog = new System.Windows.Forms.Button();
            this.timerAtualizacaoAutomatica = new System.Windows.Forms.Timer(this.components);
            this.UiToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.timerLogServidor = new System.Windows.Forms.Timer(this.components);
            this.tabAtivacao.SuspendLayout();
            this.grupoProcessoAtivacao.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativadoEngrenagem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivadoEngrenagem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesinstalado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesabilitado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picInstalado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLogoLinear)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNuvem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picHabilitado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picSetaBaixo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picInstalar)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picSetaCima)).BeginInit();
            this.grupoDadosCadastrais.SuspendLayout();
            this.tabLinearMonitor.SuspendLayout();
            this.TabsLinearMonitor.SuspendLayout();
            this.tabConfiguracao.SuspendLayout();
            this.grupoFiltro.SuspendLayout();
            this.grupoAguardeProcessando.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.grupoConfiguracoes.SuspendLayout();
            this.grupoDados.SuspendLayout();
            this.grupoErros.SuspendLayout();
            this.grupoRegistros.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridProcessamentos)).BeginInit();
            this.tabInformacoes.SuspendLayout();
            this.grupoAcoes.SuspendLayout();
            this.grupoEstadoServico.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picServicoParado)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picServicoEmExecucao)).BeginInit();
            this.grupoDetalhes.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridInformacoes)).BeginInit();
            this.grupoPermissoes.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAvisoUsuario)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuarioInvalido)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuarioValido)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuario)).BeginInit();
            this.groupBox5.SuspendLayout();
            this.tabProcessamentos.SuspendLayout();
            this.grupoProcessos.SuspendLayout();
            this.grupoFiltroProcessos.SuspendLayout();
            this.TabsGeral.SuspendLayout();
            this.tabWSLinear.SuspendLayout();
            this.TabsWSLinear.SuspendLayout();
            this.tabWsConfiguracao.SuspendLayout();
            this.grupoDemaisConfiguracoesWS.SuspendLayout();
            this.grupoAtualizacaoAutomatica.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picFirewall)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picApiWsLinear)).BeginInit();
            this.grupoUsuariosWsLinear.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picExcluirUsuario)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridUsuariosWsLinear)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAdicionarUsuario)).BeginInit();
            this.grupoEstadoAtualWsLinear.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearEmExecucao)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearParado)).BeginInit();
            this.grupoDetalhesWsLinear.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridDetalhesWsLinear)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLogoWsLinear)).BeginInit();
            this.grupoWebService.SuspendLayout();
            this.tabWsLogServidor.SuspendLayout();
            this.grupoDetalhesWsLinearLog.SuspendLayout();
            this.grupoEstadoAtualWsLinearLog.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearLogEmExecucao)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearLogParado)).BeginInit();
            this.grupoWebServiceLog.SuspendLayout();
            this.SuspendLayout();
            // 
            // timerAtivacao
            // 
            this.timerAtivacao.Interval = 5000;
            this.timerAtivacao.Tick += new System.EventHandler(this.timerAtivacao_Tick);
            // 
            // timerAtualizaTelaAtivacao
            // 
            this.timerAtualizaTelaAtivacao.Enabled = true;
            this.timerAtualizaTelaAtivacao.Interval = 30000;
            this.timerAtualizaTelaAtivacao.Tick += new System.EventHandler(this.timerAtualizaTelaAtivacao_Tick);
            // 
            // timerEstadoServico
            // 
            this.timerEstadoServico.Enabled = true;
            this.timerEstadoServico.Interval = 2000;
            this.timerEstadoServico.Tick += new System.EventHandler(this.timerEstadoServico_Tick);
            // 
            // timerProcessos
            // 
            this.timerProcessos.Enabled = true;
            this.timerProcessos.Interval = 5000;
            this.timerProcessos.Tick += new System.EventHandler(this.timerProcessos_Tick);
            // 
            // tabAtivacao
            // 
            this.tabAtivacao.Controls.Add(this.grupoProcessoAtivacao);
            this.tabAtivacao.Controls.Add(this.grupoDadosCadastrais);
            this.tabAtivacao.Location = new System.Drawing.Point(4, 22);
            this.tabAtivacao.Name = "tabAtivacao";
            this.tabAtivacao.Padding = new System.Windows.Forms.Padding(3);
            this.tabAtivacao.Size = new System.Drawing.Size(1039, 592);
            this.tabAtivacao.TabIndex = 2;
            this.tabAtivacao.Text = "Ativação do Servidor";
            this.tabAtivacao.UseVisualStyleBackColor = true;
            // 
            // grupoProcessoAtivacao
            // 
            this.grupoProcessoAtivacao.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoProcessoAtivacao.BackColor = System.Drawing.Color.White;
            this.grupoProcessoAtivacao.Controls.Add(this.picDesativado);
            this.grupoProcessoAtivacao.Controls.Add(this.picAtivado);
            this.grupoProcessoAtivacao.Controls.Add(this.picDesativadoEngrenagem);
            this.grupoProcessoAtivacao.Controls.Add(this.picAtivadoEngrenagem);
            this.grupoProcessoAtivacao.Controls.Add(this.label16);
            this.grupoProcessoAtivacao.Controls.Add(this.btnHabilitar);
            this.grupoProcessoAtivacao.Controls.Add(this.btnInstalar);
            this.grupoProcessoAtivacao.Controls.Add(this.lblAtivado);
            this.grupoProcessoAtivacao.Controls.Add(this.picDesinstalado);
            this.grupoProcessoAtivacao.Controls.Add(this.picDesabilitado);
            this.grupoProcessoAtivacao.Controls.Add(this.picInstalado);
            this.grupoProcessoAtivacao.Controls.Add(this.txtLogInstalacao);
            this.grupoProcessoAtivacao.Controls.Add(this.picLogoLinear);
            this.grupoProcessoAtivacao.Controls.Add(this.picNuvem);
            this.grupoProcessoAtivacao.Controls.Add(this.picHabilitado);
            this.grupoProcessoAtivacao.Controls.Add(this.picSetaBaixo);
            this.grupoProcessoAtivacao.Controls.Add(this.picInstalar);
            this.grupoProcessoAtivacao.Controls.Add(this.picSetaCima);
            this.grupoProcessoAtivacao.Location = new System.Drawing.Point(7, 136);
            this.grupoProcessoAtivacao.Name = "grupoProcessoAtivacao";
            this.grupoProcessoAtivacao.Size = new System.Drawing.Size(1025, 450);
            this.grupoProcessoAtivacao.TabIndex = 1;
            this.grupoProcessoAtivacao.TabStop = false;
            this.grupoProcessoAtivacao.Text = "Processo de Ativação";
            // 
            // picDesativado
            // 
            this.picDesativado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picDesativado.Image = ((System.Drawing.Image)(resources.GetObject("picDesativado.Image")));
            this.picDesativado.Location = new System.Drawing.Point(907, 18);
            this.picDesativado.Name = "picDesativado";
            this.picDesativado.Size = new System.Drawing.Size(66, 65);
            this.picDesativado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesativado.TabIndex = 15;
            this.picDesativado.TabStop = false;
            // 
            // picAtivado
            // 
            this.picAtivado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picAtivado.Image = ((System.Drawing.Image)(resources.GetObject("picAtivado.Image")));
            this.picAtivado.Location = new System.Drawing.Point(907, 18);
            this.picAtivado.Name = "picAtivado";
            this.picAtivado.Size = new System.Drawing.Size(66, 65);
            this.picAtivado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picAtivado.TabIndex = 11;
            this.picAtivado.TabStop = false;
            // 
            // picDesativadoEngrenagem
            // 
            this.picDesativadoEngrenagem.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picDesativadoEngrenagem.Image = ((System.Drawing.Image)(resources.GetObject("picDesativadoEngrenagem.Image")));
            this.picDesativadoEngrenagem.Location = new System.Drawing.Point(681, 86);
            this.picDesativadoEngrenagem.Name = "picDesativadoEngrenagem";
            this.picDesativadoEngrenagem.Size = new System.Drawing.Size(292, 192);
            this.picDesativadoEngrenagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesativadoEngrenagem.TabIndex = 20;
            this.picDesativadoEngrenagem.TabStop = false;
            // 
            // picAtivadoEngrenagem
            // 
            this.picAtivadoEngrenagem.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picAtivadoEngrenagem.Image = ((System.Drawing.Image)(resources.GetObject("picAtivadoEngrenagem.Image")));
            this.picAtivadoEngrenagem.Location = new System.Drawing.Point(681, 86);
            this.picAtivadoEngrenagem.Name = "picAtivadoEngrenagem";
            this.picAtivadoEngrenagem.Size = new System.Drawing.Size(292, 192);
            this.picAtivadoEngrenagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picAtivadoEngrenagem.TabIndex = 19;
            this.picAtivadoEngrenagem.TabStop = false;
            this.picAtivadoEngrenagem.Visible = false;
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Font = new System.Drawing.Font("Segoe UI Semibold", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label16.Location = new System.Drawing.Point(4, 288);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(166, 25);
            this.label16.TabIndex = 16;
            this.label16.Text = "Log de Instalação:";
            // 
            // btnHabilitar
            // 
            this.btnHabilitar.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnHabilitar.Enabled = false;
            this.btnHabilitar.Font = new System.Drawing.Font("Segoe UI Semibold", 17.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnHabilitar.Location = new System.Drawing.Point(371, 29);
            this.btnHabilitar.Name = "btnHabilitar";
            this.btnHabilitar.Size = new System.Drawing.Size(194, 42);
            this.btnHabilitar.TabIndex = 13;
            this.btnHabilitar.Text = "Habilitar";
            this.btnHabilitar.UseVisualStyleBackColor = true;
            this.btnHabilitar.Click += new System.EventHandler(this.btnHabilitar_Click);
            // 
            // btnInstalar
            // 
            this.btnInstalar.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnInstalar.Font = new System.Drawing.Font("Segoe UI Semibold", 17.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnInstalar.Location = new System.Drawing.Point(34, 30);
            this.btnInstalar.Name = "btnInstalar";
            this.btnInstalar.Size = new System.Drawing.Size(185, 41);
            this.btnInstalar.TabIndex = 12;
            this.btnInstalar.Text = "Instalar";
            this.btnInstalar.UseVisualStyleBackColor = true;
            this.btnInstalar.Click += new System.EventHandler(this.btnInstalar_Click);
            // 
            // lblAtivado
            // 
            this.lblAtivado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.lblAtivado.Font = new System.Drawing.Font("Segoe UI Semibold", 17.75F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAtivado.Location = new System.Drawing.Point(675, 18);
            this.lblAtivado.Name = "lblAtivado";
            this.lblAtivado.Size = new System.Drawing.Size(240, 65);
            this.lblAtivado.TabIndex = 10;
            this.lblAtivado.Text = "Linear Monitor  Desativado";
            this.lblAtivado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // picDesinstalado
            // 
            this.picDesinstalado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picDesinstalado.Image = ((System.Drawing.Image)(resources.GetObject("picDesinstalado.Image")));
            this.picDesinstalado.Location = new System.Drawing.Point(227, 16);
            this.picDesinstalado.Name = "picDesinstalado";
            this.picDesinstalado.Size = new System.Drawing.Size(66, 65);
            this.picDesinstalado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesinstalado.TabIndex = 9;
            this.picDesinstalado.TabStop = false;
            // 
            // picDesabilitado
            // 
            this.picDesabilitado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picDesabilitado.Image = ((System.Drawing.Image)(resources.GetObject("picDesabilitado.Image")));
            this.picDesabilitado.Location = new System.Drawing.Point(573, 18);
            this.picDesabilitado.Name = "picDesabilitado";
            this.picDesabilitado.Size = new System.Drawing.Size(66, 65);
            this.picDesabilitado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picDesabilitado.TabIndex = 8;
            this.picDesabilitado.TabStop = false;
            // 
            // picInstalado
            // 
            this.picInstalado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picInstalado.Image = ((System.Drawing.Image)(resources.GetObject("picInstalado.Image")));
            this.picInstalado.Location = new System.Drawing.Point(227, 16);
            this.picInstalado.Name = "picInstalado";
            this.picInstalado.Size = new System.Drawing.Size(66, 65);
            this.picInstalado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picInstalado.TabIndex = 7;
            this.picInstalado.TabStop = false;
            // 
            // txtLogInstalacao
            // 
            this.txtLogInstalacao.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtLogInstalacao.Location = new System.Drawing.Point(7, 324);
            this.txtLogInstalacao.Name = "txtLogInstalacao";
            this.txtLogInstalacao.ReadOnly = true;
            this.txtLogInstalacao.Size = new System.Drawing.Size(1012, 120);
            this.txtLogInstalacao.TabIndex = 6;
            this.txtLogInstalacao.Text = "";
            // 
            // picLogoLinear
            // 
            this.picLogoLinear.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picLogoLinear.Image = ((System.Drawing.Image)(resources.GetObject("picLogoLinear.Image")));
            this.picLogoLinear.Location = new System.Drawing.Point(352, 86);
            this.picLogoLinear.Name = "picLogoLinear";
            this.picLogoLinear.Size = new System.Drawing.Size(102, 102);
            this.picLogoLinear.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picLogoLinear.TabIndex = 5;
            this.picLogoLinear.TabStop = false;
            // 
            // picNuvem
            // 
            this.picNuvem.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picNuvem.Image = ((System.Drawing.Image)(resources.GetObject("picNuvem.Image")));
            this.picNuvem.Location = new System.Drawing.Point(476, 186);
            this.picNuvem.Name = "picNuvem";
            this.picNuvem.Size = new System.Drawing.Size(166, 101);
            this.picNuvem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picNuvem.TabIndex = 4;
            this.picNuvem.TabStop = false;
            // 
            // picHabilitado
            // 
            this.picHabilitado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picHabilitado.Image = ((System.Drawing.Image)(resources.GetObject("picHabilitado.Image")));
            this.picHabilitado.Location = new System.Drawing.Point(573, 18);
            this.picHabilitado.Name = "picHabilitado";
            this.picHabilitado.Size = new System.Drawing.Size(66, 65);
            this.picHabilitado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picHabilitado.TabIndex = 3;
            this.picHabilitado.TabStop = false;
            // 
            // picSetaBaixo
            // 
            this.picSetaBaixo.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picSetaBaixo.Image = ((System.Drawing.Image)(resources.GetObject("picSetaBaixo.Image")));
            this.picSetaBaixo.Location = new System.Drawing.Point(476, 86);
            this.picSetaBaixo.Name = "picSetaBaixo";
            this.picSetaBaixo.Size = new System.Drawing.Size(107, 82);
            this.picSetaBaixo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picSetaBaixo.TabIndex = 2;
            this.picSetaBaixo.TabStop = false;
            // 
            // picInstalar
            // 
            this.picInstalar.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picInstalar.Image = ((System.Drawing.Image)(resources.GetObject("picInstalar.Image")));
            this.picInstalar.Location = new System.Drawing.Point(34, 86);
            this.picInstalar.Name = "picInstalar";
            this.picInstalar.Size = new System.Drawing.Size(185, 192);
            this.picInstalar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picInstalar.TabIndex = 1;
            this.picInstalar.TabStop = false;
            // 
            // picSetaCima
            // 
            this.picSetaCima.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picSetaCima.Image = ((System.Drawing.Image)(resources.GetObject("picSetaCima.Image")));
            this.picSetaCima.Location = new System.Drawing.Point(352, 194);
            this.picSetaCima.Name = "picSetaCima";
            this.picSetaCima.Size = new System.Drawing.Size(116, 83);
            this.picSetaCima.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picSetaCima.TabIndex = 0;
            this.picSetaCima.TabStop = false;
            // 
            // grupoDadosCadastrais
            // 
            this.grupoDadosCadastrais.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoDadosCadastrais.Controls.Add(this.btnAplicarPermissao);
            this.grupoDadosCadastrais.Controls.Add(this.label18);
            this.grupoDadosCadastrais.Controls.Add(this.cboPermissaoServico);
            this.grupoDadosCadastrais.Controls.Add(this.txtTipoAtivacao);
            this.grupoDadosCadastrais.Controls.Add(this.txtEmpresa);
            this.grupoDadosCadastrais.Controls.Add(this.txtCNPJ);
            this.grupoDadosCadastrais.Controls.Add(this.txtChaveServidor);
            this.grupoDadosCadastrais.Controls.Add(this.label14);
            this.grupoDadosCadastrais.Controls.Add(this.label13);
            this.grupoDadosCadastrais.Controls.Add(this.label12);
            this.grupoDadosCadastrais.Controls.Add(this.label11);
            this.grupoDadosCadastrais.Location = new System.Drawing.Point(7, 6);
            this.grupoDadosCadastrais.Name = "grupoDadosCadastrais";
            this.grupoDadosCadastrais.Size = new System.Drawing.Size(1025, 131);
            this.grupoDadosCadastrais.TabIndex = 0;
            this.grupoDadosCadastrais.TabStop = false;
            this.grupoDadosCadastrais.Text = "Dados Cadastrais";
            // 
            // btnAplicarPermissao
            // 
            this.btnAplicarPermissao.Enabled = false;
            this.btnAplicarPermissao.Font = new System.Drawing.Font("Segoe UI Semibold", 8.25F);
            this.btnAplicarPermissao.Location = new System.Drawing.Point(948, 41);
            this.btnAplicarPermissao.Name = "btnAplicarPermissao";
            this.btnAplicarPermissao.Size = new System.Drawing.Size(71, 21);
            this.btnAplicarPermissao.TabIndex = 10;
            this.btnAplicarPermissao.Text = "&Alterar";
            this.btnAplicarPermissao.UseVisualStyleBackColor = true;
            this.btnAplicarPermissao.Click += new System.EventHandler(this.BtnAplicarPermissao_Click);
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(743, 25);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(117, 13);
            this.label18.TabIndex = 9;
            this.label18.Text = "Permissões do Serviço:";
            // 
            // cboPermissaoServico
            // 
            this.cboPermissaoServico.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.cboPermissaoServico.Enabled = false;
            this.cboPermissaoServico.FormattingEnabled = true;
            this.cboPermissaoServico.Location = new System.Drawing.Point(746, 41);
            this.cboPermissaoServico.Name = "cboPermissaoServico";
            this.cboPermissaoServico.Size = new System.Drawing.Size(195, 21);
            this.cboPermissaoServico.TabIndex = 8;
            // 
            // txtTipoAtivacao
            // 
            this.txtTipoAtivacao.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtTipoAtivacao.Location = new System.Drawing.Point(610, 41);
            this.txtTipoAtivacao.Name = "txtTipoAtivacao";
            this.txtTipoAtivacao.ReadOnly = true;
            this.txtTipoAtivacao.Size = new System.Drawing.Size(129, 20);
            this.txtTipoAtivacao.TabIndex = 7;
            // 
            // txtEmpresa
            // 
            this.txtEmpresa.Location = new System.Drawing.Point(117, 41);
            this.txtEmpresa.Name = "txtEmpresa";
            this.txtEmpresa.ReadOnly = true;
            this.txtEmpresa.Size = new System.Drawing.Size(487, 20);
            this.txtEmpresa.TabIndex = 6;
            // 
            // txtCNPJ
            // 
            this.txtCNPJ.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtCNPJ.Location = new System.Drawing.Point(8, 41);
            this.txtCNPJ.Name = "txtCNPJ";
            this.txtCNPJ.ReadOnly = true;
            this.txtCNPJ.Size = new System.Drawing.Size(108, 20);
            this.txtCNPJ.TabIndex = 5;
            // 
            // txtChaveServidor
            // 
            this.txtChaveServidor.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtChaveServidor.Font = new System.Drawing.Font("Arial", 17.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtChaveServidor.Location = new System.Drawing.Point(9, 89);
            this.txtChaveServidor.Name = "txtChaveServidor";
            this.txtChaveServidor.ReadOnly = true;
            this.txtChaveServidor.Size = new System.Drawing.Size(1010, 33);
            this.txtChaveServidor.TabIndex = 4;
            this.txtChaveServidor.Text = "";
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new System.Drawing.Point(6, 71);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(98, 13);
            this.label14.TabIndex = 3;
            this.label14.Text = "Chave do Servidor:";
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new System.Drawing.Point(607, 25);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(76, 13);
            this.label13.TabIndex = 2;
            this.label13.Text = "Tipo Ativação:";
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(114, 25);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(51, 13);
            this.label12.TabIndex = 1;
            this.label12.Text = "Empresa:";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(6, 25);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(37, 13);
            this.label11.TabIndex = 0;
            this.label11.Text = "CNPJ:";
            // 
            // tabLinearMonitor
            // 
            this.tabLinearMonitor.Controls.Add(this.TabsLinearMonitor);
            this.tabLinearMonitor.Location = new System.Drawing.Point(4, 22);
            this.tabLinearMonitor.Name = "tabLinearMonitor";
            this.tabLinearMonitor.Padding = new System.Windows.Forms.Padding(3);
            this.tabLinearMonitor.Size = new System.Drawing.Size(1039, 592);
            this.tabLinearMonitor.TabIndex = 0;
            this.tabLinearMonitor.Text = "Linear Monitor";
            this.tabLinearMonitor.UseVisualStyleBackColor = true;
            // 
            // TabsLinearMonitor
            // 
            this.TabsLinearMonitor.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.TabsLinearMonitor.Controls.Add(this.tabConfiguracao);
            this.TabsLinearMonitor.Controls.Add(this.tabInformacoes);
            this.TabsLinearMonitor.Controls.Add(this.tabProcessamentos);
            this.TabsLinearMonitor.Location = new System.Drawing.Point(6, 6);
            this.TabsLinearMonitor.Name = "TabsLinearMonitor";
            this.TabsLinearMonitor.SelectedIndex = 0;
            this.TabsLinearMonitor.Size = new System.Drawing.Size(1030, 583);
            this.TabsLinearMonitor.TabIndex = 1;
            this.TabsLinearMonitor.Selected += new System.Windows.Forms.TabControlEventHandler(this.TabsLinearMonitor_Selected);
            this.TabsLinearMonitor.KeyDown += new System.Windows.Forms.KeyEventHandler(this.TabsLinearMonitor_KeyDown);
            // 
            // tabConfiguracao
            // 
            this.tabConfiguracao.Controls.Add(this.btnCopiarMensagem);
            this.tabConfiguracao.Controls.Add(this.lblBusca);
            this.tabConfiguracao.Controls.Add(this.lblAtualizarGrid);
            this.tabConfiguracao.Controls.Add(this.lblExpandirBusca);
            this.tabConfiguracao.Controls.Add(this.grupoFiltro);
            this.tabConfiguracao.Controls.Add(this.grupoAguardeProcessando);
            this.tabConfiguracao.Controls.Add(this.btnExecutarProcessamento);
            this.tabConfiguracao.Controls.Add(this.btnSair);
            this.tabConfiguracao.Controls.Add(this.btnCancelar);
            this.tabConfiguracao.Controls.Add(this.btnGravar);
            this.tabConfiguracao.Controls.Add(this.btnEditar);
            this.tabConfiguracao.Controls.Add(this.grupoConfiguracoes);
            this.tabConfiguracao.Controls.Add(this.grupoRegistros);
            this.tabConfiguracao.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tabConfiguracao.Location = new System.Drawing.Point(4, 22);
            this.tabConfiguracao.Name = "tabConfiguracao";
            this.tabConfiguracao.Padding = new System.Windows.Forms.Padding(3);
            this.tabConfiguracao.Size = new System.Drawing.Size(1022, 557);
            this.tabConfiguracao.TabIndex = 0;
            this.tabConfiguracao.Text = "Configurações";
            this.tabConfiguracao.UseVisualStyleBackColor = true;
            // 
            // btnCopiarMensagem
            // 
            this.btnCopiarMensagem.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCopiarMensagem.Location = new System.Drawing.Point(893, 448);
            this.btnCopiarMensagem.Name = "btnCopiarMensagem";
            this.btnCopiarMensagem.Size = new System.Drawing.Size(107, 42);
            this.btnCopiarMensagem.TabIndex = 29;
            this.btnCopiarMensagem.Text = "Copiar Mensagem";
            this.btnCopiarMensagem.UseVisualStyleBackColor = true;
            this.btnCopiarMensagem.Click += new System.EventHandler(this.btnCopiarMensagem_Click);
            // 
            // lblBusca
            // 
            this.lblBusca.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.lblBusca.AutoSize = true;
            this.lblBusca.ForeColor = System.Drawing.Color.Blue;
            this.lblBusca.Location = new System.Drawing.Point(878, 522);
            this.lblBusca.Name = "lblBusca";
            this.lblBusca.Size = new System.Drawing.Size(117, 16);
            this.lblBusca.TabIndex = 27;
            this.lblBusca.Text = "F3 - Busca Código";
            // 
            // lblAtualizarGrid
            // 
            this.lblAtualizarGrid.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.lblAtualizarGrid.AutoSize = true;
            this.lblAtualizarGrid.ForeColor = System.Drawing.Color.Blue;
            this.lblAtualizarGrid.Location = new System.Drawing.Point(741, 522);
            this.lblAtualizarGrid.Name = "lblAtualizarGrid";
            this.lblAtualizarGrid.Size = new System.Drawing.Size(107, 16);
            this.lblAtualizarGrid.TabIndex = 28;
            this.lblAtualizarGrid.Text = "F5 - Atualiza Grid";
            // 
            // lblExpandirBusca
            // 
            this.lblExpandirBusca.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblExpandirBusca.Font = new System.Drawing.Font("Microsoft Sans Serif", 12.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblExpandirBusca.Location = new System.Drawing.Point(6, 6);
            this.lblExpandirBusca.Name = "lblExpandirBusca";
            this.lblExpandirBusca.Size = new System.Drawing.Size(15, 17);
            this.lblExpandirBusca.TabIndex = 26;
            this.lblExpandirBusca.Text = "+";
            this.lblExpandirBusca.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this.lblExpandirBusca.Click += new System.EventHandler(this.lblExpandirBusca_Click);
            // 
            // grupoFiltro
            // 
            this.grupoFiltro.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoFiltro.Controls.Add(this.label17);
            this.grupoFiltro.Controls.Add(this.label22);
            this.grupoFiltro.Controls.Add(this.btnLimpar);
            this.grupoFiltro.Controls.Add(this.btnFiltrar);
            this.grupoFiltro.Controls.Add(this.txtBusca);
            this.grupoFiltro.Controls.Add(this.label21);
            this.grupoFiltro.Controls.Add(this.label20);
            this.grupoFiltro.Controls.Add(this.cboGrupo);
            this.grupoFiltro.Location = new System.Drawing.Point(13, 6);
            this.grupoFiltro.Name = "grupoFiltro";
            this.grupoFiltro.Size = new System.Drawing.Size(996, 13);
            this.grupoFiltro.TabIndex = 25;
            this.grupoFiltro.TabStop = false;
            this.grupoFiltro.Text = "Filtro";
            // 
            // label17
            // 
            this.label17.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label17.AutoSize = true;
            this.label17.ForeColor = System.Drawing.Color.Blue;
            this.label17.Location = new System.Drawing.Point(545, 12);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(107, 16);
            this.label17.TabIndex = 29;
            this.label17.Text = "F5 - Atualiza Grid";
            // 
            // label22
            // 
            this.label22.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label22.AutoSize = true;
            this.label22.ForeColor = System.Drawing.Color.Blue;
            this.label22.Location = new System.Drawing.Point(662, 12);
            this.label22.Name = "label22";
            this.label22.Size = new System.Drawing.Size(117, 16);
            this.label22.TabIndex = 6;
            this.label22.Text = "F3 - Busca Código";
            // 
            // btnLimpar
            // 
            this.btnLimpar.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnLimpar.Location = new System.Drawing.Point(892, 12);
            this.btnLimpar.Name = "btnLimpar";
            this.btnLimpar.Size = new System.Drawing.Size(92, 41);
            this.btnLimpar.TabIndex = 5;
            this.btnLimpar.Text = "&Limpar";
            this.btnLimpar.UseVisualStyleBackColor = true;
            this.btnLimpar.Click += new System.EventHandler(this.btnLimpar_Click);
            // 
            // btnFiltrar
            // 
            this.btnFiltrar.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFiltrar.BackColor = System.Drawing.Color.Transparent;
            this.btnFiltrar.Location = new System.Drawing.Point(794, 12);
            this.btnFiltrar.Name = "btnFiltrar";
            this.btnFiltrar.Size = new System.Drawing.Size(92, 41);
            this.btnFiltrar.TabIndex = 4;
            this.btnFiltrar.Text = "&Filtrar";
            this.btnFiltrar.UseVisualStyleBackColor = false;
            this.btnFiltrar.Click += new System.EventHandler(this.btnFiltrar_Click);
            // 
            // txtBusca
            // 
            this.txtBusca.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtBusca.Location = new System.Drawing.Point(400, 29);
            this.txtBusca.Name = "txtBusca";
            this.txtBusca.Size = new System.Drawing.Size(380, 22);
            this.txtBusca.TabIndex = 3;
            // 
            // label21
            // 
            this.label21.AutoSize = true;
            this.label21.Location = new System.Drawing.Point(326, 32);
            this.label21.Name = "label21";
            this.label21.Size = new System.Drawing.Size(72, 16);
            this.label21.TabIndex = 2;
            this.label21.Text = "Descrição:";
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(3, 29);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(47, 16);
            this.label20.TabIndex = 1;
            this.label20.Text = "Grupo:";
            // 
            // cboGrupo
            // 
            this.cboGrupo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboGrupo.FormattingEnabled = true;
            this.cboGrupo.Location = new System.Drawing.Point(51, 26);
            this.cboGrupo.Name = "cboGrupo";
            this.cboGrupo.Size = new System.Drawing.Size(269, 24);
            this.cboGrupo.TabIndex = 0;
            // 
            // grupoAguardeProcessando
            // 
            this.grupoAguardeProcessando.Controls.Add(this.pictureBox1);
            this.grupoAguardeProcessando.Location = new System.Drawing.Point(426, 207);
            this.grupoAguardeProcessando.Name = "grupoAguardeProcessando";
            this.grupoAguardeProcessando.Size = new System.Drawing.Size(136, 140);
            this.grupoAguardeProcessando.TabIndex = 24;
            this.grupoAguardeProcessando.TabStop = false;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(2, 6);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(133, 132);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // btnExecutarProcessamento
            // 
            this.btnExecutarProcessamento.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnExecutarProcessamento.Location = new System.Drawing.Point(842, 299);
            this.btnExecutarProcessamento.Name = "btnExecutarProcessamento";
            this.btnExecutarProcessamento.Size = new System.Drawing.Size(156, 43);
            this.btnExecutarProcessamento.TabIndex = 1;
            this.btnExecutarProcessamento.Text = "Executar Processamento";
            this.btnExecutarProcessamento.UseVisualStyleBackColor = true;
            this.btnExecutarProcessamento.Click += new System.EventHandler(this.btnExecutarProcessamento_Click);
            // 
            // btnSair
            // 
            this.btnSair.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnSair.BackColor = System.Drawing.SystemColors.Control;
            this.btnSair.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnSair.Location = new System.Drawing.Point(614, 516);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(92, 26);
            this.btnSair.TabIndex = 22;
            this.btnSair.Text = "Sair";
            this.btnSair.UseVisualStyleBackColor = false;
            this.btnSair.Click += new System.EventHandler(this.btnSair_Click);
            // 
            // btnCancelar
            // 
            this.btnCancelar.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnCancelar.BackColor = System.Drawing.SystemColors.Control;
            this.btnCancelar.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnCancelar.Location = new System.Drawing.Point(516, 516);
            this.btnCancelar.Name = "btnCancelar";
            this.btnCancelar.Size = new System.Drawing.Size(92, 26);
            this.btnCancelar.TabIndex = 21;
            this.btnCancelar.Text = "Cancelar";
            this.btnCancelar.UseVisualStyleBackColor = false;
            this.btnCancelar.Click += new System.EventHandler(this.btnCancelar_Click);
            // 
            // btnGravar
            // 
            this.btnGravar.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnGravar.BackColor = System.Drawing.SystemColors.Control;
            this.btnGravar.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnGravar.Location = new System.Drawing.Point(418, 516);
            this.btnGravar.Name = "btnGravar";
            this.btnGravar.Size = new System.Drawing.Size(92, 26);
            this.btnGravar.TabIndex = 20;
            this.btnGravar.Text = "Gravar";
            this.btnGravar.UseVisualStyleBackColor = false;
            this.btnGravar.Click += new System.EventHandler(this.btnGravar_Click);
            // 
            // btnEditar
            // 
            this.btnEditar.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.btnEditar.BackColor = System.Drawing.SystemColors.Control;
            this.btnEditar.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnEditar.Location = new System.Drawing.Point(320, 516);
            this.btnEditar.Name = "btnEditar";
            this.btnEditar.Size = new System.Drawing.Size(92, 26);
            this.btnEditar.TabIndex = 17;
            this.btnEditar.Text = "Editar";
            this.btnEditar.UseVisualStyleBackColor = false;
            this.btnEditar.Click += new System.EventHandler(this.btnEditar_Click);
            // 
            // grupoConfiguracoes
            // 
            this.grupoConfiguracoes.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoConfiguracoes.BackColor = System.Drawing.Color.Transparent;
            this.grupoConfiguracoes.Controls.Add(this.label10);
            this.grupoConfiguracoes.Controls.Add(this.grupoDados);
            this.grupoConfiguracoes.Controls.Add(this.grupoErros);
            this.grupoConfiguracoes.Location = new System.Drawing.Point(13, 256);
            this.grupoConfiguracoes.Name = "grupoConfiguracoes";
            this.grupoConfiguracoes.Size = new System.Drawing.Size(996, 295);
            this.grupoConfiguracoes.TabIndex = 19;
            this.grupoConfiguracoes.TabStop = false;
            this.grupoConfiguracoes.Text = "Configuracões";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label10.ForeColor = System.Drawing.Color.Red;
            this.label10.Location = new System.Drawing.Point(140, 8);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(589, 13);
            this.label10.TabIndex = 15;
            this.label10.Text = "*Apenas a HORA DA EXECUÇÃO pode ser editada. Os demais campos são somente para vis" +
                "ualização.";
            // 
            // grupoDados
            // 
            this.grupoDados.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoDados.Controls.Add(this.txtIntervalo);
            this.grupoDados.Controls.Add(this.label9);
            this.grupoDados.Controls.Add(this.label6);
            this.grupoDados.Controls.Add(this.label5);
            this.grupoDados.Controls.Add(this.txtHoraProximaExecucao);
            this.grupoDados.Controls.Add(this.txtDataUltimaExecucao);
            this.grupoDados.Controls.Add(this.txtDataProximaExecucao);
            this.grupoDados.Controls.Add(this.label4);
            this.grupoDados.Controls.Add(this.label3);
            this.grupoDados.Controls.Add(this.cboPeriodicidade);
            this.grupoDados.Controls.Add(this.chkHabilitado);
            this.grupoDados.Controls.Add(this.txtDescricao);
            this.grupoDados.Controls.Add(this.txtCodigo);
            this.grupoDados.Controls.Add(this.label2);
            this.grupoDados.Controls.Add(this.label1);
            this.grupoDados.Location = new System.Drawing.Point(6, 24);
            this.grupoDados.Name = "grupoDados";
            this.grupoDados.Size = new System.Drawing.Size(984, 129);
            this.grupoDados.TabIndex = 17;
            this.grupoDados.TabStop = false;
            // 
            // txtIntervalo
            // 
            this.txtIntervalo.BackColor = System.Drawing.Color.White;
            this.txtIntervalo.Enabled = false;
            this.txtIntervalo.Location = new System.Drawing.Point(137, 89);
            this.txtIntervalo.Name = "txtIntervalo";
            this.txtIntervalo.ReadOnly = true;
            this.txtIntervalo.Size = new System.Drawing.Size(121, 22);
            this.txtIntervalo.TabIndex = 5;
            this.txtIntervalo.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtIntervalo_KeyPress);
            // 
            // label9
            // 
            this.label9.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(134, 73);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(132, 16);
            this.label9.TabIndex = 14;
            this.label9.Text = "Intervalo (segundos):";
            // 
            // label6
            // 
            this.label6.AccessibleDescription = "Data da Última Execução";
            this.label6.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(675, 73);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(162, 16);
            this.label6.TabIndex = 12;
            this.label6.Text = "Data da Última Execução:";
            // 
            // label5
            // 
            this.label5.AccessibleDescription = "Hora da Próxima Execução";
            this.label5.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(439, 73);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(174, 16);
            this.label5.TabIndex = 11;
            this.label5.Text = "Hora da Próxima Execução:";
            // 
            // txtHoraProximaExecucao
            // 
            this.txtHoraProximaExecucao.Format = System.Windows.Forms.DateTimePickerFormat.Time;
            this.txtHoraProximaExecucao.Location = new System.Drawing.Point(442, 91);
            this.txtHoraProximaExecucao.Name = "txtHoraProximaExecucao";
            this.txtHoraProximaExecucao.ShowUpDown = true;
            this.txtHoraProximaExecucao.Size = new System.Drawing.Size(81, 22);
            this.txtHoraProximaExecucao.TabIndex = 7;
            // 
            // txtDataUltimaExecucao
            // 
            this.txtDataUltimaExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDataUltimaExecucao.CustomFormat = "dd/MM/yyyy HH:mm:ss";
            this.txtDataUltimaExecucao.Enabled = false;
            this.txtDataUltimaExecucao.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.txtDataUltimaExecucao.Location = new System.Drawing.Point(646, 89);
            this.txtDataUltimaExecucao.Name = "txtDataUltimaExecucao";
            this.txtDataUltimaExecucao.Size = new System.Drawing.Size(220, 22);
            this.txtDataUltimaExecucao.TabIndex = 3;
            // 
            // txtDataProximaExecucao
            // 
            this.txtDataProximaExecucao.CustomFormat = "dd/MM/yyyy hh:mm:ss";
            this.txtDataProximaExecucao.Enabled = false;
            this.txtDataProximaExecucao.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.txtDataProximaExecucao.Location = new System.Drawing.Point(273, 89);
            this.txtDataProximaExecucao.MinDate = new System.DateTime(1800, 1, 1, 0, 0, 0, 0);
            this.txtDataProximaExecucao.Name = "txtDataProximaExecucao";
            this.txtDataProximaExecucao.Size = new System.Drawing.Size(85, 22);
            this.txtDataProximaExecucao.TabIndex = 6;
            // 
            // label4
            // 
            this.label4.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(273, 73);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(154, 16);
            this.label4.TabIndex = 7;
            this.label4.Text = "Data Próxima Execução:";
            // 
            // label3
            // 
            this.label3.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(6, 73);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(92, 16);
            this.label3.TabIndex = 6;
            this.label3.Text = "Periodicidade";
            // 
            // cboPeriodicidade
            // 
            this.cboPeriodicidade.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboPeriodicidade.Enabled = false;
            this.cboPeriodicidade.FormattingEnabled = true;
            this.cboPeriodicidade.Items.AddRange(new object[] {
            "Constante",
            "Diária"});
            this.cboPeriodicidade.Location = new System.Drawing.Point(9, 89);
            this.cboPeriodicidade.Name = "cboPeriodicidade";
            this.cboPeriodicidade.Size = new System.Drawing.Size(120, 24);
            this.cboPeriodicidade.TabIndex = 4;
            // 
            // chkHabilitado
            // 
            this.chkHabilitado.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.chkHabilitado.AutoSize = true;
            this.chkHabilitado.Enabled = false;
            this.chkHabilitado.Location = new System.Drawing.Point(890, 91);
            this.chkHabilitado.Name = "chkHabilitado";
            this.chkHabilitado.Size = new System.Drawing.Size(88, 20);
            this.chkHabilitado.TabIndex = 8;
            this.chkHabilitado.Text = "Habilitado";
            this.chkHabilitado.UseVisualStyleBackColor = true;
            // 
            // txtDescricao
            // 
            this.txtDescricao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDescricao.BackColor = System.Drawing.Color.White;
            this.txtDescricao.Enabled = false;
            this.txtDescricao.Location = new System.Drawing.Point(83, 27);
            this.txtDescricao.Name = "txtDescricao";
            this.txtDescricao.ReadOnly = true;
            this.txtDescricao.Size = new System.Drawing.Size(734, 22);
            this.txtDescricao.TabIndex = 2;
            // 
            // txtCodigo
            // 
            this.txtCodigo.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(192)))), ((int)(((byte)(255)))));
            this.txtCodigo.Enabled = false;
            this.txtCodigo.Location = new System.Drawing.Point(9, 27);
            this.txtCodigo.Name = "txtCodigo";
            this.txtCodigo.Size = new System.Drawing.Size(73, 22);
            this.txtCodigo.TabIndex = 1;
            // 
            // label2
            // 
            this.label2.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(83, 11);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(72, 16);
            this.label2.TabIndex = 1;
            this.label2.Text = "Descrição:";
            // 
            // label1
            // 
            this.label1.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(6, 11);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(54, 16);
            this.label1.TabIndex = 0;
            this.label1.Text = "Código:";
            // 
            // grupoErros
            // 
            this.grupoErros.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoErros.Controls.Add(this.txtDataErro);
            this.grupoErros.Controls.Add(this.label8);
            this.grupoErros.Controls.Add(this.txtMensagemErro);
            this.grupoErros.Controls.Add(this.label7);
            this.grupoErros.Location = new System.Drawing.Point(6, 159);
            this.grupoErros.Name = "grupoErros";
            this.grupoErros.Size = new System.Drawing.Size(984, 92);
            this.grupoErros.TabIndex = 9;
            this.grupoErros.TabStop = false;
            this.grupoErros.Text = "Informações de Erros";
            // 
            // txtDataErro
            // 
            this.txtDataErro.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.txtDataErro.Enabled = false;
            this.txtDataErro.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.txtDataErro.Location = new System.Drawing.Point(27, 43);
            this.txtDataErro.Name = "txtDataErro";
            this.txtDataErro.Size = new System.Drawing.Size(102, 22);
            this.txtDataErro.TabIndex = 0;
            // 
            // label8
            // 
            this.label8.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(24, 27);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(67, 16);
            this.label8.TabIndex = 2;
            this.label8.Text = "Data Erro:";
            // 
            // txtMensagemErro
            // 
            this.txtMensagemErro.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMensagemErro.BackColor = System.Drawing.Color.White;
            this.txtMensagemErro.Location = new System.Drawing.Point(154, 32);
            this.txtMensagemErro.Name = "txtMensagemErro";
            this.txtMensagemErro.ReadOnly = true;
            this.txtMensagemErro.Size = new System.Drawing.Size(712, 46);
            this.txtMensagemErro.TabIndex = 1;
            this.txtMensagemErro.TabStop = false;
            this.txtMensagemErro.Text = "";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(151, 16);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(78, 16);
            this.label7.TabIndex = 0;
            this.label7.Text = "Mensagem:";
            // 
            // grupoRegistros
            // 
            this.grupoRegistros.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoRegistros.Controls.Add(this.gridProcessamentos);
            this.grupoRegistros.Location = new System.Drawing.Point(13, 32);
            this.grupoRegistros.Name = "grupoRegistros";
            this.grupoRegistros.Size = new System.Drawing.Size(996, 222);
            this.grupoRegistros.TabIndex = 18;
            this.grupoRegistros.TabStop = false;
            this.grupoRegistros.Text = "Tarefas";
            // 
            // gridProcessamentos
            // 
            this.gridProcessamentos.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridProcessamentos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridProcessamentos.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colCodigo,
            this.colDescricao,
            this.colDataProximaExecucao});
            this.gridProcessamentos.Location = new System.Drawing.Point(9, 21);
            this.gridProcessamentos.Name = "gridProcessamentos";
            this.gridProcessamentos.Size = new System.Drawing.Size(981, 195);
            this.gridProcessamentos.TabIndex = 0;
            this.gridProcessamentos.SelectionChanged += new System.EventHandler(this.gridProcessamentos_SelectionChanged);
            // 
            // colCodigo
            // 
            this.colCodigo.HeaderText = "Código";
            this.colCodigo.Name = "colCodigo";
            // 
            // colDescricao
            // 
            this.colDescricao.FillWeight = 600F;
            this.colDescricao.HeaderText = "Descrição";
            this.colDescricao.Name = "colDescricao";
            this.colDescricao.Width = 500;
            // 
            // colDataProximaExecucao
            // 
            this.colDataProximaExecucao.HeaderText = "Data Próxima Execução";
            this.colDataProximaExecucao.Name = "colDataProximaExecucao";
            this.colDataProximaExecucao.Width = 166;
            // 
            // tabInformacoes
            // 
            this.tabInformacoes.Controls.Add(this.grupoAcoes);
            this.tabInformacoes.Controls.Add(this.grupoDetalhes);
            this.tabInformacoes.Controls.Add(this.grupoPermissoes);
            this.tabInformacoes.Location = new System.Drawing.Point(4, 22);
            this.tabInformacoes.Name = "tabInformacoes";
            this.tabInformacoes.Size = new System.Drawing.Size(1022, 557);
            this.tabInformacoes.TabIndex = 2;
            this.tabInformacoes.Text = "Informações";
            this.tabInformacoes.UseVisualStyleBackColor = true;
            // 
            // grupoAcoes
            // 
            this.grupoAcoes.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoAcoes.Controls.Add(this.btnDesinstalarServico);
            this.grupoAcoes.Controls.Add(this.btnInstalarServico);
            this.grupoAcoes.Controls.Add(this.btnIniciarServico);
            this.grupoAcoes.Controls.Add(this.btnPararServico);
            this.grupoAcoes.Controls.Add(this.grupoEstadoServico);
            this.grupoAcoes.Location = new System.Drawing.Point(5, 368);
            this.grupoAcoes.Name = "grupoAcoes";
            this.grupoAcoes.Size = new System.Drawing.Size(1011, 175);
            this.grupoAcoes.TabIndex = 1;
            this.grupoAcoes.TabStop = false;
            this.grupoAcoes.Text = "Ações";
            // 
            // btnDesinstalarServico
            // 
            this.btnDesinstalarServico.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnDesinstalarServico.Font = new System.Drawing.Font("Malgun Gothic", 17F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnDesinstalarServico.Location = new System.Drawing.Point(589, 36);
            this.btnDesinstalarServico.Name = "btnDesinstalarServico";
            this.btnDesinstalarServico.Size = new System.Drawing.Size(140, 115);
            this.btnDesinstalarServico.TabIndex = 4;
            this.btnDesinstalarServico.Text = "Desinstalar Serviço";
            this.btnDesinstalarServico.UseVisualStyleBackColor = true;
            this.btnDesinstalarServico.Click += new System.EventHandler(this.btnDesinstalarServico_Click);
            // 
            // btnInstalarServico
            // 
            this.btnInstalarServico.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnInstalarServico.Font = new System.Drawing.Font("Malgun Gothic", 17F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnInstalarServico.Location = new System.Drawing.Point(405, 36);
            this.btnInstalarServico.Name = "btnInstalarServico";
            this.btnInstalarServico.Size = new System.Drawing.Size(140, 115);
            this.btnInstalarServico.TabIndex = 3;
            this.btnInstalarServico.Text = "Instalar Serviço";
            this.btnInstalarServico.UseVisualStyleBackColor = true;
            this.btnInstalarServico.Click += new System.EventHandler(this.btnInstalarServico_Click);
            // 
            // btnIniciarServico
            // 
            this.btnIniciarServico.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnIniciarServico.Font = new System.Drawing.Font("Malgun Gothic", 17F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnIniciarServico.Location = new System.Drawing.Point(219, 36);
            this.btnIniciarServico.Name = "btnIniciarServico";
            this.btnIniciarServico.Size = new System.Drawing.Size(140, 115);
            this.btnIniciarServico.TabIndex = 2;
            this.btnIniciarServico.Text = "Iniciar Serviço";
            this.btnIniciarServico.UseVisualStyleBackColor = true;
            this.btnIniciarServico.Click += new System.EventHandler(this.btnIniciarServico_Click);
            // 
            // btnPararServico
            // 
            this.btnPararServico.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnPararServico.BackColor = System.Drawing.Color.Transparent;
            this.btnPararServico.FlatAppearance.BorderColor = System.Drawing.Color.Yellow;
            this.btnPararServico.Font = new System.Drawing.Font("Malgun Gothic", 17F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnPararServico.Location = new System.Drawing.Point(37, 36);
            this.btnPararServico.Name = "btnPararServico";
            this.btnPararServico.Size = new System.Drawing.Size(140, 115);
            this.btnPararServico.TabIndex = 1;
            this.btnPararServico.Text = "Parar Serviço";
            this.btnPararServico.UseVisualStyleBackColor = false;
            this.btnPararServico.Click += new System.EventHandler(this.btnPararServico_Click);
            // 
            // grupoEstadoServico
            // 
            this.grupoEstadoServico.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.grupoEstadoServico.Controls.Add(this.lblEstadoServico);
            this.grupoEstadoServico.Controls.Add(this.picServicoParado);
            this.grupoEstadoServico.Controls.Add(this.picServicoEmExecucao);
            this.grupoEstadoServico.Location = new System.Drawing.Point(756, 10);
            this.grupoEstadoServico.Name = "grupoEstadoServico";
            this.grupoEstadoServico.Size = new System.Drawing.Size(232, 159);
            this.grupoEstadoServico.TabIndex = 0;
            this.grupoEstadoServico.TabStop = false;
            this.grupoEstadoServico.Text = "Estado Atual";
            // 
            // lblEstadoServico
            // 
            this.lblEstadoServico.Font = new System.Drawing.Font("Malgun Gothic", 16.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblEstadoServico.Location = new System.Drawing.Point(6, 125);
            this.lblEstadoServico.Name = "lblEstadoServico";
            this.lblEstadoServico.Size = new System.Drawing.Size(220, 31);
            this.lblEstadoServico.TabIndex = 23;
            this.lblEstadoServico.Text = "Em Execução";
            this.lblEstadoServico.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // picServicoParado
            // 
            this.picServicoParado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picServicoParado.Image = ((System.Drawing.Image)(resources.GetObject("picServicoParado.Image")));
            this.picServicoParado.Location = new System.Drawing.Point(40, 19);
            this.picServicoParado.Name = "picServicoParado";
            this.picServicoParado.Size = new System.Drawing.Size(153, 103);
            this.picServicoParado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picServicoParado.TabIndex = 22;
            this.picServicoParado.TabStop = false;
            // 
            // picServicoEmExecucao
            // 
            this.picServicoEmExecucao.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picServicoEmExecucao.Image = ((System.Drawing.Image)(resources.GetObject("picServicoEmExecucao.Image")));
            this.picServicoEmExecucao.Location = new System.Drawing.Point(40, 19);
            this.picServicoEmExecucao.Name = "picServicoEmExecucao";
            this.picServicoEmExecucao.Size = new System.Drawing.Size(153, 103);
            this.picServicoEmExecucao.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picServicoEmExecucao.TabIndex = 21;
            this.picServicoEmExecucao.TabStop = false;
            this.picServicoEmExecucao.Visible = false;
            // 
            // grupoDetalhes
            // 
            this.grupoDetalhes.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoDetalhes.Controls.Add(this.gridInformacoes);
            this.grupoDetalhes.Location = new System.Drawing.Point(5, 184);
            this.grupoDetalhes.Name = "grupoDetalhes";
            this.grupoDetalhes.Size = new System.Drawing.Size(1011, 178);
            this.grupoDetalhes.TabIndex = 1;
            this.grupoDetalhes.TabStop = false;
            this.grupoDetalhes.Text = "Detalhes";
            // 
            // gridInformacoes
            // 
            this.gridInformacoes.AllowUserToAddRows = false;
            this.gridInformacoes.AllowUserToDeleteRows = false;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridInformacoes.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.gridInformacoes.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridInformacoes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Malgun Gothic", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.gridInformacoes.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.gridInformacoes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridInformacoes.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Atributos,
            this.Valor});
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Malgun Gothic", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridInformacoes.DefaultCellStyle = dataGridViewCellStyle3;
            this.gridInformacoes.Location = new System.Drawing.Point(10, 19);
            this.gridInformacoes.MultiSelect = false;
            this.gridInformacoes.Name = "gridInformacoes";
            this.gridInformacoes.ReadOnly = true;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.gridInformacoes.RowHeadersDefaultCellStyle = dataGridViewCellStyle4;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridInformacoes.RowsDefaultCellStyle = dataGridViewCellStyle5;
            this.gridInformacoes.RowTemplate.DefaultCellStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridInformacoes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridInformacoes.Size = new System.Drawing.Size(988, 149);
            this.gridInformacoes.TabIndex = 0;
            // 
            // Atributos
            // 
            this.Atributos.HeaderText = "Atributo";
            this.Atributos.Name = "Atributos";
            this.Atributos.ReadOnly = true;
            this.Atributos.Width = 455;
            // 
            // Valor
            // 
            this.Valor.HeaderText = "Valor";
            this.Valor.Name = "Valor";
            this.Valor.ReadOnly = true;
            this.Valor.Width = 455;
            // 
            // grupoPermissoes
            // 
            this.grupoPermissoes.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoPermissoes.Controls.Add(this.picAvisoUsuario);
            this.grupoPermissoes.Controls.Add(this.lblAvisoUsuario);
            this.grupoPermissoes.Controls.Add(this.picUsuarioInvalido);
            this.grupoPermissoes.Controls.Add(this.picUsuarioValido);
            this.grupoPermissoes.Controls.Add(this.txtUsuarioCorrente);
            this.grupoPermissoes.Controls.Add(this.label15);
            this.grupoPermissoes.Controls.Add(this.picUsuario);
            this.grupoPermissoes.Controls.Add(this.groupBox5);
            this.grupoPermissoes.Location = new System.Drawing.Point(5, 3);
            this.grupoPermissoes.Name = "grupoPermissoes";
            this.grupoPermissoes.Size = new System.Drawing.Size(1011, 175);
            this.grupoPermissoes.TabIndex = 0;
            this.grupoPermissoes.TabStop = false;
            this.grupoPermissoes.Text = "Permissões";
            // 
            // picAvisoUsuario
            // 
            this.picAvisoUsuario.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picAvisoUsuario.Image = ((System.Drawing.Image)(resources.GetObject("picAvisoUsuario.Image")));
            this.picAvisoUsuario.Location = new System.Drawing.Point(584, 74);
            this.picAvisoUsuario.Name = "picAvisoUsuario";
            this.picAvisoUsuario.Size = new System.Drawing.Size(88, 64);
            this.picAvisoUsuario.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picAvisoUsuario.TabIndex = 13;
            this.picAvisoUsuario.TabStop = false;
            // 
            // lblAvisoUsuario
            // 
            this.lblAvisoUsuario.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.lblAvisoUsuario.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAvisoUsuario.Location = new System.Drawing.Point(183, 86);
            this.lblAvisoUsuario.Name = "lblAvisoUsuario";
            this.lblAvisoUsuario.Size = new System.Drawing.Size(398, 65);
            this.lblAvisoUsuario.TabIndex = 12;
            this.lblAvisoUsuario.Text = "Altere o usuário para SISTEMA LOCAL ou ADMINISTRADOR DO SISTEMA";
            this.lblAvisoUsuario.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // picUsuarioInvalido
            // 
            this.picUsuarioInvalido.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picUsuarioInvalido.Image = ((System.Drawing.Image)(resources.GetObject("picUsuarioInvalido.Image")));
            this.picUsuarioInvalido.Location = new System.Drawing.Point(414, 18);
            this.picUsuarioInvalido.Name = "picUsuarioInvalido";
            this.picUsuarioInvalido.Size = new System.Drawing.Size(66, 65);
            this.picUsuarioInvalido.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picUsuarioInvalido.TabIndex = 11;
            this.picUsuarioInvalido.TabStop = false;
            this.picUsuarioInvalido.Visible = false;
            // 
            // picUsuarioValido
            // 
            this.picUsuarioValido.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picUsuarioValido.Image = ((System.Drawing.Image)(resources.GetObject("picUsuarioValido.Image")));
            this.picUsuarioValido.Location = new System.Drawing.Point(414, 18);
            this.picUsuarioValido.Name = "picUsuarioValido";
            this.picUsuarioValido.Size = new System.Drawing.Size(66, 65);
            this.picUsuarioValido.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picUsuarioValido.TabIndex = 10;
            this.picUsuarioValido.TabStop = false;
            // 
            // txtUsuarioCorrente
            // 
            this.txtUsuarioCorrente.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.txtUsuarioCorrente.Location = new System.Drawing.Point(183, 34);
            this.txtUsuarioCorrente.Name = "txtUsuarioCorrente";
            this.txtUsuarioCorrente.ReadOnly = true;
            this.txtUsuarioCorrente.Size = new System.Drawing.Size(225, 20);
            this.txtUsuarioCorrente.TabIndex = 3;
            // 
            // label15
            // 
            this.label15.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(180, 18);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(144, 13);
            this.label15.TabIndex = 2;
            this.label15.Text = "Usuário de Login do Serivço:";
            // 
            // picUsuario
            // 
            this.picUsuario.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picUsuario.Image = ((System.Drawing.Image)(resources.GetObject("picUsuario.Image")));
            this.picUsuario.Location = new System.Drawing.Point(22, 19);
            this.picUsuario.Name = "picUsuario";
            this.picUsuario.Size = new System.Drawing.Size(155, 150);
            this.picUsuario.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picUsuario.TabIndex = 1;
            this.picUsuario.TabStop = false;
            // 
            // groupBox5
            // 
            this.groupBox5.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.groupBox5.Controls.Add(this.label19);
            this.groupBox5.Controls.Add(this.lblSenha);
            this.groupBox5.Controls.Add(this.lblUsuario);
            this.groupBox5.Controls.Add(this.btnConfirmarAlteracaoUsuario);
            this.groupBox5.Controls.Add(this.txtSenha);
            this.groupBox5.Controls.Add(this.txtUsuario);
            this.groupBox5.Controls.Add(this.cboTipoUsuario);
            this.groupBox5.Location = new System.Drawing.Point(694, 10);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(294, 159);
            this.groupBox5.TabIndex = 0;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "Trocar Usuário";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(2, 24);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(85, 13);
            this.label19.TabIndex = 6;
            this.label19.Text = "Tipo de Usuário:";
            // 
            // lblSenha
            // 
            this.lblSenha.AutoSize = true;
            this.lblSenha.Location = new System.Drawing.Point(144, 64);
            this.lblSenha.Name = "lblSenha";
            this.lblSenha.Size = new System.Drawing.Size(41, 13);
            this.lblSenha.TabIndex = 5;
            this.lblSenha.Text = "Senha:";
            // 
            // lblUsuario
            // 
            this.lblUsuario.AutoSize = true;
            this.lblUsuario.Location = new System.Drawing.Point(2, 65);
            this.lblUsuario.Name = "lblUsuario";
            this.lblUsuario.Size = new System.Drawing.Size(91, 13);
            this.lblUsuario.TabIndex = 4;
            this.lblUsuario.Text = "Domínio\\Usuário:";
            // 
            // btnConfirmarAlteracaoUsuario
            // 
            this.btnConfirmarAlteracaoUsuario.Enabled = false;
            this.btnConfirmarAlteracaoUsuario.Location = new System.Drawing.Point(5, 107);
            this.btnConfirmarAlteracaoUsuario.Name = "btnConfirmarAlteracaoUsuario";
            this.btnConfirmarAlteracaoUsuario.Size = new System.Drawing.Size(283, 46);
            this.btnConfirmarAlteracaoUsuario.TabIndex = 3;
            this.btnConfirmarAlteracaoUsuario.Text = "Confirma";
            this.btnConfirmarAlteracaoUsuario.UseVisualStyleBackColor = true;
            this.btnConfirmarAlteracaoUsuario.Click += new System.EventHandler(this.btnConfirmarAlteracaoUsuario_Click);
            // 
            // txtSenha
            // 
            this.txtSenha.Location = new System.Drawing.Point(147, 81);
            this.txtSenha.Name = "txtSenha";
            this.txtSenha.PasswordChar = '*';
            this.txtSenha.Size = new System.Drawing.Size(141, 20);
            this.txtSenha.TabIndex = 2;
            // 
            // txtUsuario
            // 
            this.txtUsuario.Location = new System.Drawing.Point(5, 81);
            this.txtUsuario.Name = "txtUsuario";
            this.txtUsuario.Size = new System.Drawing.Size(141, 20);
            this.txtUsuario.TabIndex = 1;
            // 
            // cboTipoUsuario
            // 
            this.cboTipoUsuario.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboTipoUsuario.FormattingEnabled = true;
            this.cboTipoUsuario.Location = new System.Drawing.Point(5, 40);
            this.cboTipoUsuario.Name = "cboTipoUsuario";
            this.cboTipoUsuario.Size = new System.Drawing.Size(283, 21);
            this.cboTipoUsuario.TabIndex = 0;
            this.cboTipoUsuario.SelectedIndexChanged += new System.EventHandler(this.cboTipoUsuario_SelectedIndexChanged);
            // 
            // tabProcessamentos
            // 
            this.tabProcessamentos.Controls.Add(this.grupoProcessos);
            this.tabProcessamentos.Location = new System.Drawing.Point(4, 22);
            this.tabProcessamentos.Name = "tabProcessamentos";
            this.tabProcessamentos.Size = new System.Drawing.Size(1022, 557);
            this.tabProcessamentos.TabIndex = 3;
            this.tabProcessamentos.Text = "Processamentos";
            this.tabProcessamentos.UseVisualStyleBackColor = true;
            // 
            // grupoProcessos
            // 
            this.grupoProcessos.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoProcessos.Controls.Add(this.grupoFiltroProcessos);
            this.grupoProcessos.Controls.Add(this.painelProcessos);
            this.grupoProcessos.Controls.Add(this.groupBox13);
            this.grupoProcessos.Controls.Add(this.groupBox16);
            this.grupoProcessos.Location = new System.Drawing.Point(3, 3);
            this.grupoProcessos.Name = "grupoProcessos";
            this.grupoProcessos.Size = new System.Drawing.Size(1013, 551);
            this.grupoProcessos.TabIndex = 0;
            this.grupoProcessos.TabStop = false;
            this.grupoProcessos.Text = "Processos";
            // 
            // grupoFiltroProcessos
            // 
            this.grupoFiltroProcessos.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoFiltroProcessos.Controls.Add(this.btnLimparProcessos);
            this.grupoFiltroProcessos.Controls.Add(this.btnFiltrarProcessos);
            this.grupoFiltroProcessos.Controls.Add(this.txtDescricaoProcesso);
            this.grupoFiltroProcessos.Controls.Add(this.label25);
            this.grupoFiltroProcessos.Controls.Add(this.label26);
            this.grupoFiltroProcessos.Controls.Add(this.cboGrupoProcessos);
            this.grupoFiltroProcessos.Location = new System.Drawing.Point(3, 11);
            this.grupoFiltroProcessos.Name = "grupoFiltroProcessos";
            this.grupoFiltroProcessos.Size = new System.Drawing.Size(1007, 73);
            this.grupoFiltroProcessos.TabIndex = 27;
            this.grupoFiltroProcessos.TabStop = false;
            this.grupoFiltroProcessos.Text = "Filtro";
            // 
            // btnLimparProcessos
            // 
            this.btnLimparProcessos.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnLimparProcessos.Location = new System.Drawing.Point(903, 12);
            this.btnLimparProcessos.Name = "btnLimparProcessos";
            this.btnLimparProcessos.Size = new System.Drawing.Size(92, 41);
            this.btnLimparProcessos.TabIndex = 5;
            this.btnLimparProcessos.Text = "&Limpar";
            this.btnLimparProcessos.UseVisualStyleBackColor = true;
            this.btnLimparProcessos.Click += new System.EventHandler(this.btnLimpar_Click);
            // 
            // btnFiltrarProcessos
            // 
            this.btnFiltrarProcessos.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFiltrarProcessos.BackColor = System.Drawing.Color.Transparent;
            this.btnFiltrarProcessos.Location = new System.Drawing.Point(805, 12);
            this.btnFiltrarProcessos.Name = "btnFiltrarProcessos";
            this.btnFiltrarProcessos.Size = new System.Drawing.Size(92, 41);
            this.btnFiltrarProcessos.TabIndex = 4;
            this.btnFiltrarProcessos.Text = "Filtrar";
            this.btnFiltrarProcessos.UseVisualStyleBackColor = false;
            this.btnFiltrarProcessos.Click += new System.EventHandler(this.btnFiltrarProcessos_Click);
            // 
            // txtDescricaoProcesso
            // 
            this.txtDescricaoProcesso.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDescricaoProcesso.Location = new System.Drawing.Point(333, 29);
            this.txtDescricaoProcesso.Name = "txtDescricaoProcesso";
            this.txtDescricaoProcesso.Size = new System.Drawing.Size(458, 20);
            this.txtDescricaoProcesso.TabIndex = 3;
            // 
            // label25
            // 
            this.label25.AutoSize = true;
            this.label25.Location = new System.Drawing.Point(258, 29);
            this.label25.Name = "label25";
            this.label25.Size = new System.Drawing.Size(58, 13);
            this.label25.TabIndex = 2;
            this.label25.Text = "Descrição:";
            // 
            // label26
            // 
            this.label26.AutoSize = true;
            this.label26.Location = new System.Drawing.Point(3, 29);
            this.label26.Name = "label26";
            this.label26.Size = new System.Drawing.Size(39, 13);
            this.label26.TabIndex = 1;
            this.label26.Text = "Grupo:";
            // 
            // cboGrupoProcessos
            // 
            this.cboGrupoProcessos.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboGrupoProcessos.FormattingEnabled = true;
            this.cboGrupoProcessos.Location = new System.Drawing.Point(51, 26);
            this.cboGrupoProcessos.Name = "cboGrupoProcessos";
            this.cboGrupoProcessos.Size = new System.Drawing.Size(201, 21);
            this.cboGrupoProcessos.TabIndex = 0;
            // 
            // painelProcessos
            // 
            this.painelProcessos.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.painelProcessos.AutoScroll = true;
            this.painelProcessos.Location = new System.Drawing.Point(0, 90);
            this.painelProcessos.Name = "painelProcessos";
            this.painelProcessos.Size = new System.Drawing.Size(1010, 455);
            this.painelProcessos.TabIndex = 7;
            // 
            // groupBox13
            // 
            this.groupBox13.Location = new System.Drawing.Point(-186, 377);
            this.groupBox13.Name = "groupBox13";
            this.groupBox13.Size = new System.Drawing.Size(171, 173);
            this.groupBox13.TabIndex = 6;
            this.groupBox13.TabStop = false;
            this.groupBox13.Text = "groupBox13";
            // 
            // groupBox16
            // 
            this.groupBox16.Location = new System.Drawing.Point(-374, 377);
            this.groupBox16.Name = "groupBox16";
            this.groupBox16.Size = new System.Drawing.Size(171, 173);
            this.groupBox16.TabIndex = 4;
            this.groupBox16.TabStop = false;
            this.groupBox16.Text = "groupBox16";
            // 
            // TabsGeral
            // 
            this.TabsGeral.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.TabsGeral.Controls.Add(this.tabAtivacao);
            this.TabsGeral.Controls.Add(this.tabLinearMonitor);
            this.TabsGeral.Controls.Add(this.tabWSLinear);
            this.TabsGeral.Location = new System.Drawing.Point(3, 3);
            this.TabsGeral.Name = "TabsGeral";
            this.TabsGeral.SelectedIndex = 0;
            this.TabsGeral.Size = new System.Drawing.Size(1047, 618);
            this.TabsGeral.TabIndex = 1;
            this.TabsGeral.Selected += new System.Windows.Forms.TabControlEventHandler(this.TabsGeral_Selected);
            // 
            // tabWSLinear
            // 
            this.tabWSLinear.Controls.Add(this.TabsWSLinear);
            this.tabWSLinear.Location = new System.Drawing.Point(4, 22);
            this.tabWSLinear.Name = "tabWSLinear";
            this.tabWSLinear.Size = new System.Drawing.Size(1039, 592);
            this.tabWSLinear.TabIndex = 3;
            this.tabWSLinear.Text = "WSLinear";
            this.tabWSLinear.UseVisualStyleBackColor = true;
            // 
            // TabsWSLinear
            // 
            this.TabsWSLinear.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.TabsWSLinear.Controls.Add(this.tabWsConfiguracao);
            this.TabsWSLinear.Controls.Add(this.tabWsLogServidor);
            this.TabsWSLinear.Location = new System.Drawing.Point(5, 3);
            this.TabsWSLinear.Name = "TabsWSLinear";
            this.TabsWSLinear.SelectedIndex = 0;
            this.TabsWSLinear.Size = new System.Drawing.Size(1030, 583);
            this.TabsWSLinear.TabIndex = 0;
            this.TabsWSLinear.Selected += new System.Windows.Forms.TabControlEventHandler(this.TabsWSLinear_Selected);
            // 
            // tabWsConfiguracao
            // 
            this.tabWsConfiguracao.BackColor = System.Drawing.SystemColors.Window;
            this.tabWsConfiguracao.Controls.Add(this.grupoDemaisConfiguracoesWS);
            this.tabWsConfiguracao.Controls.Add(this.grupoAtualizacaoAutomatica);
            this.tabWsConfiguracao.Controls.Add(this.lblInformacaoFirewall);
            this.tabWsConfiguracao.Controls.Add(this.btnInformarLiberacaoFirewall);
            this.tabWsConfiguracao.Controls.Add(this.picFirewall);
            this.tabWsConfiguracao.Controls.Add(this.lblLinearMonitorAtivado);
            this.tabWsConfiguracao.Controls.Add(this.picApiWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.grupoUsuariosWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.grupoEstadoAtualWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.grupoDetalhesWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.lblWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.picLogoWsLinear);
            this.tabWsConfiguracao.Controls.Add(this.grupoWebService);
            this.tabWsConfiguracao.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F);
            this.tabWsConfiguracao.Location = new System.Drawing.Point(4, 22);
            this.tabWsConfiguracao.Name = "tabWsConfiguracao";
            this.tabWsConfiguracao.Padding = new System.Windows.Forms.Padding(3);
            this.tabWsConfiguracao.Size = new System.Drawing.Size(1022, 557);
            this.tabWsConfiguracao.TabIndex = 0;
            this.tabWsConfiguracao.Text = "Configurações";
            // 
            // grupoAtualizacaoAutomatica
            // 
            this.grupoAtualizacaoAutomatica.BackColor = System.Drawing.Color.White;
            this.grupoAtualizacaoAutomatica.Controls.Add(this.lblAtualizacaoAutomatica);
            this.grupoAtualizacaoAutomatica.Controls.Add(this.pictureBox2);
            this.grupoAtualizacaoAutomatica.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.grupoAtualizacaoAutomatica.Location = new System.Drawing.Point(355, 166);
            this.grupoAtualizacaoAutomatica.Margin = new System.Windows.Forms.Padding(5);
            this.grupoAtualizacaoAutomatica.Name = "grupoAtualizacaoAutomatica";
            this.grupoAtualizacaoAutomatica.Size = new System.Drawing.Size(287, 176);
            this.grupoAtualizacaoAutomatica.TabIndex = 37;
            this.grupoAtualizacaoAutomatica.TabStop = false;
            this.grupoAtualizacaoAutomatica.Visible = false;
            // 
            // lblAtualizacaoAutomatica
            // 
            this.lblAtualizacaoAutomatica.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAtualizacaoAutomatica.ForeColor = System.Drawing.Color.Red;
            this.lblAtualizacaoAutomatica.Location = new System.Drawing.Point(4, 11);
            this.lblAtualizacaoAutomatica.Name = "lblAtualizacaoAutomatica";
            this.lblAtualizacaoAutomatica.Size = new System.Drawing.Size(281, 63);
            this.lblAtualizacaoAutomatica.TabIndex = 1;
            this.lblAtualizacaoAutomatica.Text = "Atualização Automática em Execução.";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::LinearMonitorUI.Properties.Resources.engrenagem_gif;
            this.pictureBox2.Location = new System.Drawing.Point(48, 66);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(185, 119);
            this.pictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox2.TabIndex = 0;
            this.pictureBox2.TabStop = false;
            // 
            // lblInformacaoFirewall
            // 
            this.lblInformacaoFirewall.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.lblInformacaoFirewall.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblInformacaoFirewall.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(128)))), ((int)(((byte)(0)))));
            this.lblInformacaoFirewall.Location = new System.Drawing.Point(175, 140);
            this.lblInformacaoFirewall.Name = "lblInformacaoFirewall";
            this.lblInformacaoFirewall.Size = new System.Drawing.Size(186, 56);
            this.lblInformacaoFirewall.TabIndex = 36;
            this.lblInformacaoFirewall.Text = "Não foi possível confirmar se a porta informada está liberada no Firewall";
            this.lblInformacaoFirewall.Visible = false;
            // 
            // btnInformarLiberacaoFirewall
            // 
            this.btnInformarLiberacaoFirewall.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.btnInformarLiberacaoFirewall.Location = new System.Drawing.Point(272, 60);
            this.btnInformarLiberacaoFirewall.Name = "btnInformarLiberacaoFirewall";
            this.btnInformarLiberacaoFirewall.Size = new System.Drawing.Size(87, 63);
            this.btnInformarLiberacaoFirewall.TabIndex = 35;
            this.btnInformarLiberacaoFirewall.Text = "Informar que o Firewall foi liberado manualmente";
            this.btnInformarLiberacaoFirewall.UseVisualStyleBackColor = true;
            this.btnInformarLiberacaoFirewall.Visible = false;
            // 
            // picFirewall
            // 
            this.picFirewall.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picFirewall.Image = global::LinearMonitorUI.Properties.Resources.windows_firewall_png_image_7195;
            this.picFirewall.Location = new System.Drawing.Point(190, 60);
            this.picFirewall.Name = "picFirewall";
            this.picFirewall.Size = new System.Drawing.Size(76, 77);
            this.picFirewall.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picFirewall.TabIndex = 34;
            this.picFirewall.TabStop = false;
            this.picFirewall.Visible = false;
            // 
            // lblLinearMonitorAtivado
            // 
            this.lblLinearMonitorAtivado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.lblLinearMonitorAtivado.AutoSize = true;
            this.lblLinearMonitorAtivado.BackColor = System.Drawing.Color.Transparent;
            this.lblLinearMonitorAtivado.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblLinearMonitorAtivado.Font = new System.Drawing.Font("Microsoft Sans Serif", 11F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblLinearMonitorAtivado.ForeColor = System.Drawing.Color.Red;
            this.lblLinearMonitorAtivado.Location = new System.Drawing.Point(337, 9);
            this.lblLinearMonitorAtivado.Name = "lblLinearMonitorAtivado";
            this.lblLinearMonitorAtivado.Size = new System.Drawing.Size(353, 20);
            this.lblLinearMonitorAtivado.TabIndex = 33;
            this.lblLinearMonitorAtivado.Text = "Inicie o serviço do Linear Monitor para Hablitar a API";
            this.lblLinearMonitorAtivado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // picApiWsLinear
            // 
            this.picApiWsLinear.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picApiWsLinear.Image = global::LinearMonitorUI.Properties.Resources.png_internet_cloud_cloud_icon_image_12858_1280;
            this.picApiWsLinear.Location = new System.Drawing.Point(178, 9);
            this.picApiWsLinear.Name = "picApiWsLinear";
            this.picApiWsLinear.Size = new System.Drawing.Size(65, 48);
            this.picApiWsLinear.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picApiWsLinear.TabIndex = 32;
            this.picApiWsLinear.TabStop = false;
            // 
            // grupoUsuariosWsLinear
            // 
            this.grupoUsuariosWsLinear.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoUsuariosWsLinear.Controls.Add(this.picExcluirUsuario);
            this.grupoUsuariosWsLinear.Controls.Add(this.gridUsuariosWsLinear);
            this.grupoUsuariosWsLinear.Controls.Add(this.picAdicionarUsuario);
            this.grupoUsuariosWsLinear.Location = new System.Drawing.Point(3, 421);
            this.grupoUsuariosWsLinear.Name = "grupoUsuariosWsLinear";
            this.grupoUsuariosWsLinear.Size = new System.Drawing.Size(1017, 140);
            this.grupoUsuariosWsLinear.TabIndex = 28;
            this.grupoUsuariosWsLinear.TabStop = false;
            this.grupoUsuariosWsLinear.Text = "Usuários";
            // 
            // picExcluirUsuario
            // 
            this.picExcluirUsuario.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.picExcluirUsuario.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.picExcluirUsuario.Image = global::LinearMonitorUI.Properties.Resources.remove_male_user;
            this.picExcluirUsuario.Location = new System.Drawing.Point(857, 25);
            this.picExcluirUsuario.Name = "picExcluirUsuario";
            this.picExcluirUsuario.Size = new System.Drawing.Size(95, 95);
            this.picExcluirUsuario.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picExcluirUsuario.TabIndex = 11;
            this.picExcluirUsuario.TabStop = false;
            // 
            // gridUsuariosWsLinear
            // 
            this.gridUsuariosWsLinear.AllowUserToAddRows = false;
            this.gridUsuariosWsLinear.AllowUserToDeleteRows = false;
            dataGridViewCellStyle6.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridUsuariosWsLinear.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle6;
            this.gridUsuariosWsLinear.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.gridUsuariosWsLinear.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle7.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F);
            dataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.gridUsuariosWsLinear.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle7;
            this.gridUsuariosWsLinear.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridUsuariosWsLinear.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.dataGridViewTextBoxColumn3,
            this.dataGridViewTextBoxColumn4});
            this.gridUsuariosWsLinear.Location = new System.Drawing.Point(6, 13);
            this.gridUsuariosWsLinear.MultiSelect = false;
            this.gridUsuariosWsLinear.Name = "gridUsuariosWsLinear";
            this.gridUsuariosWsLinear.ReadOnly = true;
            dataGridViewCellStyle8.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridUsuariosWsLinear.RowsDefaultCellStyle = dataGridViewCellStyle8;
            this.gridUsuariosWsLinear.RowTemplate.DefaultCellStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridUsuariosWsLinear.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridUsuariosWsLinear.Size = new System.Drawing.Size(629, 121);
            this.gridUsuariosWsLinear.TabIndex = 2;
            // 
            // dataGridViewTextBoxColumn3
            // 
            this.dataGridViewTextBoxColumn3.HeaderText = "Login";
            this.dataGridViewTextBoxColumn3.Name = "dataGridViewTextBoxColumn3";
            this.dataGridViewTextBoxColumn3.ReadOnly = true;
            this.dataGridViewTextBoxColumn3.Width = 293;
            // 
            // dataGridViewTextBoxColumn4
            // 
            this.dataGridViewTextBoxColumn4.HeaderText = "Senha";
            this.dataGridViewTextBoxColumn4.Name = "dataGridViewTextBoxColumn4";
            this.dataGridViewTextBoxColumn4.ReadOnly = true;
            this.dataGridViewTextBoxColumn4.Width = 293;
            // 
            // picAdicionarUsuario
            // 
            this.picAdicionarUsuario.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.picAdicionarUsuario.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.picAdicionarUsuario.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.picAdicionarUsuario.Image = global::LinearMonitorUI.Properties.Resources.add_male_user;
            this.picAdicionarUsuario.Location = new System.Drawing.Point(714, 25);
            this.picAdicionarUsuario.Name = "picAdicionarUsuario";
            this.picAdicionarUsuario.Size = new System.Drawing.Size(95, 95);
            this.picAdicionarUsuario.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picAdicionarUsuario.TabIndex = 10;
            this.picAdicionarUsuario.TabStop = false;
            // 
            // grupoEstadoAtualWsLinear
            // 
            this.grupoEstadoAtualWsLinear.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.grupoEstadoAtualWsLinear.Controls.Add(this.picWsLinearEmExecucao);
            this.grupoEstadoAtualWsLinear.Controls.Add(this.lblWsLinearEmExecucao);
            this.grupoEstadoAtualWsLinear.Controls.Add(this.picWsLinearParado);
            this.grupoEstadoAtualWsLinear.Location = new System.Drawing.Point(696, 6);
            this.grupoEstadoAtualWsLinear.Name = "grupoEstadoAtualWsLinear";
            this.grupoEstadoAtualWsLinear.Size = new System.Drawing.Size(319, 123);
            this.grupoEstadoAtualWsLinear.TabIndex = 26;
            this.grupoEstadoAtualWsLinear.TabStop = false;
            this.grupoEstadoAtualWsLinear.Text = "Estado Atual";
            // 
            // picWsLinearEmExecucao
            // 
            this.picWsLinearEmExecucao.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picWsLinearEmExecucao.Image = global::LinearMonitorUI.Properties.Resources.engrenagem_gif;
            this.picWsLinearEmExecucao.Location = new System.Drawing.Point(6, 19);
            this.picWsLinearEmExecucao.Name = "picWsLinearEmExecucao";
            this.picWsLinearEmExecucao.Size = new System.Drawing.Size(146, 95);
            this.picWsLinearEmExecucao.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picWsLinearEmExecucao.TabIndex = 21;
            this.picWsLinearEmExecucao.TabStop = false;
            this.picWsLinearEmExecucao.Visible = false;
            // 
            // lblWsLinearEmExecucao
            // 
            this.lblWsLinearEmExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblWsLinearEmExecucao.Font = new System.Drawing.Font("Malgun Gothic", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWsLinearEmExecucao.Location = new System.Drawing.Point(159, 51);
            this.lblWsLinearEmExecucao.Name = "lblWsLinearEmExecucao";
            this.lblWsLinearEmExecucao.Size = new System.Drawing.Size(158, 31);
            this.lblWsLinearEmExecucao.TabIndex = 23;
            this.lblWsLinearEmExecucao.Text = "Em Execução";
            this.lblWsLinearEmExecucao.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // picWsLinearParado
            // 
            this.picWsLinearParado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picWsLinearParado.Image = global::LinearMonitorUI.Properties.Resources.engrenagem;
            this.picWsLinearParado.Location = new System.Drawing.Point(6, 19);
            this.picWsLinearParado.Name = "picWsLinearParado";
            this.picWsLinearParado.Size = new System.Drawing.Size(146, 95);
            this.picWsLinearParado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picWsLinearParado.TabIndex = 22;
            this.picWsLinearParado.TabStop = false;
            // 
            // grupoDetalhesWsLinear
            // 
            this.grupoDetalhesWsLinear.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoDetalhesWsLinear.Controls.Add(this.gridDetalhesWsLinear);
            this.grupoDetalhesWsLinear.Location = new System.Drawing.Point(3, 235);
            this.grupoDetalhesWsLinear.Name = "grupoDetalhesWsLinear";
            this.grupoDetalhesWsLinear.Size = new System.Drawing.Size(1017, 182);
            this.grupoDetalhesWsLinear.TabIndex = 31;
            this.grupoDetalhesWsLinear.TabStop = false;
            this.grupoDetalhesWsLinear.Text = "Detalhes";
            // 
            // gridDetalhesWsLinear
            // 
            this.gridDetalhesWsLinear.AllowUserToAddRows = false;
            this.gridDetalhesWsLinear.AllowUserToDeleteRows = false;
            dataGridViewCellStyle9.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridDetalhesWsLinear.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle9;
            this.gridDetalhesWsLinear.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridDetalhesWsLinear.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle10.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F);
            dataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.gridDetalhesWsLinear.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle10;
            this.gridDetalhesWsLinear.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridDetalhesWsLinear.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.dataGridViewTextBoxColumn1,
            this.dataGridViewTextBoxColumn2});
            this.gridDetalhesWsLinear.Location = new System.Drawing.Point(8, 19);
            this.gridDetalhesWsLinear.MultiSelect = false;
            this.gridDetalhesWsLinear.Name = "gridDetalhesWsLinear";
            this.gridDetalhesWsLinear.ReadOnly = true;
            dataGridViewCellStyle11.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridDetalhesWsLinear.RowsDefaultCellStyle = dataGridViewCellStyle11;
            this.gridDetalhesWsLinear.RowTemplate.DefaultCellStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gridDetalhesWsLinear.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridDetalhesWsLinear.Size = new System.Drawing.Size(1001, 153);
            this.gridDetalhesWsLinear.TabIndex = 1;
            // 
            // dataGridViewTextBoxColumn1
            // 
            this.dataGridViewTextBoxColumn1.HeaderText = "Atributo";
            this.dataGridViewTextBoxColumn1.Name = "dataGridViewTextBoxColumn1";
            this.dataGridViewTextBoxColumn1.ReadOnly = true;
            this.dataGridViewTextBoxColumn1.Width = 477;
            // 
            // dataGridViewTextBoxColumn2
            // 
            this.dataGridViewTextBoxColumn2.HeaderText = "Valor";
            this.dataGridViewTextBoxColumn2.Name = "dataGridViewTextBoxColumn2";
            this.dataGridViewTextBoxColumn2.ReadOnly = true;
            this.dataGridViewTextBoxColumn2.Width = 477;
            // 
            // lblWsLinear
            // 
            this.lblWsLinear.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.lblWsLinear.AutoSize = true;
            this.lblWsLinear.Font = new System.Drawing.Font("Microsoft Sans Serif", 22F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWsLinear.ForeColor = System.Drawing.Color.Black;
            this.lblWsLinear.Location = new System.Drawing.Point(12, 196);
            this.lblWsLinear.Name = "lblWsLinear";
            this.lblWsLinear.Size = new System.Drawing.Size(288, 36);
            this.lblWsLinear.TabIndex = 30;
            this.lblWsLinear.Text = "WSLinear - Web Api";
            // 
            // picLogoWsLinear
            // 
            this.picLogoWsLinear.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picLogoWsLinear.Image = global::LinearMonitorUI.Properties.Resources.LogoWhite;
            this.picLogoWsLinear.Location = new System.Drawing.Point(18, 44);
            this.picLogoWsLinear.Name = "picLogoWsLinear";
            this.picLogoWsLinear.Size = new System.Drawing.Size(156, 149);
            this.picLogoWsLinear.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picLogoWsLinear.TabIndex = 29;
            this.picLogoWsLinear.TabStop = false;
            // 
            // grupoWebService
            // 
            this.grupoWebService.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.grupoWebService.Controls.Add(this.BtnCopiarUrl);
            this.grupoWebService.Controls.Add(this.lblBaseUrlWSLinear);
            this.grupoWebService.Controls.Add(this.txtBaseUrlWsLinear);
            this.grupoWebService.Controls.Add(this.btnDesativarWsLinear);
            this.grupoWebService.Controls.Add(this.btnAtivarWsLinear);
            this.grupoWebService.Location = new System.Drawing.Point(364, 32);
            this.grupoWebService.Name = "grupoWebService";
            this.grupoWebService.Size = new System.Drawing.Size(301, 188);
            this.grupoWebService.TabIndex = 27;
            this.grupoWebService.TabStop = false;
            this.grupoWebService.Text = "Web Service";
            // 
            // BtnCopiarUrl
            // 
            this.BtnCopiarUrl.AccessibleName = "";
            this.BtnCopiarUrl.Image = ((System.Drawing.Image)(resources.GetObject("BtnCopiarUrl.Image")));
            this.BtnCopiarUrl.Location = new System.Drawing.Point(262, 40);
            this.BtnCopiarUrl.Name = "BtnCopiarUrl";
            this.BtnCopiarUrl.Size = new System.Drawing.Size(32, 31);
            this.BtnCopiarUrl.TabIndex = 5;
            this.BtnCopiarUrl.UseVisualStyleBackColor = true;
            // 
            // lblBaseUrlWSLinear
            // 
            this.lblBaseUrlWSLinear.AutoSize = true;
            this.lblBaseUrlWSLinear.Location = new System.Drawing.Point(3, 25);
            this.lblBaseUrlWSLinear.Name = "lblBaseUrlWSLinear";
            this.lblBaseUrlWSLinear.Size = new System.Drawing.Size(27, 16);
            this.lblBaseUrlWSLinear.TabIndex = 4;
            this.lblBaseUrlWSLinear.Text = "Url:";
            // 
            // txtBaseUrlWsLinear
            // 
            this.txtBaseUrlWsLinear.BackColor = System.Drawing.SystemColors.Window;
            this.txtBaseUrlWsLinear.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtBaseUrlWsLinear.Location = new System.Drawing.Point(6, 42);
            this.txtBaseUrlWsLinear.Name = "txtBaseUrlWsLinear";
            this.txtBaseUrlWsLinear.Size = new System.Drawing.Size(256, 29);
            this.txtBaseUrlWsLinear.TabIndex = 3;
            this.txtBaseUrlWsLinear.Text = "";
            // 
            // btnDesativarWsLinear
            // 
            this.btnDesativarWsLinear.Font = new System.Drawing.Font("Microsoft Sans Serif", 16F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnDesativarWsLinear.Location = new System.Drawing.Point(6, 134);
            this.btnDesativarWsLinear.Name = "btnDesativarWsLinear";
            this.btnDesativarWsLinear.Size = new System.Drawing.Size(289, 47);
            this.btnDesativarWsLinear.TabIndex = 1;
            this.btnDesativarWsLinear.Text = "Desativar";
            this.btnDesativarWsLinear.UseVisualStyleBackColor = true;
            this.btnDesativarWsLinear.Click += new System.EventHandler(this.btnDesativarWsLinear_Click);
            // 
            // btnAtivarWsLinear
            // 
            this.btnAtivarWsLinear.Font = new System.Drawing.Font("Microsoft Sans Serif", 16F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnAtivarWsLinear.Location = new System.Drawing.Point(6, 85);
            this.btnAtivarWsLinear.Name = "btnAtivarWsLinear";
            this.btnAtivarWsLinear.Size = new System.Drawing.Size(289, 47);
            this.btnAtivarWsLinear.TabIndex = 0;
            this.btnAtivarWsLinear.Text = "Ativar";
            this.btnAtivarWsLinear.UseVisualStyleBackColor = true;
            this.btnAtivarWsLinear.Click += new System.EventHandler(this.btnAtivarWsLinear_Click);
            // 
            // tabWsLogServidor
            // 
            this.tabWsLogServidor.BackColor = System.Drawing.SystemColors.Window;
            this.tabWsLogServidor.Controls.Add(this.grupoDetalhesWsLinearLog);
            this.tabWsLogServidor.Controls.Add(this.grupoEstadoAtualWsLinearLog);
            this.tabWsLogServidor.Controls.Add(this.grupoWebServiceLog);
            this.tabWsLogServidor.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F);
            this.tabWsLogServidor.Location = new System.Drawing.Point(4, 22);
            this.tabWsLogServidor.Name = "tabWsLogServidor";
            this.tabWsLogServidor.Padding = new System.Windows.Forms.Padding(3);
            this.tabWsLogServidor.Size = new System.Drawing.Size(1022, 557);
            this.tabWsLogServidor.TabIndex = 1;
            this.tabWsLogServidor.Text = "LogServidor";
            // 
            // grupoDetalhesWsLinearLog
            // 
            this.grupoDetalhesWsLinearLog.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grupoDetalhesWsLinearLog.BackColor = System.Drawing.SystemColors.Window;
            this.grupoDetalhesWsLinearLog.Controls.Add(this.lblAposExecucao);
            this.grupoDetalhesWsLinearLog.Controls.Add(this.lblLogAntesExecucao);
            this.grupoDetalhesWsLinearLog.Controls.Add(this.txtAposExecucao);
            this.grupoDetalhesWsLinearLog.Controls.Add(this.txtAntesExecucao);
            this.grupoDetalhesWsLinearLog.Location = new System.Drawing.Point(3, 141);
            this.grupoDetalhesWsLinearLog.Name = "grupoDetalhesWsLinearLog";
            this.grupoDetalhesWsLinearLog.Size = new System.Drawing.Size(1017, 408);
            this.grupoDetalhesWsLinearLog.TabIndex = 32;
            this.grupoDetalhesWsLinearLog.TabStop = false;
            this.grupoDetalhesWsLinearLog.Text = "Detalhes";
            // 
            // lblAposExecucao
            // 
            this.lblAposExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblAposExecucao.AutoSize = true;
            this.lblAposExecucao.Location = new System.Drawing.Point(516, 18);
            this.lblAposExecucao.Name = "lblAposExecucao";
            this.lblAposExecucao.Size = new System.Drawing.Size(153, 16);
            this.lblAposExecucao.TabIndex = 3;
            this.lblAposExecucao.Text = "Após Execução da Rota";
            // 
            // lblLogAntesExecucao
            // 
            this.lblLogAntesExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblLogAntesExecucao.AutoSize = true;
            this.lblLogAntesExecucao.Location = new System.Drawing.Point(6, 18);
            this.lblLogAntesExecucao.Name = "lblLogAntesExecucao";
            this.lblLogAntesExecucao.Size = new System.Drawing.Size(155, 16);
            this.lblLogAntesExecucao.TabIndex = 2;
            this.lblLogAntesExecucao.Text = "Antes Execução da Rota";
            // 
            // txtAposExecucao
            // 
            this.txtAposExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAposExecucao.Location = new System.Drawing.Point(510, 37);
            this.txtAposExecucao.Name = "txtAposExecucao";
            this.txtAposExecucao.Size = new System.Drawing.Size(498, 363);
            this.txtAposExecucao.TabIndex = 1;
            this.txtAposExecucao.Text = "";
            // 
            // txtAntesExecucao
            // 
            this.txtAntesExecucao.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.txtAntesExecucao.Location = new System.Drawing.Point(6, 37);
            this.txtAntesExecucao.Name = "txtAntesExecucao";
            this.txtAntesExecucao.Size = new System.Drawing.Size(498, 363);
            this.txtAntesExecucao.TabIndex = 0;
            this.txtAntesExecucao.Text = "";
            // 
            // grupoEstadoAtualWsLinearLog
            // 
            this.grupoEstadoAtualWsLinearLog.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.grupoEstadoAtualWsLinearLog.BackColor = System.Drawing.SystemColors.Window;
            this.grupoEstadoAtualWsLinearLog.Controls.Add(this.picWsLinearLogEmExecucao);
            this.grupoEstadoAtualWsLinearLog.Controls.Add(this.lblWsLinearLogEmExecucao);
            this.grupoEstadoAtualWsLinearLog.Controls.Add(this.picWsLinearLogParado);
            this.grupoEstadoAtualWsLinearLog.Location = new System.Drawing.Point(613, 6);
            this.grupoEstadoAtualWsLinearLog.Name = "grupoEstadoAtualWsLinearLog";
            this.grupoEstadoAtualWsLinearLog.Size = new System.Drawing.Size(403, 129);
            this.grupoEstadoAtualWsLinearLog.TabIndex = 29;
            this.grupoEstadoAtualWsLinearLog.TabStop = false;
            this.grupoEstadoAtualWsLinearLog.Text = "Estado Atual";
            // 
            // picWsLinearLogEmExecucao
            // 
            this.picWsLinearLogEmExecucao.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picWsLinearLogEmExecucao.Image = global::LinearMonitorUI.Properties.Resources.engrenagem_gif;
            this.picWsLinearLogEmExecucao.Location = new System.Drawing.Point(6, 19);
            this.picWsLinearLogEmExecucao.Name = "picWsLinearLogEmExecucao";
            this.picWsLinearLogEmExecucao.Size = new System.Drawing.Size(154, 100);
            this.picWsLinearLogEmExecucao.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picWsLinearLogEmExecucao.TabIndex = 21;
            this.picWsLinearLogEmExecucao.TabStop = false;
            this.picWsLinearLogEmExecucao.Visible = false;
            // 
            // lblWsLinearLogEmExecucao
            // 
            this.lblWsLinearLogEmExecucao.Font = new System.Drawing.Font("Malgun Gothic", 16.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWsLinearLogEmExecucao.Location = new System.Drawing.Point(166, 27);
            this.lblWsLinearLogEmExecucao.Name = "lblWsLinearLogEmExecucao";
            this.lblWsLinearLogEmExecucao.Size = new System.Drawing.Size(221, 31);
            this.lblWsLinearLogEmExecucao.TabIndex = 23;
            this.lblWsLinearLogEmExecucao.Text = "Em Execução";
            this.lblWsLinearLogEmExecucao.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // picWsLinearLogParado
            // 
            this.picWsLinearLogParado.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.picWsLinearLogParado.Image = global::LinearMonitorUI.Properties.Resources.engrenagem;
            this.picWsLinearLogParado.Location = new System.Drawing.Point(6, 21);
            this.picWsLinearLogParado.Name = "picWsLinearLogParado";
            this.picWsLinearLogParado.Size = new System.Drawing.Size(154, 99);
            this.picWsLinearLogParado.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picWsLinearLogParado.TabIndex = 22;
            this.picWsLinearLogParado.TabStop = false;
            // 
            // grupoWebServiceLog
            // 
            this.grupoWebServiceLog.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.grupoWebServiceLog.BackColor = System.Drawing.SystemColors.Window;
            this.grupoWebServiceLog.Controls.Add(this.lblWSHabilitado);
            this.grupoWebServiceLog.Controls.Add(this.cboSelecao);
            this.grupoWebServiceLog.Controls.Add(this.lblManterLog);
            this.grupoWebServiceLog.Controls.Add(this.btnDesativarWsLinearLog);
            this.grupoWebServiceLog.Controls.Add(this.btnAtivarWsLinearLog);
            this.grupoWebServiceLog.Location = new System.Drawing.Point(6, 6);
            this.grupoWebServiceLog.Name = "grupoWebServiceLog";
            this.grupoWebServiceLog.Size = new System.Drawing.Size(601, 129);
            this.grupoWebServiceLog.TabIndex = 28;
            this.grupoWebServiceLog.TabStop = false;
            this.grupoWebServiceLog.Text = "Log Servidor";
            // 
            // lblWSHabilitado
            // 
            this.lblWSHabilitado.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblWSHabilitado.AutoSize = true;
            this.lblWSHabilitado.BackColor = System.Drawing.Color.Transparent;
            this.lblWSHabilitado.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblWSHabilitado.Font = new System.Drawing.Font("Microsoft Sans Serif", 11F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWSHabilitado.ForeColor = System.Drawing.Color.Red;
            this.lblWSHabilitado.Location = new System.Drawing.Point(53, 98);
            this.lblWSHabilitado.Name = "lblWSHabilitado";
            this.lblWSHabilitado.Size = new System.Drawing.Size(471, 20);
            this.lblWSHabilitado.TabIndex = 35;
            this.lblWSHabilitado.Text = "Inicie o WSLinear (aba Configurações - WSLinear) para Hablitar o Log";
            this.lblWSHabilitado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // cboSelecao
            // 
            this.cboSelecao.FormattingEnabled = true;
            this.cboSelecao.Location = new System.Drawing.Point(114, 20);
            this.cboSelecao.Name = "cboSelecao";
            this.cboSelecao.Size = new System.Drawing.Size(181, 24);
            this.cboSelecao.TabIndex = 36;
            // 
            // lblManterLog
            // 
            this.lblManterLog.AutoSize = true;
            this.lblManterLog.Location = new System.Drawing.Point(6, 24);
            this.lblManterLog.Name = "lblManterLog";
            this.lblManterLog.Size = new System.Drawing.Size(101, 16);
            this.lblManterLog.TabIndex = 35;
            this.lblManterLog.Text = "Manter Log Por:";
            // 
            // btnDesativarWsLinearLog
            // 
            this.btnDesativarWsLinearLog.Enabled = false;
            this.btnDesativarWsLinearLog.Font = new System.Drawing.Font("Microsoft Sans Serif", 16F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnDesativarWsLinearLog.Location = new System.Drawing.Point(301, 48);
            this.btnDesativarWsLinearLog.Name = "btnDesativarWsLinearLog";
            this.btnDesativarWsLinearLog.Size = new System.Drawing.Size(289, 47);
            this.btnDesativarWsLinearLog.TabIndex = 1;
            this.btnDesativarWsLinearLog.Text = "Desativar";
            this.btnDesativarWsLinearLog.UseVisualStyleBackColor = true;
            this.btnDesativarWsLinearLog.Click += new System.EventHandler(this.btnDesativarWsLinearLog_Click);
            // 
            // btnAtivarWsLinearLog
            // 
            this.btnAtivarWsLinearLog.Font = new System.Drawing.Font("Microsoft Sans Serif", 16F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnAtivarWsLinearLog.Location = new System.Drawing.Point(6, 48);
            this.btnAtivarWsLinearLog.Name = "btnAtivarWsLinearLog";
            this.btnAtivarWsLinearLog.Size = new System.Drawing.Size(289, 47);
            this.btnAtivarWsLinearLog.TabIndex = 0;
            this.btnAtivarWsLinearLog.Text = "Ativar";
            this.btnAtivarWsLinearLog.UseVisualStyleBackColor = true;
            this.btnAtivarWsLinearLog.Click += new System.EventHandler(this.btnAtivarWsLinearLog_Click);
            // 
            // timerAtualizacaoAutomatica
            // 
            this.timerAtualizacaoAutomatica.Enabled = true;
            this.timerAtualizacaoAutomatica.Interval = 500;
            this.timerAtualizacaoAutomatica.Tick += new System.EventHandler(this.timerAtualizacaoAutomatica_Tick);
            // 
            // timerLogServidor
            // 
            this.timerLogServidor.Interval = 1000;
            this.timerLogServidor.Tick += new System.EventHandler(this.timerLogServidor_Tick);
            // 
            // ConfiguradorProcessamentos
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1050, 620);
            this.Controls.Add(this.TabsGeral);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.Name = "ConfiguradorProcessamentos";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Configurador de Processamentos Linear Monitor";
            this.Load += new System.EventHandler(this.ConfiguradorProcessamentos_Load);
            this.Shown += new System.EventHandler(this.ConfiguradorProcessamentos_Shown);
            this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.ConfiguradorProcessamentos_KeyPress);
            this.tabAtivacao.ResumeLayout(false);
            this.grupoProcessoAtivacao.ResumeLayout(false);
            this.grupoProcessoAtivacao.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativadoEngrenagem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivadoEngrenagem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesinstalado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesabilitado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picInstalado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLogoLinear)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNuvem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picHabilitado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picSetaBaixo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picInstalar)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picSetaCima)).EndInit();
            this.grupoDadosCadastrais.ResumeLayout(false);
            this.grupoDadosCadastrais.PerformLayout();
            this.tabLinearMonitor.ResumeLayout(false);
            this.TabsLinearMonitor.ResumeLayout(false);
            this.tabConfiguracao.ResumeLayout(false);
            this.tabConfiguracao.PerformLayout();
            this.grupoFiltro.ResumeLayout(false);
            this.grupoFiltro.PerformLayout();
            this.grupoAguardeProcessando.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.grupoConfiguracoes.ResumeLayout(false);
            this.grupoConfiguracoes.PerformLayout();
            this.grupoDados.ResumeLayout(false);
            this.grupoDados.PerformLayout();
            this.grupoErros.ResumeLayout(false);
            this.grupoErros.PerformLayout();
            this.grupoRegistros.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridProcessamentos)).EndInit();
            this.tabInformacoes.ResumeLayout(false);
            this.grupoAcoes.ResumeLayout(false);
            this.grupoEstadoServico.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picServicoParado)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picServicoEmExecucao)).EndInit();
            this.grupoDetalhes.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridInformacoes)).EndInit();
            this.grupoPermissoes.ResumeLayout(false);
            this.grupoPermissoes.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAvisoUsuario)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuarioInvalido)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuarioValido)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picUsuario)).EndInit();
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.tabProcessamentos.ResumeLayout(false);
            this.grupoProcessos.ResumeLayout(false);
            this.grupoFiltroProcessos.ResumeLayout(false);
            this.grupoFiltroProcessos.PerformLayout();
            this.TabsGeral.ResumeLayout(false);
            this.tabWSLinear.ResumeLayout(false);
            this.TabsWSLinear.ResumeLayout(false);
            this.tabWsConfiguracao.ResumeLayout(false);
            this.tabWsConfiguracao.PerformLayout();
            this.grupoDemaisConfiguracoesWS.ResumeLayout(false);
            this.grupoDemaisConfiguracoesWS.PerformLayout();
            this.grupoAtualizacaoAutomatica.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picFirewall)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picApiWsLinear)).EndInit();
            this.grupoUsuariosWsLinear.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picExcluirUsuario)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridUsuariosWsLinear)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAdicionarUsuario)).EndInit();
            this.grupoEstadoAtualWsLinear.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearEmExecucao)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearParado)).EndInit();
            this.grupoDetalhesWsLinear.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridDetalhesWsLinear)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLogoWsLinear)).EndInit();
            this.grupoWebService.ResumeLayout(false);
            this.grupoWebService.PerformLayout();
            this.tabWsLogServidor.ResumeLayout(false);
            this.grupoDetalhesWsLinearLog.ResumeLayout(false);
            this.grupoDetalhesWsLinearLog.PerformLayout();
            this.grupoEstadoAtualWsLinearLog.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearLogEmExecucao)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picWsLinearLogParado)).EndInit();
            this.grupoWebServiceLog.ResumeLayout(false);
            this.grupoWebServiceLog.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
