namespace CydeRo {
    partial class FrmPainel {

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmPainel));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.ptbLinearTransportador = new System.Windows.Forms.PictureBox();
            this.pctWarningGeneric = new System.Windows.Forms.PictureBox();
            this.pctAlertaCont = new System.Windows.Forms.PictureBox();
            this.grpNavigator = new System.Windows.Forms.GroupBox();
            this.lblPages = new System.Windows.Forms.Label();
            this.btnLast = new System.Windows.Forms.Button();
            this.btnFirst = new System.Windows.Forms.Button();
            this.btnVoltar = new System.Windows.Forms.Button();
            this.btnProximo = new System.Windows.Forms.Button();
            this.chkSelAll = new System.Windows.Forms.CheckBox();
            this.DtgMonitor = new System.Windows.Forms.DataGridView();
            this.selecionados = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.imgGED = new System.Windows.Forms.DataGridViewImageColumn();
            this.check_rx = new System.Windows.Forms.DataGridViewImageColumn();
            this.data = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.hora = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Recebido = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Statusreg = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.StatusCFe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Caixa = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.RV = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.NumNFCe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.modelo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Serie = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Filial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.cpfcnpj = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.vlrNFCe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tipo_arq = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.chavefe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.cstat = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.protocolo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.xMotivo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.status_arq = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.qtdrej = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.protocoloaut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.id = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nfeDevol = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ctxMenuDtg = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuStatusSefaz = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuCancelNFCe = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuRecriarXML = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuPendentes = new System.Windows.Forms.ToolStripMenuItem();
            this.inutilizarNumeraçãoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.visualizarXMLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.processarCont = new System.Windows.Forms.ToolStripMenuItem();
            this.validarNFCeEmRejeiçãoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.reprocessarRVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.recriarRVPDVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.recriarXMLPDVToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.lblRegistros = new System.Windows.Forms.Label();
            this.pctAlerta = new System.Windows.Forms.PictureBox();
            this.tsMenu = new System.Windows.Forms.ToolStrip();
            this.toolStripDropDownButton1 = new System.Windows.Forms.ToolStripDropDownButton();
            this.consultarStatusNFCeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.cancelarToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.recriarXMLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ResolverPendnete = new System.Windows.Forms.ToolStripMenuItem();
            this.reprocessamentoXMLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.processarContingênciasNFCeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.reprocessarRVToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.recriarRVPDVToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.recriarXMLPDVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tTimer = new System.Windows.Forms.Timer(this.components);
            this.grpFiltros = new System.Windows.Forms.GroupBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.chkFilialList = new System.Windows.Forms.CheckedListBox();
            this.chkFilial = new System.Windows.Forms.CheckBox();
            this.btnStatusSefazMonitoramento = new System.Windows.Forms.Button();
            this.chkLogCFe = new System.Windows.Forms.CheckedListBox();
            this.chkPendGED = new System.Windows.Forms.CheckBox();
            this.btnLimpar = new System.Windows.Forms.Button();
            this.cboData = new System.Windows.Forms.DateTimePicker();
            this.btnPesquisar = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.txtNFCeF = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.chkAllSt = new System.Windows.Forms.CheckBox();
            this.cboFilial = new System.Windows.Forms.ComboBox();
            this.chkAllTp = new System.Windows.Forms.CheckBox();
            this.label3 = new System.Windows.Forms.Label();
            this.chkStatusArq = new System.Windows.Forms.CheckedListBox();
            this.cboCaixa = new System.Windows.Forms.ComboBox();
            this.chkTipoArq = new System.Windows.Forms.CheckedListBox();
            this.label4 = new System.Windows.Forms.Label();
            this.chkStatusCFe = new System.Windows.Forms.CheckBox();
            this.label5 = new System.Windows.Forms.Label();
            this.txtcStat = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.label17 = new System.Windows.Forms.Label();
            this.txtRV = new System.Windows.Forms.TextBox();
            this.txtCPFCNPJ = new System.Windows.Forms.TextBox();
            this.txtNFCe = new System.Windows.Forms.TextBox();
            this.label16 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.txtChave = new System.Windows.Forms.TextBox();
            this.chkPeriodo = new System.Windows.Forms.CheckBox();
            this.chkRolagem = new System.Windows.Forms.CheckBox();
            this.label10 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.cboDataFim = new System.Windows.Forms.DateTimePicker();
            this.txtRegistros = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.chkAtuAuto = new System.Windows.Forms.CheckBox();
            this.label19 = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.tbPages = new System.Windows.Forms.TabControl();
            this.tabDadosNFCe = new System.Windows.Forms.TabPage();
            this.tabGerente = new System.Windows.Forms.TabControl();
            this.tabNFCe = new System.Windows.Forms.TabPage();
            this.tbInutilizacao = new System.Windows.Forms.TabPage();
            this.gbExpXMLInutilizacao = new System.Windows.Forms.GroupBox();
            this.lblProgressExpInut = new System.Windows.Forms.Label();
            this.pgbExpInut = new System.Windows.Forms.ProgressBar();
            this.chkMesSalto = new System.Windows.Forms.CheckBox();
            this.txtExportInutNumFIn = new System.Windows.Forms.TextBox();
            this.txtExportInutNumIni = new System.Windows.Forms.TextBox();
            this.txtExportInutSerie = new System.Windows.Forms.TextBox();
            this.label79 = new System.Windows.Forms.Label();
            this.label81 = new System.Windows.Forms.Label();
            this.label82 = new System.Windows.Forms.Label();
            this.lblRegistrosExpInut = new System.Windows.Forms.Label();
            this.dtExportInutDataFim = new System.Windows.Forms.DateTimePicker();
            this.btnExportInutPesquisar = new System.Windows.Forms.Button();
            this.cboExportInutFilial = new System.Windows.Forms.ComboBox();
            this.chkTodosExpInut = new System.Windows.Forms.CheckBox();
            this.dtExportInutDataInicial = new System.Windows.Forms.DateTimePicker();
            this.btnExportInut = new System.Windows.Forms.Button();
            this.lblDataInicioExpInut = new System.Windows.Forms.Label();
            this.label76 = new System.Windows.Forms.Label();
            this.dgExportInut = new System.Windows.Forms.DataGridView();
            this.ExpSelecaoInut = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.ExpDataInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpFilialInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpSerieInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpCaixaInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNRVInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpStatusInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNFCeInicialInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNFCeFinalInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpModeloInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpProtocoloInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpChaveInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpExportado = new System.Windows.Forms.DataGridViewImageColumn();
            this.ExpTipoInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpTipoDadosInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpTipoArqInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpCstatInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpIdInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpProtocoloAutInut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpStatusGEDInut = new System.Windows.Forms.DataGridViewImageColumn();
            this.lblDataFimExpInut = new System.Windows.Forms.Label();
            this.grpSaltos = new System.Windows.Forms.GroupBox();
            this.lblSaltosTotal = new System.Windows.Forms.Label();
            this.label46 = new System.Windows.Forms.Label();
            this.chkSelTodos = new System.Windows.Forms.CheckBox();
            this.btnRecriarSelecionados = new System.Windows.Forms.Button();
            this.btnInutTodos = new System.Windows.Forms.Button();
            this.label26 = new System.Windows.Forms.Label();
            this.cboFilialLacunas = new System.Windows.Forms.ComboBox();
            this.button9 = new System.Windows.Forms.Button();
            this.dtgSaltos = new System.Windows.Forms.DataGridView();
            this.chkSel = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.filiallacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.caixalacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.serielacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.iniciolacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.finallacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.btnInutFaixa = new System.Windows.Forms.DataGridViewButtonColumn();
            this.nprot = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dtMes = new System.Windows.Forms.DateTimePicker();
            this.tbExportacao = new System.Windows.Forms.TabPage();
            this.gpExportacaoXML = new System.Windows.Forms.GroupBox();
            this.gbFiltroExportacaoXML = new System.Windows.Forms.GroupBox();
            this.chkFiltrosExtrasExp = new System.Windows.Forms.CheckBox();
            this.gbFiltrosExtrasExp = new System.Windows.Forms.GroupBox();
            this.txtNumFinExp = new System.Windows.Forms.TextBox();
            this.label85 = new System.Windows.Forms.Label();
            this.txtNumIniExp = new System.Windows.Forms.TextBox();
            this.label84 = new System.Windows.Forms.Label();
            this.txtSerieExp = new System.Windows.Forms.TextBox();
            this.label83 = new System.Windows.Forms.Label();
            this.dtFinalExp = new System.Windows.Forms.DateTimePicker();
            this.btnExportarXML2 = new System.Windows.Forms.Button();
            this.panelExportXML = new System.Windows.Forms.Panel();
            this.btnExecutarExp = new System.Windows.Forms.Button();
            this.chkTodosExp = new System.Windows.Forms.CheckBox();
            this.dtgExportacaoXML = new System.Windows.Forms.DataGridView();
            this.ExpSelecao = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.ExpData = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpFilial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpSerie = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpCaixa = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNRV = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNFCeInicial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpNFCeFinal = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpModelo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpProtocolo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpChave = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpTipo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpTipoDados = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpTipoArq = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpCstat = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpId = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ExpProtocoloAut = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lblRegistrosExp = new System.Windows.Forms.Label();
            this.grbNavegacaoExp = new System.Windows.Forms.GroupBox();
            this.lblPagesExp = new System.Windows.Forms.Label();
            this.btnUltimoExp = new System.Windows.Forms.Button();
            this.btnPrimeiroExp = new System.Windows.Forms.Button();
            this.btnAnteriorExp = new System.Windows.Forms.Button();
            this.btnProximoExp = new System.Windows.Forms.Button();
            this.btnPesquisarExp = new System.Windows.Forms.Button();
            this.cboFilialExp = new System.Windows.Forms.ComboBox();
            this.dtInicialExp = new System.Windows.Forms.DateTimePicker();
            this.label71 = new System.Windows.Forms.Label();
            this.label72 = new System.Windows.Forms.Label();
            this.label75 = new System.Windows.Forms.Label();
            this.tabCaixas = new System.Windows.Forms.TabPage();
            this.label64 = new System.Windows.Forms.Label();
            this.cboFilialCaixaAtivos = new System.Windows.Forms.ComboBox();
            this.LstCaixas = new System.Windows.Forms.ListView();
            this.imgList = new System.Windows.Forms.ImageList(this.components);
            this.tbGraphs = new System.Windows.Forms.TabPage();
            this.PanelAnalitico = new System.Windows.Forms.Panel();
            this.tabPainelAnalitico = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.grafWSStatus = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.grafWSTipos = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.grafWSRejeicao = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.grafWSFaixaHora = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.grafVendasFilial = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.groupBox11 = new System.Windows.Forms.GroupBox();
            this.button15 = new System.Windows.Forms.Button();
            this.dtInicioAnalitico = new System.Windows.Forms.DateTimePicker();
            this.btnPesquisarAnalitico = new System.Windows.Forms.Button();
            this.label78 = new System.Windows.Forms.Label();
            this.cboFilialAnalitico = new System.Windows.Forms.ComboBox();
            this.label80 = new System.Windows.Forms.Label();
            this.label87 = new System.Windows.Forms.Label();
            this.dtFimAnalitico = new System.Windows.Forms.DateTimePicker();
            this.label90 = new System.Windows.Forms.Label();
            this.button16 = new System.Windows.Forms.Button();
            this.tabSG = new System.Windows.Forms.TabPage();
            this.grdMonitorSG = new System.Windows.Forms.GroupBox();
            this.grpFiltroIntegracao = new System.Windows.Forms.GroupBox();
            this.chkEntreDatas_int = new System.Windows.Forms.CheckBox();
            this.cboNome_int = new System.Windows.Forms.ComboBox();
            this.label25 = new System.Windows.Forms.Label();
            this.cboOrigem_int = new System.Windows.Forms.ComboBox();
            this.txtIDOrigem_int = new System.Windows.Forms.TextBox();
            this.label22 = new System.Windows.Forms.Label();
            this.label23 = new System.Windows.Forms.Label();
            this.label24 = new System.Windows.Forms.Label();
            this.cboFilial_int = new System.Windows.Forms.ComboBox();
            this.label20 = new System.Windows.Forms.Label();
            this.dtFinal_int = new System.Windows.Forms.DateTimePicker();
            this.label21 = new System.Windows.Forms.Label();
            this.dtIncio_int = new System.Windows.Forms.DateTimePicker();
            this.button10 = new System.Windows.Forms.Button();
            this.dtgIntegracao = new System.Windows.Forms.DataGridView();
            this.int_id = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_status = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_data = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_hora = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_filial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_origem = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_idOrigem = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_NomeItengracao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_retorno = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.retorno_btn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.int_url_btn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.int_payload_btn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.int_url = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.int_payload = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tabADM = new System.Windows.Forms.TabPage();
            this.tbUtil = new System.Windows.Forms.TabControl();
            this.chkProcDivergencia = new System.Windows.Forms.TabPage();
            this.groupBox10 = new System.Windows.Forms.GroupBox();
            this.rbSalvarLogsPdv = new System.Windows.Forms.RadioButton();
            this.rbRecArquivos = new System.Windows.Forms.RadioButton();
            this.rbProcRegistros = new System.Windows.Forms.RadioButton();
            this.groupBox6 = new System.Windows.Forms.GroupBox();
            this.panelProc = new System.Windows.Forms.Panel();
            this.gbProcRegistros = new System.Windows.Forms.GroupBox();
            this.chkProcCont539NaoRemovido = new System.Windows.Forms.CheckBox();
            this.chkProcXMLEfetivoRVCancelado = new System.Windows.Forms.CheckBox();
            this.chkProcXMLCancRVEfetivo = new System.Windows.Forms.CheckBox();
            this.chkProcDataIncorreta = new System.Windows.Forms.CheckBox();
            this.chkProcDuplicidade = new System.Windows.Forms.CheckBox();
            this.chkProcRVSemNFCe = new System.Windows.Forms.CheckBox();
            this.chkProcDivXMLEmpresa = new System.Windows.Forms.CheckBox();
            this.chkProcStatusRej = new System.Windows.Forms.CheckBox();
            this.chkProcChaveDup = new System.Windows.Forms.CheckBox();
            this.chkProcContFalt = new System.Windows.Forms.CheckBox();
            this.chkProcPendTrans = new System.Windows.Forms.CheckBox();
            this.chkProcContTrans = new System.Windows.Forms.CheckBox();
            this.chkProcDivValor = new System.Windows.Forms.CheckBox();
            this.chkProcFaltLogCFe = new System.Windows.Forms.CheckBox();
            this.chkProcFaltWSArqs = new System.Windows.Forms.CheckBox();
            this.chkProcDivStatus = new System.Windows.Forms.CheckBox();
            this.gbSalvarLogs = new System.Windows.Forms.GroupBox();
            this.lblRV = new System.Windows.Forms.Label();
            this.txtNrv = new System.Windows.Forms.TextBox();
            this.checkVelleTo = new System.Windows.Forms.CheckBox();
            this.checkLogsWS = new System.Windows.Forms.CheckBox();
            this.checkClisitef = new System.Windows.Forms.CheckBox();
            this.checkTF = new System.Windows.Forms.CheckBox();
            this.checkRV = new System.Windows.Forms.CheckBox();
            this.checkSelfPDV = new System.Windows.Forms.CheckBox();
            this.checkTeclado = new System.Windows.Forms.CheckBox();
            this.checkPDVBeltaro = new System.Windows.Forms.CheckBox();
            this.checkCyteDor = new System.Windows.Forms.CheckBox();
            this.checkNFCe = new System.Windows.Forms.CheckBox();
            this.checkClientes = new System.Windows.Forms.CheckBox();
            this.checkOpr = new System.Windows.Forms.CheckBox();
            this.checkPluPromo = new System.Windows.Forms.CheckBox();
            this.checkPlu = new System.Windows.Forms.CheckBox();
            this.checkCFe = new System.Windows.Forms.CheckBox();
            this.gbPesquisa = new System.Windows.Forms.GroupBox();
            this.chkProcTodos = new System.Windows.Forms.CheckBox();
            this.txtCodRej = new System.Windows.Forms.TextBox();
            this.label45 = new System.Windows.Forms.Label();
            this.cboTipoExec = new System.Windows.Forms.ComboBox();
            this.label36 = new System.Windows.Forms.Label();
            this.chkFiltroData = new System.Windows.Forms.CheckBox();
            this.btnProcPesquisar = new System.Windows.Forms.Button();
            this.txtProcLimite = new System.Windows.Forms.TextBox();
            this.label42 = new System.Windows.Forms.Label();
            this.chkProcNaoProc = new System.Windows.Forms.CheckBox();
            this.groupBox8 = new System.Windows.Forms.GroupBox();
            this.label63 = new System.Windows.Forms.Label();
            this.lblProcTotalPendente = new System.Windows.Forms.Label();
            this.lblProcStatus = new System.Windows.Forms.Label();
            this.label43 = new System.Windows.Forms.Label();
            this.txtProcRetorno = new System.Windows.Forms.TextBox();
            this.picAtivadoEngrenagem = new System.Windows.Forms.PictureBox();
            this.picDesativadoEngrenagem = new System.Windows.Forms.PictureBox();
            this.label38 = new System.Windows.Forms.Label();
            this.label37 = new System.Windows.Forms.Label();
            this.lblProcUltReg = new System.Windows.Forms.Label();
            this.label39 = new System.Windows.Forms.Label();
            this.label40 = new System.Windows.Forms.Label();
            this.lblProcTotal = new System.Windows.Forms.Label();
            this.lblProcTotalCorrigido = new System.Windows.Forms.Label();
            this.lblProcTotalNaoCorrigido = new System.Windows.Forms.Label();
            this.picDesativado = new System.Windows.Forms.PictureBox();
            this.gbFiltros = new System.Windows.Forms.GroupBox();
            this.lblProcCaixas = new System.Windows.Forms.Label();
            this.chkProcCaixas = new System.Windows.Forms.CheckedListBox();
            this.dtProcFinal = new System.Windows.Forms.DateTimePicker();
            this.label32 = new System.Windows.Forms.Label();
            this.label35 = new System.Windows.Forms.Label();
            this.label34 = new System.Windows.Forms.Label();
            this.label33 = new System.Windows.Forms.Label();
            this.cboFilialProc = new System.Windows.Forms.ComboBox();
            this.dtProcInicio = new System.Windows.Forms.DateTimePicker();
            this.chkProcTodosCaixas = new System.Windows.Forms.CheckBox();
            this.btnProcProcessar = new System.Windows.Forms.Button();
            this.chkProcAtu = new System.Windows.Forms.CheckBox();
            this.gbRecriarArquivos = new System.Windows.Forms.GroupBox();
            this.btnCancelProcessar = new System.Windows.Forms.Button();
            this.label62 = new System.Windows.Forms.Label();
            this.chkRecIntervalo = new System.Windows.Forms.CheckBox();
            this.gbRecIntervalo = new System.Windows.Forms.GroupBox();
            this.txtRecNumFinal = new System.Windows.Forms.TextBox();
            this.txtRecNumInicial = new System.Windows.Forms.TextBox();
            this.label61 = new System.Windows.Forms.Label();
            this.label60 = new System.Windows.Forms.Label();
            this.cboRecTipoConsulta = new System.Windows.Forms.ComboBox();
            this.label59 = new System.Windows.Forms.Label();
            this.cboRecTipoArquivo = new System.Windows.Forms.ComboBox();
            this.label58 = new System.Windows.Forms.Label();
            this.label41 = new System.Windows.Forms.Label();
            this.grdProc = new System.Windows.Forms.DataGridView();
            this.ProcStatus = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.ProcFilial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcData = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcCaixa = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcSerie = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcNFCe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcRV = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataProc = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcTipoProc = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcProcessamento = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.TipoExec = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.CodRej = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProcSituacao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tbManutTrib = new System.Windows.Forms.TabPage();
            this.grdManut = new System.Windows.Forms.GroupBox();
            this.grdAtu = new System.Windows.Forms.GroupBox();
            this.btnAtualizar = new System.Windows.Forms.Button();
            this.btnGerarXMLs = new System.Windows.Forms.Button();
            this.btnPesquisarTrib = new System.Windows.Forms.Button();
            this.txtCodProd = new System.Windows.Forms.TextBox();
            this.label31 = new System.Windows.Forms.Label();
            this.cboFilialTrib = new System.Windows.Forms.ComboBox();
            this.DtgItens = new System.Windows.Forms.DataGridView();
            this.codprod = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.descricao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tributolog = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tributo = new System.Windows.Forms.DataGridViewComboBoxColumn();
            this.dtIniTrib = new System.Windows.Forms.DateTimePicker();
            this.label27 = new System.Windows.Forms.Label();
            this.label28 = new System.Windows.Forms.Label();
            this.label30 = new System.Windows.Forms.Label();
            this.dtFimTrib = new System.Windows.Forms.DateTimePicker();
            this.tbXMLFaltante = new System.Windows.Forms.TabPage();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.optFaltaLog = new System.Windows.Forms.RadioButton();
            this.label49 = new System.Windows.Forms.Label();
            this.grpInut = new System.Windows.Forms.GroupBox();
            this.grpdataInut = new System.Windows.Forms.GroupBox();
            this.label48 = new System.Windows.Forms.Label();
            this.dtDataInicioInut = new System.Windows.Forms.DateTimePicker();
            this.dtDataFinalInut = new System.Windows.Forms.DateTimePicker();
            this.label47 = new System.Windows.Forms.Label();
            this.chkRemoverInut = new System.Windows.Forms.CheckBox();
            this.cboFilialXMLFaltante = new System.Windows.Forms.ComboBox();
            this.lblFilialXML = new System.Windows.Forms.Label();
            this.btnChaves = new System.Windows.Forms.Button();
            this.txtPathFile = new System.Windows.Forms.TextBox();
            this.optInut = new System.Windows.Forms.RadioButton();
            this.label29 = new System.Windows.Forms.Label();
            this.dtgLoteChaves = new System.Windows.Forms.DataGridView();
            this.chavenfe = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.num_nfce = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nrv = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nserie = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.nfce_cont = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.status = new System.Windows.Forms.DataGridViewImageColumn();
            this.optPendente = new System.Windows.Forms.RadioButton();
            this.tbProcessamentos = new System.Windows.Forms.TabPage();
            this.panelProcessamentos = new System.Windows.Forms.Panel();
            this.gbProcessamentos = new System.Windows.Forms.GroupBox();
            this.gbProcData = new System.Windows.Forms.GroupBox();
            this.label56 = new System.Windows.Forms.Label();
            this.dtProcInicial = new System.Windows.Forms.DateTimePicker();
            this.dtProcFim = new System.Windows.Forms.DateTimePicker();
            this.label57 = new System.Windows.Forms.Label();
            this.cboProcFilial = new System.Windows.Forms.ComboBox();
            this.lblFilial = new System.Windows.Forms.Label();
            this.btnProcExecutar = new System.Windows.Forms.Button();
            this.txtRetornoProc = new System.Windows.Forms.TextBox();
            this.label50 = new System.Windows.Forms.Label();
            this.cboProcTipos = new System.Windows.Forms.ComboBox();
            this.label51 = new System.Windows.Forms.Label();
            this.tbImportacaoColetor = new System.Windows.Forms.TabPage();
            this.panelDevolucaoRegistros = new System.Windows.Forms.Panel();
            this.btnDevolucaoNovo = new System.Windows.Forms.Button();
            this.chkDevolucaoTodos = new System.Windows.Forms.CheckBox();
            this.chkDevolucaoAtu = new System.Windows.Forms.CheckBox();
            this.dgImportacaoColetor = new System.Windows.Forms.DataGridView();
            this.devolucaoSelecionado = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.devolucaoFilial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoData = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoCaixa = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoRV = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoValorTotal = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoCodigoColeta = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.devolucaoSituacao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.gbDevolucaoFiltros = new System.Windows.Forms.GroupBox();
            this.cboDevolucaoCaixa = new System.Windows.Forms.ComboBox();
            this.btnDevolucaoExcluir = new System.Windows.Forms.Button();
            this.btnDevolucaoSelecionar = new System.Windows.Forms.Button();
            this.cmdDevolucaoIncluir = new System.Windows.Forms.Button();
            this.lblDevolucaoData = new System.Windows.Forms.Label();
            this.btnDevolucaoExecutar = new System.Windows.Forms.Button();
            this.lblDevolucaoCaixa = new System.Windows.Forms.Label();
            this.dtDevolucaoData = new System.Windows.Forms.DateTimePicker();
            this.label74 = new System.Windows.Forms.Label();
            this.cboDevolucaoFilial = new System.Windows.Forms.ComboBox();
            this.txtDevolucaoRV = new System.Windows.Forms.TextBox();
            this.lblDevolucaoRV = new System.Windows.Forms.Label();
            this.tabConfig = new System.Windows.Forms.TabPage();
            this.grpLegendas = new System.Windows.Forms.GroupBox();
            this.grpValidade = new System.Windows.Forms.GroupBox();
            this.label68 = new System.Windows.Forms.Label();
            this.label67 = new System.Windows.Forms.Label();
            this.label66 = new System.Windows.Forms.Label();
            this.grpCSC = new System.Windows.Forms.GroupBox();
            this.label65 = new System.Windows.Forms.Label();
            this.label52 = new System.Windows.Forms.Label();
            this.grdFiliais = new System.Windows.Forms.GroupBox();
            this.label44 = new System.Windows.Forms.Label();
            this.chklstFiliais = new System.Windows.Forms.CheckBox();
            this.btnContPendpLoja = new System.Windows.Forms.Button();
            this.lstFiliais = new System.Windows.Forms.CheckedListBox();
            this.grpCertificados = new System.Windows.Forms.GroupBox();
            this.grdCerts = new System.Windows.Forms.DataGridView();
            this.g_filial = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_razao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_nomeFantasia = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_cnpj = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_UF = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_csc = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_idtoken = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_validade = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.g_status = new System.Windows.Forms.DataGridViewButtonColumn();
            this.g_SGRConfig = new System.Windows.Forms.DataGridViewButtonColumn();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.btnProc526 = new System.Windows.Forms.Button();
            this.btnProcProtGed = new System.Windows.Forms.Button();
            this.btnProcPendMysql = new System.Windows.Forms.Button();
            this.btnAbrirPastaAPI = new System.Windows.Forms.Button();
            this.btnAbrirPastaLogsAPI = new System.Windows.Forms.Button();
            this.button12 = new System.Windows.Forms.Button();
            this.btnAbrirPastaPainel = new System.Windows.Forms.Button();
            this.btnEndPublicado = new System.Windows.Forms.Button();
            this.btnAbrirPastaLogsPainel = new System.Windows.Forms.Button();
            this.txtResult = new System.Windows.Forms.TextBox();
            this.button5 = new System.Windows.Forms.Button();
            this.button4 = new System.Windows.Forms.Button();
            this.button3 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.tabConfiguracao = new System.Windows.Forms.TabControl();
            this.tabConfigGeral = new System.Windows.Forms.TabPage();
            this.label69 = new System.Windows.Forms.Label();
            this.DtgInfo = new System.Windows.Forms.DataGridView();
            this.Label = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Valor = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tabConfigEmpresa = new System.Windows.Forms.TabPage();
            this.label70 = new System.Windows.Forms.Label();
            this.grdConfigEmpresa = new System.Windows.Forms.DataGridView();
            this.empID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.pagLinearTransportador = new System.Windows.Forms.TabPage();
            this.btnSalvarConfigTransportador = new System.Windows.Forms.Button();
            this.gpbLinearTransportador = new System.Windows.Forms.GroupBox();
            this.lblReinicializacaoTransportador = new System.Windows.Forms.Label();
            this.label12 = new System.Windows.Forms.Label();
            this.btnExibirTelaTransportador = new System.Windows.Forms.Button();
            this.txtIdentificadorTransp = new System.Windows.Forms.TextBox();
            this.label11 = new System.Windows.Forms.Label();
            this.chkHabilitarTodosTransp = new System.Windows.Forms.CheckBox();
            this.chkTransportadorHabilitado = new System.Windows.Forms.CheckBox();
            this.tbTestes = new System.Windows.Forms.TabPage();
            this.groupBox7 = new System.Windows.Forms.GroupBox();
            this.btnLiquidaLote = new System.Windows.Forms.Button();
            this.button13 = new System.Windows.Forms.Button();
            this.btnLiquidaCliente = new System.Windows.Forms.Button();
            this.button11 = new System.Windows.Forms.Button();
            this.btnInfoTrans = new System.Windows.Forms.Button();
            this.btnTransacaoEstorno = new System.Windows.Forms.Button();
            this.btnPedidoCancelar = new System.Windows.Forms.Button();
            this.btnConfirmarPedido = new System.Windows.Forms.Button();
            this.btnInfoPedido = new System.Windows.Forms.Button();
            this.btnIncluirPedido = new System.Windows.Forms.Button();
            this.button7 = new System.Windows.Forms.Button();
            this.btnInfoCaixa = new System.Windows.Forms.Button();
            this.button6 = new System.Windows.Forms.Button();
            this.btnQrCode = new System.Windows.Forms.Button();
            this.btnExcluirCaixa = new System.Windows.Forms.Button();
            this.btnEditarCaixa = new System.Windows.Forms.Button();
            this.btnincluirCaixa = new System.Windows.Forms.Button();
            this.btnConsultarLoja = new System.Windows.Forms.Button();
            this.btnDelLoja = new System.Windows.Forms.Button();
            this.btnTransfLoja = new System.Windows.Forms.Button();
            this.btnEditarLoja = new System.Windows.Forms.Button();
            this.btnIncluirLoja = new System.Windows.Forms.Button();
            this.btnAtivarContrato = new System.Windows.Forms.Button();
            this.groupBox9 = new System.Windows.Forms.GroupBox();
            this.txtClient_id = new System.Windows.Forms.TextBox();
            this.label55 = new System.Windows.Forms.Label();
            this.txtApiKey = new System.Windows.Forms.TextBox();
            this.txtClient_secret = new System.Windows.Forms.TextBox();
            this.label53 = new System.Windows.Forms.Label();
            this.label54 = new System.Windows.Forms.Label();
            this.btnConsContrato = new System.Windows.Forms.Button();
            this.ThrTimer = new System.Windows.Forms.Timer(this.components);
            this.tp = new System.Windows.Forms.ToolTip(this.components);
            this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.lblServicoWS = new System.Windows.Forms.ToolStripStatusLabel();
            this.Status_WSLinearArqs = new System.Windows.Forms.ToolStripStatusLabel();
            this.tsProcContPend = new System.Windows.Forms.ToolStripStatusLabel();
            this.DlgAbrir = new System.Windows.Forms.OpenFileDialog();
            this.dataGridViewImageColumn1 = new System.Windows.Forms.DataGridViewImageColumn();
            this.dataGridViewImageColumn2 = new System.Windows.Forms.DataGridViewImageColumn();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptbLinearTransportador)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctWarningGeneric)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctAlertaCont)).BeginInit();
            this.grpNavigator.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DtgMonitor)).BeginInit();
            this.ctxMenuDtg.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pctAlerta)).BeginInit();
            this.tsMenu.SuspendLayout();
            this.grpFiltros.SuspendLayout();
            this.panel1.SuspendLayout();
            this.tbPages.SuspendLayout();
            this.tabDadosNFCe.SuspendLayout();
            this.tabGerente.SuspendLayout();
            this.tabNFCe.SuspendLayout();
            this.tbInutilizacao.SuspendLayout();
            this.gbExpXMLInutilizacao.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgExportInut)).BeginInit();
            this.grpSaltos.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgSaltos)).BeginInit();
            this.tbExportacao.SuspendLayout();
            this.gpExportacaoXML.SuspendLayout();
            this.gbFiltroExportacaoXML.SuspendLayout();
            this.gbFiltrosExtrasExp.SuspendLayout();
            this.panelExportXML.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgExportacaoXML)).BeginInit();
            this.grbNavegacaoExp.SuspendLayout();
            this.tabCaixas.SuspendLayout();
            this.tbGraphs.SuspendLayout();
            this.PanelAnalitico.SuspendLayout();
            this.tabPainelAnalitico.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSStatus)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSTipos)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSRejeicao)).BeginInit();
            this.tabPage2.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grafWSFaixaHora)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.grafVendasFilial)).BeginInit();
            this.groupBox11.SuspendLayout();
            this.tabSG.SuspendLayout();
            this.grdMonitorSG.SuspendLayout();
            this.grpFiltroIntegracao.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgIntegracao)).BeginInit();
            this.tabADM.SuspendLayout();
            this.tbUtil.SuspendLayout();
            this.chkProcDivergencia.SuspendLayout();
            this.groupBox10.SuspendLayout();
            this.groupBox6.SuspendLayout();
            this.panelProc.SuspendLayout();
            this.gbProcRegistros.SuspendLayout();
            this.gbSalvarLogs.SuspendLayout();
            this.gbPesquisa.SuspendLayout();
            this.groupBox8.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAtivadoEngrenagem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativadoEngrenagem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDesativado)).BeginInit();
            this.gbFiltros.SuspendLayout();
            this.gbRecriarArquivos.SuspendLayout();
            this.gbRecIntervalo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdProc)).BeginInit();
            this.tbManutTrib.SuspendLayout();
            this.grdManut.SuspendLayout();
            this.grdAtu.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DtgItens)).BeginInit();
            this.tbXMLFaltante.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.grpInut.SuspendLayout();
            this.grpdataInut.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgLoteChaves)).BeginInit();
            this.tbProcessamentos.SuspendLayout();
            this.panelProcessamentos.SuspendLayout();
            this.gbProcessamentos.SuspendLayout();
            this.gbProcData.SuspendLayout();
            this.tbImportacaoColetor.SuspendLayout();
            this.panelDevolucaoRegistros.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgImportacaoColetor)).BeginInit();
            this.gbDevolucaoFiltros.SuspendLayout();
            this.tabConfig.SuspendLayout();
            this.grpLegendas.SuspendLayout();
            this.grpValidade.SuspendLayout();
            this.grpCSC.SuspendLayout();
            this.grdFiliais.SuspendLayout();
            this.grpCertificados.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdCerts)).BeginInit();
            this.groupBox5.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.tabConfiguracao.SuspendLayout();
            this.tabConfigGeral.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DtgInfo)).BeginInit();
            this.tabConfigEmpresa.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdConfigEmpresa)).BeginInit();
            this.pagLinearTransportador.SuspendLayout();
            this.gpbLinearTransportador.SuspendLayout();
            this.tbTestes.SuspendLayout();
            this.groupBox7.SuspendLayout();
            this.groupBox9.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.ptbLinearTransportador);
            this.groupBox1.Controls.Add(this.pctWarningGeneric);
            this.groupBox1.Controls.Add(this.pctAlertaCont);
            this.groupBox1.Controls.Add(this.grpNavigator);
            this.groupBox1.Controls.Add(this.chkSelAll);
            this.groupBox1.Controls.Add(this.DtgMonitor);
            this.groupBox1.Controls.Add(this.lblRegistros);
            this.groupBox1.Controls.Add(this.pctAlerta);
            this.groupBox1.Controls.Add(this.tsMenu);
            this.groupBox1.Location = new System.Drawing.Point(7, 115);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(1153, 522);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            // 
            // ptbLinearTransportador
            // 
            this.ptbLinearTransportador.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.ptbLinearTransportador.Cursor = System.Windows.Forms.Cursors.Hand;
            this.ptbLinearTransportador.Image = ((System.Drawing.Image)(resources.GetObject("ptbLinearTransportador.Image")));
            this.ptbLinearTransportador.Location = new System.Drawing.Point(1116, 14);
            this.ptbLinearTransportador.Name = "ptbLinearTransportador";
            this.ptbLinearTransportador.Size = new System.Drawing.Size(27, 28);
            this.ptbLinearTransportador.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.ptbLinearTransportador.TabIndex = 46;
            this.ptbLinearTransportador.TabStop = false;
            this.ptbLinearTransportador.Visible = false;
            this.ptbLinearTransportador.Click += new System.EventHandler(this.ptbLinearTransportador_Click);
            // 
            // pctWarningGeneric
            // 
            this.pctWarningGeneric.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.pctWarningGeneric.Image = global::CydeRo.Properties.Resources.warning2;
            this.pctWarningGeneric.Location = new System.Drawing.Point(369, 8);
            this.pctWarningGeneric.Name = "pctWarningGeneric";
            this.pctWarningGeneric.Size = new System.Drawing.Size(40, 35);
            this.pctWarningGeneric.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pctWarningGeneric.TabIndex = 34;
            this.pctWarningGeneric.TabStop = false;
            this.pctWarningGeneric.Visible = false;
            this.pctWarningGeneric.Click += new System.EventHandler(this.pctWarningGeneric_Click);
            // 
            // pctAlertaCont
            // 
            this.pctAlertaCont.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.pctAlertaCont.Image = global::CydeRo.Properties.Resources.warning2;
            this.pctAlertaCont.Location = new System.Drawing.Point(415, 8);
            this.pctAlertaCont.Name = "pctAlertaCont";
            this.pctAlertaCont.Size = new System.Drawing.Size(40, 35);
            this.pctAlertaCont.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pctAlertaCont.TabIndex = 33;
            this.pctAlertaCont.TabStop = false;
            this.pctAlertaCont.Visible = false;
            // 
            // grpNavigator
            // 
            this.grpNavigator.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.grpNavigator.Controls.Add(this.lblPages);
            this.grpNavigator.Controls.Add(this.btnLast);
            this.grpNavigator.Controls.Add(this.btnFirst);
            this.grpNavigator.Controls.Add(this.btnVoltar);
            this.grpNavigator.Controls.Add(this.btnProximo);
            this.grpNavigator.Enabled = false;
            this.grpNavigator.Location = new System.Drawing.Point(858, 8);
            this.grpNavigator.Name = "grpNavigator";
            this.grpNavigator.Size = new System.Drawing.Size(289, 36);
            this.grpNavigator.TabIndex = 4;
            this.grpNavigator.TabStop = false;
            // 
            // lblPages
            // 
            this.lblPages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblPages.Location = new System.Drawing.Point(108, 11);
            this.lblPages.Name = "lblPages";
            this.lblPages.Size = new System.Drawing.Size(72, 23);
            this.lblPages.TabIndex = 6;
            this.lblPages.Text = "0/0";
            this.lblPages.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnLast
            // 
            this.btnLast.Location = new System.Drawing.Point(181, 10);
            this.btnLast.Name = "btnLast";
            this.btnLast.Size = new System.Drawing.Size(51, 25);
            this.btnLast.TabIndex = 5;
            this.btnLast.Text = ">>";
            this.btnLast.UseVisualStyleBackColor = true;
            this.btnLast.Click += new System.EventHandler(this.btnLast_Click);
            // 
            // btnFirst
            // 
            this.btnFirst.Location = new System.Drawing.Point(56, 10);
            this.btnFirst.Name = "btnFirst";
            this.btnFirst.Size = new System.Drawing.Size(51, 25);
            this.btnFirst.TabIndex = 4;
            this.btnFirst.Text = "<<";
            this.btnFirst.UseVisualStyleBackColor = true;
            this.btnFirst.Click += new System.EventHandler(this.btnFirst_Click);
            // 
            // btnVoltar
            // 
            this.btnVoltar.Location = new System.Drawing.Point(5, 10);
            this.btnVoltar.Name = "btnVoltar";
            this.btnVoltar.Size = new System.Drawing.Size(51, 25);
            this.btnVoltar.TabIndex = 2;
            this.btnVoltar.Text = "<";
            this.btnVoltar.UseVisualStyleBackColor = true;
            this.btnVoltar.Click += new System.EventHandler(this.btnVoltar_Click);
            // 
            // btnProximo
            // 
            this.btnProximo.Location = new System.Drawing.Point(232, 10);
            this.btnProximo.Name = "btnProximo";
            this.btnProximo.Size = new System.Drawing.Size(51, 25);
            this.btnProximo.TabIndex = 3;
            this.btnProximo.Text = ">";
            this.btnProximo.UseVisualStyleBackColor = true;
            this.btnProximo.Click += new System.EventHandler(this.btnProximo_Click);
            // 
            // chkSelAll
            // 
            this.chkSelAll.AutoSize = true;
            this.chkSelAll.Enabled = false;
            this.chkSelAll.Location = new System.Drawing.Point(11, 19);
            this.chkSelAll.Name = "chkSelAll";
            this.chkSelAll.Size = new System.Drawing.Size(109, 17);
            this.chkSelAll.TabIndex = 1;
            this.chkSelAll.Text = "Selecionar Todos";
            this.chkSelAll.UseVisualStyleBackColor = true;
            this.chkSelAll.CheckedChanged += new System.EventHandler(this.chkSelAll_CheckedChanged);
            // 
            // DtgMonitor
            // 
            this.DtgMonitor.AllowUserToAddRows = false;
            this.DtgMonitor.AllowUserToOrderColumns = true;
            this.DtgMonitor.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            this.DtgMonitor.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.DtgMonitor.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.DtgMonitor.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.SteelBlue;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.White;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.DtgMonitor.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.DtgMonitor.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DtgMonitor.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.selecionados,
            this.imgGED,
            this.check_rx,
            this.data,
            this.hora,
            this.Recebido,
            this.Statusreg,
            this.StatusCFe,
            this.Caixa,
            this.RV,
            this.NumNFCe,
            this.modelo,
            this.Serie,
            this.Filial,
            this.cpfcnpj,
            this.vlrNFCe,
            this.tipo_arq,
            this.chavefe,
            this.cstat,
            this.protocolo,
            this.xMotivo,
            this.status_arq,
            this.qtdrej,
            this.protocoloaut,
            this.id,
            this.nfeDevol});
            this.DtgMonitor.ContextMenuStrip = this.ctxMenuDtg;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.LightGray;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.DtgMonitor.DefaultCellStyle = dataGridViewCellStyle3;
            this.DtgMonitor.EnableHeadersVisualStyles = false;
            this.DtgMonitor.Location = new System.Drawing.Point(9, 46);
            this.DtgMonitor.Name = "DtgMonitor";
            this.DtgMonitor.RowHeadersVisible = false;
            this.DtgMonitor.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.DtgMonitor.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.SystemColors.HotTrack;
            this.DtgMonitor.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            this.DtgMonitor.Size = new System.Drawing.Size(1138, 474);
            this.DtgMonitor.TabIndex = 0;
            this.DtgMonitor.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DtgMonitor_CellContentClick);
            this.DtgMonitor.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.DtgMonitor_CellFormatting);
            this.DtgMonitor.DataError += new System.Windows.Forms.DataGridViewDataErrorEventHandler(this.DtgMonitor_DataError);
            this.DtgMonitor.MouseClick += new System.Windows.Forms.MouseEventHandler(this.DtgMonitor_MouseClick);
            // 
            // selecionados
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.Silver;
            dataGridViewCellStyle4.Format = "C2";
            dataGridViewCellStyle4.NullValue = "0";
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            this.selecionados.DefaultCellStyle = dataGridViewCellStyle4;
            this.selecionados.HeaderText = "Sel.";
            this.selecionados.Name = "selecionados";
            this.selecionados.Visible = false;
            this.selecionados.Width = 35;
            // 
            // imgGED
            // 
            this.imgGED.HeaderText = "";
            this.imgGED.Image = global::CydeRo.Properties.Resources.ICO_NOCLoud16x16;
            this.imgGED.Name = "imgGED";
            this.imgGED.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.imgGED.Width = 20;
            // 
            // check_rx
            // 
            this.check_rx.HeaderText = "Rx";
            this.check_rx.Image = global::CydeRo.Properties.Resources._unchecked;
            this.check_rx.Name = "check_rx";
            this.check_rx.ReadOnly = true;
            this.check_rx.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.check_rx.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.check_rx.Width = 20;
            // 
            // data
            // 
            this.data.FillWeight = 70F;
            this.data.HeaderText = "Data";
            this.data.Name = "Data";
            this.data.ReadOnly = true;
            this.data.Width = 80;
            // 
            // hora
            // 
            this.hora.HeaderText = "Hora";
            this.hora.Name = "Hora";
            this.hora.ReadOnly = true;
            this.hora.Width = 45;
            // 
            // Recebido
            // 
            this.Recebido.HeaderText = "Tipo";
            this.Recebido.Name = "Recebido";
            this.Recebido.ReadOnly = true;
            this.Recebido.Width = 35;
            // 
            // Statusreg
            // 
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Statusreg.DefaultCellStyle = dataGridViewCellStyle5;
            this.Statusreg.HeaderText = "Status";
            this.Statusreg.Name = "StatusReg";
            this.Statusreg.ReadOnly = true;
            // 
            // StatusCFe
            // 
            this.StatusCFe.HeaderText = "Status LogCFe";
            this.StatusCFe.Name = "StatusCFe";
            this.StatusCFe.ReadOnly = true;
            this.StatusCFe.Visible = false;
            // 
            // Caixa
            // 
            this.Caixa.HeaderText = "Caixa";
            this.Caixa.Name = "Caixa";
            this.Caixa.ReadOnly = true;
            this.Caixa.Width = 40;
            // 
            // RV
            // 
            dataGridViewCellStyle6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.RV.DefaultCellStyle = dataGridViewCellStyle6;
            this.RV.HeaderText = "RV";
            this.RV.Name = "RV";
            this.RV.ReadOnly = true;
            this.RV.Width = 60;
            // 
            // NumNFCe
            // 
            this.NumNFCe.HeaderText = "Núm NFCe/CFe";
            this.NumNFCe.Name = "NumNFCe";
            this.NumNFCe.ReadOnly = true;
            this.NumNFCe.Width = 75;
            // 
            // modelo
            // 
            this.modelo.HeaderText = "Modelo";
            this.modelo.Name = "modelo";
            this.modelo.Width = 45;
            // 
            // Serie
            // 
            this.Serie.HeaderText = "Série";
            this.Serie.Name = "Serie";
            this.Serie.ReadOnly = true;
            this.Serie.Width = 40;
            // 
            // Filial
            // 
            this.Filial.HeaderText = "Filial";
            this.Filial.Name = "Filial";
            this.Filial.ReadOnly = true;
            this.Filial.Width = 40;
            // 
            // cpfcnpj
            // 
            this.cpfcnpj.HeaderText = "Dest. CPF/CNPJ";
            this.cpfcnpj.Name = "cpfcnpj";
            this.cpfcnpj.Visible = false;
            // 
            // vlrNFCe
            // 
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            dataGridViewCellStyle7.NullValue = "0";
            this.vlrNFCe.DefaultCellStyle = dataGridViewCellStyle7;
            this.vlrNFCe.HeaderText = "Valor NFCe/CFe";
            this.vlrNFCe.Name = "vlrNFCe";
            this.vlrNFCe.Width = 65;
            // 
            // tipo_arq
            // 
            this.tipo_arq.HeaderText = "tipo_arq";
            this.tipo_arq.Name = "Tipo_arq";
            this.tipo_arq.ReadOnly = true;
            this.tipo_arq.Visible = false;
            this.tipo_arq.Width = 10;
            // 
            // chavefe
            // 
            this.chavefe.HeaderText = "Chave de Acesso";
            this.chavefe.Name = "chavefe";
            this.chavefe.ReadOnly = true;
            this.chavefe.Width = 275;
            // 
            // cstat
            // 
            this.cstat.HeaderText = "cStat";
            this.cstat.Name = "cstat";
            this.cstat.ReadOnly = true;
            this.cstat.Width = 40;
            // 
            // protocolo
            // 
            this.protocolo.HeaderText = "Protocolo";
            this.protocolo.Name = "protocolo";
            this.protocolo.ReadOnly = true;
            this.protocolo.Visible = false;
            this.protocolo.Width = 110;
            // 
            // xMotivo
            // 
            this.xMotivo.HeaderText = "Motivo";
            this.xMotivo.Name = "xMotivo";
            this.xMotivo.ReadOnly = true;
            this.xMotivo.Width = 600;
            // 
            // status_arq
            // 
            this.status_arq.HeaderText = "Status_arq";
            this.status_arq.Name = "status_arq";
            this.status_arq.Visible = false;
            // 
            // qtdrej
            // 
            this.qtdrej.HeaderText = "qtdrej";
            this.qtdrej.Name = "qtdrej";
            this.qtdrej.Visible = false;
            // 
            // protocoloaut
            // 
            this.protocoloaut.HeaderText = "ProtocoloAut";
            this.protocoloaut.Name = "protocoloaut";
            this.protocoloaut.Visible = false;
            // 
            // id
            // 
            this.id.HeaderText = "id";
            this.id.Name = "id";
            this.id.Visible = false;
            // 
            // nfeDevol
            // 
            this.nfeDevol.HeaderText = "nfeDevol";
            this.nfeDevol.Name = "nfeDevol";
            this.nfeDevol.Visible = false;
            // 
            // ctxMenuDtg
            // 
            this.ctxMenuDtg.ImageScalingSize = new System.Drawing.Size(32, 32);
            this.ctxMenuDtg.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuStatusSefaz,
            this.mnuCancelNFCe,
            this.mnuRecriarXML,
            this.mnuPendentes,
            this.inutilizarNumeraçãoToolStripMenuItem,
            this.visualizarXMLToolStripMenuItem,
            this.processarCont,
            this.validarNFCeEmRejeiçãoToolStripMenuItem,
            this.reprocessarRVToolStripMenuItem,
            this.recriarRVPDVToolStripMenuItem,
            this.recriarXMLPDVToolStripMenuItem1});
            this.ctxMenuDtg.Name = "ctxMenuDtg";
            this.ctxMenuDtg.Size = new System.Drawing.Size(225, 422);
            this.ctxMenuDtg.Opening += new System.ComponentModel.CancelEventHandler(this.ctxMenuDtg_Opening);
            // 
            // mnuStatusSefaz
            // 
            this.mnuStatusSefaz.Image = ((System.Drawing.Image)(resources.GetObject("mnuStatusSefaz.Image")));
            this.mnuStatusSefaz.Name = "mnuStatusSefaz";
            this.mnuStatusSefaz.Size = new System.Drawing.Size(224, 38);
            this.mnuStatusSefaz.Text = "Consultar Status";
            this.mnuStatusSefaz.ToolTipText = "Verifica situação do documento fiscal na SEFAZ";
            this.mnuStatusSefaz.Click += new System.EventHandler(this.mnuStatusSefaz_Click);
            // 
            // mnuCancelNFCe
            // 
            this.mnuCancelNFCe.Image = ((System.Drawing.Image)(resources.GetObject("mnuCancelNFCe.Image")));
            this.mnuCancelNFCe.Name = "mnuCancelNFCe";
            this.mnuCancelNFCe.Size = new System.Drawing.Size(224, 38);
            this.mnuCancelNFCe.Text = "Cancelar";
            this.mnuCancelNFCe.ToolTipText = "Somente para arquivos autorizados em até 30 min ou arquivos pendentes autorizados" +
    " dentro do prazo de cancelamento por substituição(168h)";
            this.InitializeMonitorAndGapTabs();
            this.InitializeExportChartAndIntegrationTabs();
            this.InitializeRecordMaintenanceTab();
            this.InitializeUtilityAndConfigurationTabs();
            this.InitializeTransporterAndTestTabs();
            }
    }
}
