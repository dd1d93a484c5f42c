namespace LinearMonitorUI
{
    // The original designer file of this form is not in the repo. This one creates the controls
    // the form's code uses (fields declared in MonitorMonitoramento.cs), places them on the tab
    // pages whose Tag the code switches on, and wires the form's handlers to them.
    partial class MonitorMonitoramento
    {
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tabScanntech = new System.Windows.Forms.TabControl();
            this.tabGeral = new System.Windows.Forms.TabPage();
            this.tabProduto = new System.Windows.Forms.TabPage();
            this.tabVendas = new System.Windows.Forms.TabPage();
            this.tabFechamentosDiarios = new System.Windows.Forms.TabPage();
            this.tabMonitoramento = new System.Windows.Forms.TabPage();
            this.btnFechar = new System.Windows.Forms.Button();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.tmMonitoramento = new System.Windows.Forms.Timer(this.components);
            // Geral
            this.btnProdutos = new System.Windows.Forms.Button();
            this.btnPromocoes = new System.Windows.Forms.Button();
            this.btnVendas = new System.Windows.Forms.Button();
            this.btnFechamentos = new System.Windows.Forms.Button();
            this.lblErroVenda = new System.Windows.Forms.Label();
            this.lblFechamentosPendentesTransmissao = new System.Windows.Forms.Label();
            this.txtDataEnvioVendasDe = new System.Windows.Forms.DateTimePicker();
            this.txtDataEnvioVendasAte = new System.Windows.Forms.DateTimePicker();
            this.btnEnviarVendas = new System.Windows.Forms.Button();
            this.lblInformativoVendas = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            // Produto
            this.tabProdutoOperacao = new System.Windows.Forms.TabControl();
            this.tabProdutoErro = new System.Windows.Forms.TabPage();
            this.tabProdutoEnvio = new System.Windows.Forms.TabPage();
            this.gridProdutoErros = new System.Windows.Forms.DataGridView();
            this.lblQtdeProdutosErros = new System.Windows.Forms.Label();
            this.btnProdutoErroSelecao = new System.Windows.Forms.Button();
            this.btnReenviar = new System.Windows.Forms.Button();
            this.btnExcluirProdutoErro = new System.Windows.Forms.Button();
            this.menuStripProduto = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuProdutoErroMarcarTodos = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuProdutoErroDesmarcarTodos = new System.Windows.Forms.ToolStripMenuItem();
            this.gridProdutosIntegracao = new System.Windows.Forms.DataGridView();
            this.chkEmpresas = new System.Windows.Forms.CheckedListBox();
            this.grbProdutosSelecao = new System.Windows.Forms.GroupBox();
            this.txtCodigoProduto = new System.Windows.Forms.TextBox();
            this.txtCodigoBarrasProduto = new System.Windows.Forms.TextBox();
            this.txtDescricaoProduto = new System.Windows.Forms.TextBox();
            this.btnIncluirProduto = new System.Windows.Forms.Button();
            this.btnLimparGrid = new System.Windows.Forms.Button();
            this.chkProdutos = new System.Windows.Forms.CheckBox();
            this.chkPrecos = new System.Windows.Forms.CheckBox();
            this.chkCodigoBarras = new System.Windows.Forms.CheckBox();
            this.rdbProdutosTodos = new System.Windows.Forms.RadioButton();
            this.rdbProdutosSelecionados = new System.Windows.Forms.RadioButton();
            this.lblProdutoTodosInfo = new System.Windows.Forms.Label();
            this.btnIntegrarProdutosFila = new System.Windows.Forms.Button();
            // Vendas
            this.gridVendaErros = new System.Windows.Forms.DataGridView();
            this.lblQtdeVendasErros = new System.Windows.Forms.Label();
            this.btnVendaErroSelecao = new System.Windows.Forms.Button();
            this.btnVendaErroReenviar = new System.Windows.Forms.Button();
            this.btnVendaErroSelecaoFechamentos = new System.Windows.Forms.Button();
            this.btnVendaErroReenviarFechamento = new System.Windows.Forms.Button();
            this.menuStripVenda = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuVendaErroMarcarTodos = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVendaErroDesmarcarTodos = new System.Windows.Forms.ToolStripMenuItem();
            this.tabVendasErroDetalhe = new System.Windows.Forms.TabControl();
            this.tabVendaErroDescricao = new System.Windows.Forms.TabPage();
            this.tabVendaErroJson = new System.Windows.Forms.TabPage();
            this.txtVendaErroDescricaoServidor = new System.Windows.Forms.TextBox();
            this.txtVendaErroJsonEnvio = new System.Windows.Forms.TextBox();
            // Fechamentos diários
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage5 = new System.Windows.Forms.TabPage();
            this.tabPage6 = new System.Windows.Forms.TabPage();
            this.gridFechamentoDiarioErro = new System.Windows.Forms.DataGridView();
            this.txtDataInicial = new System.Windows.Forms.DateTimePicker();
            this.txtDataFinal = new System.Windows.Forms.DateTimePicker();
            this.txtCaixa = new System.Windows.Forms.TextBox();
            this.chkFiliais = new System.Windows.Forms.CheckedListBox();
            this.txtRetransmitirVendas = new System.Windows.Forms.Button();
            this.tabControl3 = new System.Windows.Forms.TabControl();
            this.tabPage3 = new System.Windows.Forms.TabPage();
            this.tabPage4 = new System.Windows.Forms.TabPage();
            this.tabPage7 = new System.Windows.Forms.TabPage();
            this.tabPage8 = new System.Windows.Forms.TabPage();
            this.gridVendasErroFechamentoDiario = new System.Windows.Forms.DataGridView();
            this.gridVendasPendentesFechamentoDiario = new System.Windows.Forms.DataGridView();
            this.gridTodasVendas = new System.Windows.Forms.DataGridView();
            this.chMarcar = new System.Windows.Forms.CheckBox();
            this.btnTodasVendasReenvio = new System.Windows.Forms.Button();
            this.lblTotalVendas = new System.Windows.Forms.Label();
            this.lblTotalcomDescontos = new System.Windows.Forms.Label();
            this.lblTotalDescontos = new System.Windows.Forms.Label();
            this.gridVendasxPromocoes = new System.Windows.Forms.DataGridView();
            this.cboMesVendaPromocao = new System.Windows.Forms.ComboBox();
            this.cboAnoVendaPromocao = new System.Windows.Forms.ComboBox();
            this.cboFilialVendaPromocao = new System.Windows.Forms.ComboBox();
            this.btnFiltrarVendasPromocoes = new System.Windows.Forms.Button();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripButton1 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton2 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton3 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton4 = new System.Windows.Forms.ToolStripButton();
            this.toolContagem = new System.Windows.Forms.ToolStripLabel();
            this.tabControl2 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.txtVendaErroDescricaoServidorFechamento = new System.Windows.Forms.TextBox();
            this.txtVendaErroJsonEnvioFechamento = new System.Windows.Forms.TextBox();
            this.panel4 = new System.Windows.Forms.Panel();
            this.lblQtdeVendasFechamento = new System.Windows.Forms.Label();
            // Monitoramento
            this.gridMonitoramento = new System.Windows.Forms.DataGridView();
            this.Codigo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Descricao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.DataProximoProcessamento = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.HoraProximaExecucao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Habilitado = new System.Windows.Forms.DataGridViewImageColumn();
            this.Running = new System.Windows.Forms.DataGridViewImageColumn();
            this.PossuiErro = new System.Windows.Forms.DataGridViewImageColumn();
            this.DescricaoErro = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Copiar = new System.Windows.Forms.DataGridViewImageColumn();
            this.pctMonitoramento = new System.Windows.Forms.PictureBox();
            this.lblMonitoramento = new System.Windows.Forms.Label();
            this.picWsLinearEmExecucao = new System.Windows.Forms.PictureBox();
            this.picWsLinearParado = new System.Windows.Forms.PictureBox();
            this.lblWsLinearEmExecucao = new System.Windows.Forms.Label();
            this.btnAtualizarStatusServidorScanntech = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            // tabScanntech: the code switches on each page's Tag
            //
            this.tabScanntech.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabGeral, this.tabProduto, this.tabVendas, this.tabFechamentosDiarios, this.tabMonitoramento });
            this.tabScanntech.Location = new System.Drawing.Point(8, 8);
            this.tabScanntech.Size = new System.Drawing.Size(984, 600);
            this.tabScanntech.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.tabScanntech.Name = "tabScanntech";
            this.tabScanntech.SelectedIndexChanged += new System.EventHandler(this.tabScanntech_SelectedIndexChanged);
            this.tabGeral.Text = "Geral"; this.tabGeral.Tag = "tabGeral"; this.tabGeral.Name = "tabGeral";
            this.tabProduto.Text = "Produtos"; this.tabProduto.Tag = "tabProduto"; this.tabProduto.Name = "tabProduto";
            this.tabVendas.Text = "Vendas com Erro"; this.tabVendas.Tag = "tabVendas"; this.tabVendas.Name = "tabVendas";
            this.tabFechamentosDiarios.Text = "Fechamentos Diários"; this.tabFechamentosDiarios.Tag = "tabFechamentoDiario"; this.tabFechamentosDiarios.Name = "tabFechamentosDiarios";
            this.tabMonitoramento.Text = "Monitoramento"; this.tabMonitoramento.Tag = "tabMonitoramento"; this.tabMonitoramento.Name = "tabMonitoramento";
            //
            // Geral
            //
            this.btnProdutos.SetBounds(16, 16, 420, 32); this.btnProdutos.Name = "btnProdutos";
            this.btnProdutos.Click += new System.EventHandler(this.btnProdutos_Click);
            this.btnPromocoes.SetBounds(16, 56, 420, 32); this.btnPromocoes.Name = "btnPromocoes";
            this.btnPromocoes.Click += new System.EventHandler(this.btnPromocoes_Click);
            this.btnVendas.SetBounds(16, 96, 420, 32); this.btnVendas.Name = "btnVendas";
            this.btnVendas.Click += new System.EventHandler(this.btnVendas_Click);
            this.btnFechamentos.SetBounds(16, 136, 420, 32); this.btnFechamentos.Name = "btnFechamentos";
            this.btnFechamentos.Click += new System.EventHandler(this.btnFechamentos_Click);
            this.lblErroVenda.SetBounds(460, 104, 80, 20); this.lblErroVenda.Name = "lblErroVenda"; this.lblErroVenda.Text = "0";
            this.lblErroVenda.TextChanged += new System.EventHandler(this.ErrolabelTextChanged);
            this.lblFechamentosPendentesTransmissao.SetBounds(460, 144, 80, 20); this.lblFechamentosPendentesTransmissao.Name = "lblFechamentosPendentesTransmissao"; this.lblFechamentosPendentesTransmissao.Text = "0";
            this.lblFechamentosPendentesTransmissao.TextChanged += new System.EventHandler(this.ErrolabelTextChanged);
            this.txtDataEnvioVendasDe.SetBounds(16, 200, 120, 20); this.txtDataEnvioVendasDe.Format = System.Windows.Forms.DateTimePickerFormat.Short; this.txtDataEnvioVendasDe.Name = "txtDataEnvioVendasDe";
            this.txtDataEnvioVendasAte.SetBounds(146, 200, 120, 20); this.txtDataEnvioVendasAte.Format = System.Windows.Forms.DateTimePickerFormat.Short; this.txtDataEnvioVendasAte.Name = "txtDataEnvioVendasAte";
            this.btnEnviarVendas.SetBounds(276, 198, 160, 24); this.btnEnviarVendas.Name = "btnEnviarVendas"; this.btnEnviarVendas.Text = "Reenviar Vendas";
            this.btnEnviarVendas.Click += new System.EventHandler(this.btnEnviarVendas_Click);
            this.lblInformativoVendas.SetBounds(16, 228, 700, 20); this.lblInformativoVendas.Name = "lblInformativoVendas"; this.lblInformativoVendas.Text = "As vendas do período informado serão reenviadas à Scanntech.";
            this.progressBar.SetBounds(16, 252, 420, 16); this.progressBar.Name = "progressBar"; this.progressBar.Visible = false;
            this.tabGeral.Controls.AddRange(new System.Windows.Forms.Control[] { this.btnProdutos, this.btnPromocoes, this.btnVendas, this.btnFechamentos, this.lblErroVenda, this.lblFechamentosPendentesTransmissao, this.txtDataEnvioVendasDe, this.txtDataEnvioVendasAte, this.btnEnviarVendas, this.lblInformativoVendas, this.progressBar });
            //
            // Produtos
            //
            this.tabProdutoOperacao.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabProdutoErro, this.tabProdutoEnvio });
            this.tabProdutoOperacao.Dock = System.Windows.Forms.DockStyle.Fill; this.tabProdutoOperacao.Name = "tabProdutoOperacao";
            this.tabProdutoOperacao.SelectedIndexChanged += new System.EventHandler(this.tabProdutoOperacao_SelectedIndexChanged);
            this.tabProdutoErro.Text = "Produtos com Erro"; this.tabProdutoErro.Tag = "tabProdutoErro"; this.tabProdutoErro.Name = "tabProdutoErro";
            this.tabProdutoEnvio.Text = "Integrar Produtos"; this.tabProdutoEnvio.Tag = "tabProdutoEnvio"; this.tabProdutoEnvio.Name = "tabProdutoEnvio";
            this.gridProdutoErros.SetBounds(8, 8, 950, 440); this.gridProdutoErros.Name = "gridProdutoErros"; this.gridProdutoErros.AllowUserToAddRows = false;
            this.lblQtdeProdutosErros.SetBounds(8, 456, 300, 20); this.lblQtdeProdutosErros.Name = "lblQtdeProdutosErros";
            this.btnProdutoErroSelecao.SetBounds(560, 452, 120, 26); this.btnProdutoErroSelecao.Name = "btnProdutoErroSelecao"; this.btnProdutoErroSelecao.Text = "Seleção";
            this.btnProdutoErroSelecao.Click += new System.EventHandler(this.btnProdutoErroSelecao_Click);
            this.btnReenviar.SetBounds(690, 452, 130, 26); this.btnReenviar.Name = "btnReenviar"; this.btnReenviar.Text = "Reenviar";
            this.btnReenviar.Click += new System.EventHandler(this.btnReenviar_Click);
            this.btnExcluirProdutoErro.SetBounds(828, 452, 130, 26); this.btnExcluirProdutoErro.Name = "btnExcluirProdutoErro"; this.btnExcluirProdutoErro.Text = "Excluir";
            this.btnExcluirProdutoErro.Click += new System.EventHandler(this.btnExcluirProdutoErro_Click);
            this.mnuProdutoErroMarcarTodos.Name = "mnuProdutoErroMarcarTodos"; this.mnuProdutoErroMarcarTodos.Text = "Marcar Todos";
            this.mnuProdutoErroMarcarTodos.Click += new System.EventHandler(this.mnuProdutoErroSelecao_Click);
            this.mnuProdutoErroDesmarcarTodos.Name = "mnuProdutoErroDesmarcarTodos"; this.mnuProdutoErroDesmarcarTodos.Text = "Desmarcar Todos";
            this.mnuProdutoErroDesmarcarTodos.Click += new System.EventHandler(this.mnuProdutoErroSelecao_Click);
            this.menuStripProduto.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuProdutoErroMarcarTodos, this.mnuProdutoErroDesmarcarTodos });
            this.tabProdutoErro.Controls.AddRange(new System.Windows.Forms.Control[] { this.gridProdutoErros, this.lblQtdeProdutosErros, this.btnProdutoErroSelecao, this.btnReenviar, this.btnExcluirProdutoErro });
            this.chkEmpresas.SetBounds(8, 8, 200, 200); this.chkEmpresas.Name = "chkEmpresas"; this.chkEmpresas.CheckOnClick = true;
            this.rdbProdutosTodos.SetBounds(220, 8, 160, 20); this.rdbProdutosTodos.Name = "rdbProdutosTodos"; this.rdbProdutosTodos.Text = "Todos os produtos";
            this.rdbProdutosTodos.CheckedChanged += new System.EventHandler(this.rdbProdutosTodos_CheckedChanged);
            this.rdbProdutosSelecionados.SetBounds(390, 8, 200, 20); this.rdbProdutosSelecionados.Name = "rdbProdutosSelecionados"; this.rdbProdutosSelecionados.Text = "Produtos selecionados"; this.rdbProdutosSelecionados.Checked = true;
            this.rdbProdutosSelecionados.CheckedChanged += new System.EventHandler(this.rdbProdutosSelecionados_CheckedChanged);
            this.lblProdutoTodosInfo.SetBounds(220, 32, 600, 20); this.lblProdutoTodosInfo.Name = "lblProdutoTodosInfo"; this.lblProdutoTodosInfo.Visible = false;
            this.txtCodigoProduto.SetBounds(8, 20, 100, 20); this.txtCodigoProduto.Name = "txtCodigoProduto";
            this.txtCodigoProduto.Leave += new System.EventHandler(this.LocalizarProduto);
            this.txtCodigoBarrasProduto.SetBounds(116, 20, 140, 20); this.txtCodigoBarrasProduto.Name = "txtCodigoBarrasProduto";
            this.txtCodigoBarrasProduto.Leave += new System.EventHandler(this.LocalizarProduto);
            this.txtDescricaoProduto.SetBounds(264, 20, 300, 20); this.txtDescricaoProduto.Name = "txtDescricaoProduto"; this.txtDescricaoProduto.ReadOnly = true;
            this.btnIncluirProduto.SetBounds(572, 18, 90, 24); this.btnIncluirProduto.Name = "btnIncluirProduto"; this.btnIncluirProduto.Text = "Incluir";
            this.btnIncluirProduto.Click += new System.EventHandler(this.btnIncluirProduto_Click);
            this.grbProdutosSelecao.SetBounds(220, 56, 740, 56); this.grbProdutosSelecao.Name = "grbProdutosSelecao"; this.grbProdutosSelecao.Text = "Produto";
            this.grbProdutosSelecao.Controls.AddRange(new System.Windows.Forms.Control[] { this.txtCodigoProduto, this.txtCodigoBarrasProduto, this.txtDescricaoProduto, this.btnIncluirProduto });
            this.chkProdutos.SetBounds(220, 120, 100, 20); this.chkProdutos.Name = "chkProdutos"; this.chkProdutos.Text = "Produtos"; this.chkProdutos.Checked = true;
            this.chkPrecos.SetBounds(330, 120, 100, 20); this.chkPrecos.Name = "chkPrecos"; this.chkPrecos.Text = "Preços"; this.chkPrecos.Checked = true;
            this.chkCodigoBarras.SetBounds(440, 120, 140, 20); this.chkCodigoBarras.Name = "chkCodigoBarras"; this.chkCodigoBarras.Text = "Códigos de Barras"; this.chkCodigoBarras.Checked = true;
            this.gridProdutosIntegracao.SetBounds(220, 148, 740, 300); this.gridProdutosIntegracao.Name = "gridProdutosIntegracao"; this.gridProdutosIntegracao.AllowUserToAddRows = false;
            this.btnLimparGrid.SetBounds(700, 456, 120, 26); this.btnLimparGrid.Name = "btnLimparGrid"; this.btnLimparGrid.Text = "Limpar";
            this.btnLimparGrid.Click += new System.EventHandler(this.btnLimparGrid_Click);
            this.btnIntegrarProdutosFila.SetBounds(828, 456, 130, 26); this.btnIntegrarProdutosFila.Name = "btnIntegrarProdutosFila"; this.btnIntegrarProdutosFila.Text = "Integrar";
            this.btnIntegrarProdutosFila.Click += new System.EventHandler(this.AdicionarProdutosNaFilaIntegracao);
            this.tabProdutoEnvio.Controls.AddRange(new System.Windows.Forms.Control[] { this.chkEmpresas, this.rdbProdutosTodos, this.rdbProdutosSelecionados, this.lblProdutoTodosInfo, this.grbProdutosSelecao, this.chkProdutos, this.chkPrecos, this.chkCodigoBarras, this.gridProdutosIntegracao, this.btnLimparGrid, this.btnIntegrarProdutosFila });
            this.tabProduto.Controls.Add(this.tabProdutoOperacao);
            //
            // Vendas com erro
            //
            this.gridVendaErros.SetBounds(8, 8, 960, 330); this.gridVendaErros.Name = "gridVendaErros"; this.gridVendaErros.AllowUserToAddRows = false;
            this.gridVendaErros.SelectionChanged += new System.EventHandler(this.gridVendaErros_SelectionChanged);
            this.lblQtdeVendasErros.SetBounds(8, 346, 300, 20); this.lblQtdeVendasErros.Name = "lblQtdeVendasErros";
            this.btnVendaErroSelecao.SetBounds(700, 342, 120, 26); this.btnVendaErroSelecao.Name = "btnVendaErroSelecao"; this.btnVendaErroSelecao.Text = "Seleção";
            this.btnVendaErroSelecao.Click += new System.EventHandler(this.btnVendaErroSelecao_Click);
            this.btnVendaErroReenviar.SetBounds(828, 342, 140, 26); this.btnVendaErroReenviar.Name = "btnVendaErroReenviar"; this.btnVendaErroReenviar.Text = "Forçar Reenvio";
            this.btnVendaErroReenviar.Click += new System.EventHandler(this.btnVendaErroReenviar_Click);
            this.mnuVendaErroMarcarTodos.Name = "mnuVendaErroMarcarTodos"; this.mnuVendaErroMarcarTodos.Text = "Marcar Todos";
            this.mnuVendaErroMarcarTodos.Click += new System.EventHandler(this.mnuVendaErroSelecao_Click);
            this.mnuVendaErroDesmarcarTodos.Name = "mnuVendaErroDesmarcarTodos"; this.mnuVendaErroDesmarcarTodos.Text = "Desmarcar Todos";
            this.mnuVendaErroDesmarcarTodos.Click += new System.EventHandler(this.mnuVendaErroSelecao_Click);
            this.menuStripVenda.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuVendaErroMarcarTodos, this.mnuVendaErroDesmarcarTodos });
            this.txtVendaErroDescricaoServidor.Dock = System.Windows.Forms.DockStyle.Fill; this.txtVendaErroDescricaoServidor.Multiline = true; this.txtVendaErroDescricaoServidor.ReadOnly = true; this.txtVendaErroDescricaoServidor.Name = "txtVendaErroDescricaoServidor";
            this.txtVendaErroJsonEnvio.Dock = System.Windows.Forms.DockStyle.Fill; this.txtVendaErroJsonEnvio.Multiline = true; this.txtVendaErroJsonEnvio.ReadOnly = true; this.txtVendaErroJsonEnvio.Name = "txtVendaErroJsonEnvio";
            this.tabVendaErroDescricao.Text = "Descrição do Servidor"; this.tabVendaErroDescricao.Controls.Add(this.txtVendaErroDescricaoServidor);
            this.tabVendaErroJson.Text = "JSON de Envio"; this.tabVendaErroJson.Controls.Add(this.txtVendaErroJsonEnvio);
            this.tabVendasErroDetalhe.SetBounds(8, 374, 960, 190); this.tabVendasErroDetalhe.Name = "tabVendasErroDetalhe";
            this.tabVendasErroDetalhe.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabVendaErroDescricao, this.tabVendaErroJson });
            this.tabVendas.Controls.AddRange(new System.Windows.Forms.Control[] { this.gridVendaErros, this.lblQtdeVendasErros, this.btnVendaErroSelecao, this.btnVendaErroReenviar, this.tabVendasErroDetalhe });
            //
            // Fechamentos diários
            //
            this.gridFechamentoDiarioErro.Dock = System.Windows.Forms.DockStyle.Fill; this.gridFechamentoDiarioErro.Name = "gridFechamentoDiarioErro"; this.gridFechamentoDiarioErro.AllowUserToAddRows = false;
            this.gridFechamentoDiarioErro.SelectionChanged += new System.EventHandler(this.gridFechamentoDiarioErro_SelectionChanged);
            this.tabPage5.Text = "Fechamentos com Erro"; this.tabPage5.Controls.Add(this.gridFechamentoDiarioErro);
            this.txtDataInicial.SetBounds(8, 8, 110, 20); this.txtDataInicial.Format = System.Windows.Forms.DateTimePickerFormat.Short; this.txtDataInicial.Name = "txtDataInicial";
            this.txtDataFinal.SetBounds(126, 8, 110, 20); this.txtDataFinal.Format = System.Windows.Forms.DateTimePickerFormat.Short; this.txtDataFinal.Name = "txtDataFinal";
            this.txtCaixa.SetBounds(244, 8, 50, 20); this.txtCaixa.Name = "txtCaixa";
            this.txtCaixa.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtCaixa_KeyPress);
            this.txtCaixa.Leave += new System.EventHandler(this.txtCaixa_Leave);
            this.chkFiliais.SetBounds(8, 36, 286, 120); this.chkFiliais.Name = "chkFiliais"; this.chkFiliais.CheckOnClick = true;
            this.txtRetransmitirVendas.SetBounds(302, 6, 130, 24); this.txtRetransmitirVendas.Name = "txtRetransmitirVendas"; this.txtRetransmitirVendas.Text = "Retransmitir";
            this.txtRetransmitirVendas.Click += new System.EventHandler(this.txtRetransmitirVendas_Click);
            this.tabPage6.Text = "Retransmitir Fechamentos"; this.tabPage6.Controls.AddRange(new System.Windows.Forms.Control[] { this.txtDataInicial, this.txtDataFinal, this.txtCaixa, this.chkFiliais, this.txtRetransmitirVendas });
            this.tabControl1.SetBounds(8, 8, 960, 200); this.tabControl1.Name = "tabControl1";
            this.tabControl1.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabPage5, this.tabPage6 });
            this.toolStripButton1.Text = "|<"; this.toolStripButton1.Click += new System.EventHandler(this.toolStripButton1_Click);
            this.toolStripButton2.Text = "<"; this.toolStripButton2.Click += new System.EventHandler(this.toolStripButton2_Click);
            this.toolStripButton3.Text = ">"; this.toolStripButton3.Click += new System.EventHandler(this.toolStripButton3_Click);
            this.toolStripButton4.Text = ">|"; this.toolStripButton4.Click += new System.EventHandler(this.toolStripButton4_Click);
            this.toolContagem.Name = "toolContagem";
            this.toolStrip1.Dock = System.Windows.Forms.DockStyle.None; this.toolStrip1.Location = new System.Drawing.Point(8, 212); this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.toolStripButton1, this.toolStripButton2, this.toolStripButton3, this.toolStripButton4, this.toolContagem });
            this.gridVendasErroFechamentoDiario.Dock = System.Windows.Forms.DockStyle.Fill; this.gridVendasErroFechamentoDiario.Name = "gridVendasErroFechamentoDiario"; this.gridVendasErroFechamentoDiario.AllowUserToAddRows = false;
            this.gridVendasErroFechamentoDiario.SelectionChanged += new System.EventHandler(this.gridVendaErros_SelectionChanged);
            this.gridVendasPendentesFechamentoDiario.Dock = System.Windows.Forms.DockStyle.Fill; this.gridVendasPendentesFechamentoDiario.Name = "gridVendasPendentesFechamentoDiario"; this.gridVendasPendentesFechamentoDiario.AllowUserToAddRows = false;
            this.gridVendasPendentesFechamentoDiario.SelectionChanged += new System.EventHandler(this.gridVendasPendentesFechamentoDiario_SelectionChanged);
            this.gridTodasVendas.SetBounds(0, 28, 950, 170); this.gridTodasVendas.Name = "gridTodasVendas"; this.gridTodasVendas.AllowUserToAddRows = false;
            this.gridTodasVendas.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.gridTodasVendas_CellContentClick);
            this.gridTodasVendas.SelectionChanged += new System.EventHandler(this.gridTodasVendas_SelectionChanged);
            this.chMarcar.SetBounds(4, 4, 120, 20); this.chMarcar.Name = "chMarcar"; this.chMarcar.Text = "Marcar todas";
            this.chMarcar.CheckedChanged += new System.EventHandler(this.chMarcar_CheckedChanged);
            this.btnTodasVendasReenvio.SetBounds(130, 2, 130, 24); this.btnTodasVendasReenvio.Name = "btnTodasVendasReenvio"; this.btnTodasVendasReenvio.Text = "Reenviar";
            this.btnTodasVendasReenvio.Click += new System.EventHandler(this.btnTodasVendasReenvio_Click);
            this.lblTotalVendas.SetBounds(280, 6, 200, 20); this.lblTotalVendas.Name = "lblTotalVendas";
            this.lblTotalcomDescontos.SetBounds(490, 6, 220, 20); this.lblTotalcomDescontos.Name = "lblTotalcomDescontos";
            this.lblTotalDescontos.SetBounds(720, 6, 220, 20); this.lblTotalDescontos.Name = "lblTotalDescontos";
            this.cboMesVendaPromocao.SetBounds(4, 4, 60, 20); this.cboMesVendaPromocao.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList; this.cboMesVendaPromocao.Name = "cboMesVendaPromocao";
            this.cboAnoVendaPromocao.SetBounds(70, 4, 80, 20); this.cboAnoVendaPromocao.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList; this.cboAnoVendaPromocao.Name = "cboAnoVendaPromocao";
            this.cboFilialVendaPromocao.SetBounds(156, 4, 80, 20); this.cboFilialVendaPromocao.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList; this.cboFilialVendaPromocao.Name = "cboFilialVendaPromocao";
            this.btnFiltrarVendasPromocoes.SetBounds(244, 2, 100, 24); this.btnFiltrarVendasPromocoes.Name = "btnFiltrarVendasPromocoes"; this.btnFiltrarVendasPromocoes.Text = "Filtrar";
            this.btnFiltrarVendasPromocoes.Click += new System.EventHandler(this.btnFiltrarVendasPromocoes_Click);
            this.gridVendasxPromocoes.SetBounds(0, 28, 950, 170); this.gridVendasxPromocoes.Name = "gridVendasxPromocoes"; this.gridVendasxPromocoes.AllowUserToAddRows = false;
            this.gridVendasxPromocoes.SelectionChanged += new System.EventHandler(this.gridVendasxPromocoes_SelectionChanged);
            this.tabPage3.Text = "Vendas com Erro"; this.tabPage3.Controls.Add(this.gridVendasErroFechamentoDiario);
            this.tabPage4.Text = "Vendas Pendentes"; this.tabPage4.Controls.Add(this.gridVendasPendentesFechamentoDiario);
            this.tabPage7.Text = "Todas Vendas"; this.tabPage7.Controls.AddRange(new System.Windows.Forms.Control[] { this.chMarcar, this.btnTodasVendasReenvio, this.lblTotalVendas, this.lblTotalcomDescontos, this.lblTotalDescontos, this.gridTodasVendas });
            this.tabPage8.Text = "Vendas x Promoções"; this.tabPage8.Controls.AddRange(new System.Windows.Forms.Control[] { this.cboMesVendaPromocao, this.cboAnoVendaPromocao, this.cboFilialVendaPromocao, this.btnFiltrarVendasPromocoes, this.gridVendasxPromocoes });
            this.tabControl3.SetBounds(8, 238, 960, 226); this.tabControl3.Name = "tabControl3";
            this.tabControl3.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabPage3, this.tabPage4, this.tabPage7, this.tabPage8 });
            this.tabControl3.SelectedIndexChanged += new System.EventHandler(this.tabControl3_SelectedIndexChanged);
            this.txtVendaErroDescricaoServidorFechamento.Dock = System.Windows.Forms.DockStyle.Fill; this.txtVendaErroDescricaoServidorFechamento.Multiline = true; this.txtVendaErroDescricaoServidorFechamento.ReadOnly = true; this.txtVendaErroDescricaoServidorFechamento.Name = "txtVendaErroDescricaoServidorFechamento";
            this.txtVendaErroJsonEnvioFechamento.Dock = System.Windows.Forms.DockStyle.Fill; this.txtVendaErroJsonEnvioFechamento.Multiline = true; this.txtVendaErroJsonEnvioFechamento.ReadOnly = true; this.txtVendaErroJsonEnvioFechamento.Name = "txtVendaErroJsonEnvioFechamento";
            this.tabPage1.Text = "Descrição do Servidor"; this.tabPage1.Controls.Add(this.txtVendaErroDescricaoServidorFechamento);
            this.tabPage2.Text = "JSON de Envio"; this.tabPage2.Controls.Add(this.txtVendaErroJsonEnvioFechamento);
            this.tabControl2.SetBounds(8, 468, 760, 100); this.tabControl2.Name = "tabControl2";
            this.tabControl2.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabPage1, this.tabPage2 });
            this.lblQtdeVendasFechamento.SetBounds(4, 4, 180, 20); this.lblQtdeVendasFechamento.Name = "lblQtdeVendasFechamento";
            this.btnVendaErroSelecaoFechamentos.SetBounds(4, 30, 184, 26); this.btnVendaErroSelecaoFechamentos.Name = "btnVendaErroSelecaoFechamentos"; this.btnVendaErroSelecaoFechamentos.Text = "Seleção";
            this.btnVendaErroSelecaoFechamentos.Click += new System.EventHandler(this.btnVendaErroSelecao_Click);
            this.btnVendaErroReenviarFechamento.SetBounds(4, 62, 184, 26); this.btnVendaErroReenviarFechamento.Name = "btnVendaErroReenviarFechamento"; this.btnVendaErroReenviarFechamento.Text = "Forçar Reenvio";
            this.btnVendaErroReenviarFechamento.Click += new System.EventHandler(this.btnVendaErroReenviar_Click);
            this.panel4.SetBounds(776, 468, 192, 100); this.panel4.Name = "panel4"; this.panel4.Controls.AddRange(new System.Windows.Forms.Control[] { this.lblQtdeVendasFechamento, this.btnVendaErroSelecaoFechamentos, this.btnVendaErroReenviarFechamento });
            this.tabFechamentosDiarios.Controls.AddRange(new System.Windows.Forms.Control[] { this.tabControl1, this.toolStrip1, this.tabControl3, this.tabControl2, this.panel4 });
            //
            // Monitoramento: column 7 holds the error text and column 8 copies it
            //
            this.Codigo.HeaderText = "Código"; this.Codigo.Name = "Codigo"; this.Codigo.Width = 60;
            this.Descricao.HeaderText = "Descrição"; this.Descricao.Name = "Descricao"; this.Descricao.Width = 260;
            this.DataProximoProcessamento.HeaderText = "Data"; this.DataProximoProcessamento.Name = "DataProximoProcessamento"; this.DataProximoProcessamento.Width = 80;
            this.HoraProximaExecucao.HeaderText = "Hora"; this.HoraProximaExecucao.Name = "HoraProximaExecucao"; this.HoraProximaExecucao.Width = 70;
            this.Habilitado.HeaderText = "Habilitado"; this.Habilitado.Name = "Habilitado"; this.Habilitado.Width = 70;
            this.Running.HeaderText = "Em Execução"; this.Running.Name = "Running"; this.Running.Width = 80;
            this.PossuiErro.HeaderText = "Erro"; this.PossuiErro.Name = "PossuiErro"; this.PossuiErro.Width = 50;
            this.DescricaoErro.HeaderText = "Descrição do Erro"; this.DescricaoErro.Name = "DescricaoErro"; this.DescricaoErro.Width = 220;
            this.Copiar.HeaderText = "Copiar"; this.Copiar.Name = "Copiar"; this.Copiar.Width = 50; this.Copiar.Image = LinearMonitorUI.Properties.Resources.copiar2;
            this.gridMonitoramento.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] { this.Codigo, this.Descricao, this.DataProximoProcessamento, this.HoraProximaExecucao, this.Habilitado, this.Running, this.PossuiErro, this.DescricaoErro, this.Copiar });
            this.gridMonitoramento.SetBounds(8, 48, 960, 460); this.gridMonitoramento.Name = "gridMonitoramento"; this.gridMonitoramento.AllowUserToAddRows = false; this.gridMonitoramento.ReadOnly = true;
            this.gridMonitoramento.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.gridMonitoramento_CellContentClick);
            this.picWsLinearEmExecucao.SetBounds(8, 12, 24, 24); this.picWsLinearEmExecucao.Name = "picWsLinearEmExecucao"; this.picWsLinearEmExecucao.Image = LinearMonitorUI.Properties.Resources.Green_Button_WSLineararqs;
            this.picWsLinearParado.SetBounds(8, 12, 24, 24); this.picWsLinearParado.Name = "picWsLinearParado"; this.picWsLinearParado.Image = LinearMonitorUI.Properties.Resources.Red_Button_WSLineararqs;
            this.lblWsLinearEmExecucao.SetBounds(40, 16, 200, 20); this.lblWsLinearEmExecucao.Name = "lblWsLinearEmExecucao";
            this.btnAtualizarStatusServidorScanntech.SetBounds(250, 12, 160, 26); this.btnAtualizarStatusServidorScanntech.Name = "btnAtualizarStatusServidorScanntech"; this.btnAtualizarStatusServidorScanntech.Text = "Atualizar";
            this.btnAtualizarStatusServidorScanntech.Click += new System.EventHandler(this.btnAtualizarStatusServidorScanntech_Click);
            this.pctMonitoramento.SetBounds(8, 516, 32, 32); this.pctMonitoramento.Name = "pctMonitoramento"; this.pctMonitoramento.Visible = false;
            this.lblMonitoramento.SetBounds(48, 522, 900, 20); this.lblMonitoramento.Name = "lblMonitoramento"; this.lblMonitoramento.Visible = false;
            this.tabMonitoramento.Controls.AddRange(new System.Windows.Forms.Control[] { this.picWsLinearEmExecucao, this.picWsLinearParado, this.lblWsLinearEmExecucao, this.btnAtualizarStatusServidorScanntech, this.gridMonitoramento, this.pctMonitoramento, this.lblMonitoramento });
            this.tmMonitoramento.Interval = 10000;
            this.tmMonitoramento.Tick += new System.EventHandler(this.tmMonitoramento_Tick);
            //
            // btnFechar
            //
            this.btnFechar.SetBounds(892, 614, 100, 28); this.btnFechar.Name = "btnFechar"; this.btnFechar.Text = "Fechar";
            this.btnFechar.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.btnFechar.Click += new System.EventHandler(this.btnFechar_Click);
            //
            // MonitorMonitoramento
            //
            this.ClientSize = new System.Drawing.Size(1000, 650);
            this.Controls.Add(this.tabScanntech);
            this.Controls.Add(this.btnFechar);
            this.KeyPreview = true;
            this.Name = "MonitorMonitoramento";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Monitoramento da Integração Scanntech";
            this.Load += new System.EventHandler(this.MonitorMonitoramento_Load);
            this.Shown += new System.EventHandler(this.MonitorMonitoramento_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.MonitorMonitoramento_KeyDown);
            this.ResumeLayout(false);
        }
    }
}
