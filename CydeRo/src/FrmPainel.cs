/*
 * Holds the fields of the main panel form: one native entry point, a few helper objects, flags and
 * counters that the form's methods share, and many Windows Forms controls, grids and grid columns.
 * Fields with initializers are created with each form instance, before any constructor body runs.
 * Fields without initializers start as null, false or zero until assigned. Several fields are
 * public, so code outside the form can read and change them directly.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CydeRo.Interfaces;
using CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Binds to the export named exactly SenhaLinear in LinearSegurancaTeste.dll; ExactSpelling
        /// stops the runtime from also probing names with an A or W suffix. The DLL is loaded on
        /// the first call, not when the form is created, so a missing file or export shows up at
        /// that call as DllNotFoundException or EntryPointNotFoundException. For a string return,
        /// the marshaler copies the native buffer into a managed string and then frees it with
        /// CoTaskMemFree, so the native side must allocate it that way. CharSet.Auto means UTF-16
        /// on current Windows.
        /// </summary>
        [DllImport("LinearSegurancaTeste.dll", EntryPoint = "SenhaLinear", ExactSpelling = true, CharSet = CharSet.Auto)]
        private static extern string SenhaLinear();
        /// <summary>
        /// Has no initializer, so it stays null until assigned; any member access before that
        /// throws NullReferenceException.
        /// </summary>
        Model.mdlMetodosExternos _parametrosIniciais;
        /// <summary>
        /// Created by its initializer once per form instance, before any constructor body runs.
        /// Because it is public and not readonly, other classes can reconfigure it or replace it,
        /// so code here should not assume it still holds the instance made here.
        /// </summary>
        public Button btn = new Button();
        /// <summary>
        /// A separate instance from ctxMenuDtg, so items added to one menu never appear in the
        /// other.
        /// </summary>
        public ContextMenuStrip ctx = new ContextMenuStrip();
        /// <summary>
        /// Like any ToolStripProgressBar, Value must stay between Minimum and Maximum, which are 0
        /// and 100 unless changed; a value outside that range throws ArgumentOutOfRangeException. A
        /// raw count must therefore be scaled first: 57 done out of 200 gives 57 * 100 / 200 = 28
        /// in integer arithmetic.
        /// </summary>
        public ToolStripProgressBar pgb = new ToolStripProgressBar();

        /// <summary>
        /// Public and created per form instance, like btn and pgb; its Text can be set from other
        /// classes, but only on the thread that owns the form.
        /// </summary>
        public ToolStripLabel lbls = new ToolStripLabel();
        /// <summary>
        /// Starts false. A bool field would default to false anyway, so the initializer only makes
        /// the starting state explicit.
        /// </summary>
        bool bAtualizarPainel = false;
        /// <summary>
        /// Holds a reference to a grid row and is null until one is stored. A DataGridViewRow
        /// reference outlives a refill of its grid; once the row is no longer in a grid, its
        /// DataGridView is null and its Index is -1, so a stale reference has to be checked before
        /// use.
        /// </summary>
        DataGridViewRow rowSelect = null;
        string teste;
        /// <summary>
        /// A single dialog reused for every folder choice. SelectedPath keeps the previous choice
        /// between calls and is only meaningful when ShowDialog returned DialogResult.OK.
        /// </summary>
        FolderBrowserDialog opDir = new FolderBrowserDialog();

        /// <summary>
        /// Created with the form and kept for the form's lifetime, so any state it holds carries
        /// over between uses within the same form instance.
        /// </summary>
        EvneNex.Model.clsRecriar clsRecriarXML = new EvneNex.Model.clsRecriar();

        /// <summary>
        /// Like clsRecriarXML, one instance lives as long as the form; every method of this form
        /// that uses it shares the same object.
        /// </summary>
        EvneNex.Model.Empresa empresa = new EvneNex.Model.Empresa();

        /// <summary>
        /// Starts with no columns and no rows. Reading row["x"] for a column that was never added
        /// throws ArgumentException, so the table must be given its columns or be filled before it
        /// is read by name.
        /// </summary>
        DataTable dtPages = new DataTable();
        /// <summary>
        /// A separate table from dtPages, so filling or clearing one leaves the other unchanged.
        /// </summary>
        DataTable dtPagesExp = new DataTable();
        /// <summary>
        /// Inside any method whose parameters are also named sender and e, the parameters hide
        /// these two fields, and reaching the fields there takes this.sender and this.e. Both
        /// fields start as null until assigned.
        /// </summary>
        object sender;
        EventArgs e;

        /// <summary>
        /// Public and false at start; other classes can set it directly, with no event or check
        /// involved.
        /// </summary>
        public bool bPainelAPI = false;

        /// <summary>
        /// The three totals start at zero. As int values they top out at int.MaxValue
        /// (2,147,483,647); in unchecked arithmetic one more wraps around to -2,147,483,648.
        /// </summary>
        int ProcTotRegCorrigido = 0;
        int ProcTotRegNaoCorrigido = 0;
        int ProcTotRegPendente = 0;
        /// <summary>
        /// Has no initializer, so it is null until assigned. Its type comes from the
        /// ImportacaoColetor namespace imported above.
        /// </summary>
        ImportacaoColetorService importacaoColetor;
        /// <summary>
        /// Being readonly, it can only be assigned in its declaration or in a constructor of this
        /// class. Every later method therefore sees the same instance, and if no constructor
        /// assigns it, it stays null for the whole life of the form.
        /// </summary>
        private readonly IWSProcessosService _wsProcessosService;
        /// <summary>
        /// Public and false at start; because it is a plain field, a change made on one thread is
        /// not guaranteed to be seen promptly by another.
        /// </summary>
        public bool _started = false;

        /// <summary>
        /// From here on, every field is a control, component or grid column with no initializer, so
        /// each one is null until assigned. The full System.Windows.Forms names are written out
        /// even though the namespace is imported above.
        /// </summary>
        private System.Windows.Forms.GroupBox groupBox1;
        /// <summary>
        /// While DataSource is set, the grid's rows come from the source, and Rows.Add throws
        /// InvalidOperationException on a data-bound grid; rows must then be added through the
        /// source itself.
        /// </summary>
        private System.Windows.Forms.DataGridView DtgMonitor;
        /// <summary>
        /// A Windows Forms timer raises Tick on the UI thread, so its handler may touch controls
        /// directly, but the window cannot repaint while the handler runs. Tick fires only while
        /// Enabled is true, once every Interval milliseconds, which is 100 by default.
        /// </summary>
        private System.Windows.Forms.Timer tTimer;
        private System.Windows.Forms.GroupBox grpFiltros;
        /// <summary>
        /// Despite its prefix, cboData is a DateTimePicker, not a ComboBox. Its Value carries a
        /// time of day as well as a date, so comparing dates only needs Value.Date.
        /// </summary>
        private System.Windows.Forms.DateTimePicker cboData;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label4;
        /// <summary>
        /// A ComboBox reports SelectedIndex -1 and a null SelectedItem when nothing is chosen, so
        /// reading the choice needs that case handled.
        /// </summary>
        private System.Windows.Forms.ComboBox cboCaixa;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox cboFilial;
        /// <summary>
        /// TextBox.Text is never null; an empty box reads as an empty string, so a filter has to
        /// test for empty or whitespace rather than for null.
        /// </summary>
        private System.Windows.Forms.TextBox txtChave;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.TextBox txtNFCe;
        private System.Windows.Forms.TextBox txtRV;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button btnPesquisar;
        private System.Windows.Forms.Button btnLimpar;
        private System.Windows.Forms.CheckBox chkRolagem;
        /// <summary>
        /// The grid's own context menu, separate from the public ctx; it opens on right-click only
        /// for a control whose ContextMenuStrip property points to it.
        /// </summary>
        private System.Windows.Forms.ContextMenuStrip ctxMenuDtg;
        private System.Windows.Forms.ToolStripMenuItem mnuStatusSefaz;
        private System.Windows.Forms.ToolStripMenuItem mnuCancelNFCe;
        private System.Windows.Forms.ToolStripMenuItem mnuRecriarXML;
        private System.Windows.Forms.TextBox txtRegistros;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.CheckBox chkAtuAuto;
        /// <summary>
        /// Public, so other classes can add, remove or select its pages. Removing a page from
        /// TabPages hides it without disposing it, so the same page can be inserted again later.
        /// </summary>
        public System.Windows.Forms.TabControl tbPages;
        private System.Windows.Forms.TabPage tabDadosNFCe;
        private System.Windows.Forms.ToolStrip tsMenu;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButton1;
        private System.Windows.Forms.ToolStripMenuItem cancelarToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem recriarXMLToolStripMenuItem;
        private System.Windows.Forms.CheckBox chkSelAll;
        private System.Windows.Forms.ToolStripMenuItem consultarStatusNFCeToolStripMenuItem;
        private System.Windows.Forms.TabPage tabSG;
        /// <summary>
        /// An ImageList scales every image it holds to its single ImageSize, and images are looked
        /// up by position or by key.
        /// </summary>
        private System.Windows.Forms.ImageList imgList;
        private System.Windows.Forms.ToolStripMenuItem mnuPendentes;
        private System.Windows.Forms.ToolStripMenuItem inutilizarNumeraçãoToolStripMenuItem;
        private System.Windows.Forms.TabPage tabConfig;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label10;
        /// <summary>
        /// A DateTimePicker keeps Value between MinDate and MaxDate; setting a value outside that
        /// range throws ArgumentOutOfRangeException.
        /// </summary>
        private System.Windows.Forms.DateTimePicker cboDataFim;
        private System.Windows.Forms.CheckBox chkPeriodo;
        private System.Windows.Forms.DataGridView DtgInfo;
        private System.Windows.Forms.Label lblRegistros;
        private System.Windows.Forms.Button button1;
        /// <summary>
        /// Also a System.Windows.Forms.Timer, not a thread timer, so its Tick runs on the UI thread
        /// just like that of tTimer; the two handlers never run at the same time, and a slow one
        /// delays the other.
        /// </summary>
        private System.Windows.Forms.Timer ThrTimer;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.GroupBox groupBox5;
        private System.Windows.Forms.Button button5;
        private System.Windows.Forms.Button button4;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.TextBox txtResult;
        private System.Windows.Forms.Button btnAbrirPastaLogsPainel;
        private System.Windows.Forms.Button btnEndPublicado;
        private System.Windows.Forms.TextBox txtCPFCNPJ;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.ToolStripMenuItem ResolverPendnete;
        private System.Windows.Forms.PictureBox pctAlerta;
        /// <summary>
        /// One ToolTip serves many controls: SetToolTip stores a text for each control, and passing
        /// an empty string removes that control's tip.
        /// </summary>
        private System.Windows.Forms.ToolTip tp;
        private System.Windows.Forms.TabControl tabGerente;
        private System.Windows.Forms.TabPage tbGraphs;
        /// <summary>
        /// Chart comes from the System.Windows.Forms.DataVisualization assembly, which the project
        /// must reference. Points added to a series accumulate until Points.Clear is called, so
        /// reloading a chart without clearing it doubles its data.
        /// </summary>
        private System.Windows.Forms.DataVisualization.Charting.Chart grafWSRejeicao;
        private System.Windows.Forms.DataVisualization.Charting.Chart grafWSTipos;
        private System.Windows.Forms.DataVisualization.Charting.Chart grafWSStatus;
        private System.Windows.Forms.TabPage tabNFCe;
        /// <summary>
        /// Despite its prefix, this is a GroupBox, not a grid; the same holds for grdFiliais,
        /// grdManut and grdAtu, while grdCerts and grdProc are DataGridViews.
        /// </summary>
        private System.Windows.Forms.GroupBox grdMonitorSG;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.TabPage tabCaixas;
        /// <summary>
        /// A ListView shows subitems only in Details view and only when columns are defined; in the
        /// other views just each item's first text appears.
        /// </summary>
        private System.Windows.Forms.ListView LstCaixas;
        private System.Windows.Forms.ToolStripMenuItem reprocessamentoXMLToolStripMenuItem;
        private System.Windows.Forms.TextBox txtcStat;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.ToolStripMenuItem visualizarXMLToolStripMenuItem;
        private System.Windows.Forms.GroupBox grpCertificados;
        private System.Windows.Forms.DataGridView grdCerts;
        private System.Windows.Forms.ToolStripMenuItem processarCont;
        private System.Windows.Forms.CheckBox chkStatusCFe;
        private System.Windows.Forms.ToolStripMenuItem processarContingênciasNFCeToolStripMenuItem;
        /// <summary>
        /// On a CheckedListBox, ItemCheck fires before the check state changes, so inside that
        /// handler CheckedItems still holds the old state, and the event's NewValue gives the
        /// coming one.
        /// </summary>
        private System.Windows.Forms.CheckedListBox chkTipoArq;
        private System.Windows.Forms.CheckedListBox chkStatusArq;
        private System.Windows.Forms.CheckBox chkAllSt;
        private System.Windows.Forms.CheckBox chkAllTp;
        /// <summary>
        /// When a cell's value is null, an image column draws a red error image unless
        /// DefaultCellStyle.NullValue is set to another image or to null.
        /// </summary>
        private System.Windows.Forms.DataGridViewImageColumn dataGridViewImageColumn1;
        private System.Windows.Forms.GroupBox grdFiliais;
        /// <summary>
        /// A CheckedListBox keeps checked items apart from the selected item: CheckedItems lists
        /// what is ticked, while SelectedItem is only the highlighted entry.
        /// </summary>
        private System.Windows.Forms.CheckedListBox lstFiliais;
        private System.Windows.Forms.Button btnProximo;
        private System.Windows.Forms.Button btnVoltar;
        private System.Windows.Forms.GroupBox grpNavigator;
        private System.Windows.Forms.Label lblPages;
        private System.Windows.Forms.Button btnLast;
        private System.Windows.Forms.Button btnFirst;
        private System.Windows.Forms.DataGridViewImageColumn dataGridViewImageColumn2;
        private System.Windows.Forms.Button btnContPendpLoja;
        /// <summary>
        /// These status labels live in statusStrip1; their Text can be set at any time, but only
        /// from the thread that owns the form.
        /// </summary>
        private System.Windows.Forms.ToolStripStatusLabel lblServicoWS;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel2;
        private System.Windows.Forms.ToolStripStatusLabel Status_WSLinearArqs;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.TabPage tabADM;
        private System.Windows.Forms.TextBox txtNFCeF;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.GroupBox grpFiltroIntegracao;
        private System.Windows.Forms.DataGridView dtgIntegracao;
        private System.Windows.Forms.Button button10;
        private System.Windows.Forms.ComboBox cboNome_int;
        private System.Windows.Forms.Label label25;
        private System.Windows.Forms.ComboBox cboOrigem_int;
        private System.Windows.Forms.TextBox txtIDOrigem_int;
        private System.Windows.Forms.Label label22;
        private System.Windows.Forms.Label label23;
        private System.Windows.Forms.Label label24;
        private System.Windows.Forms.ComboBox cboFilial_int;
        private System.Windows.Forms.Label label20;
        private System.Windows.Forms.DateTimePicker dtFinal_int;
        private System.Windows.Forms.Label label21;
        private System.Windows.Forms.DateTimePicker dtIncio_int;
        private System.Windows.Forms.CheckBox chkEntreDatas_int;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_id;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_status;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_data;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_hora;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_filial;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_origem;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_idOrigem;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_NomeItengracao;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_retorno;
        /// <summary>
        /// A button column has no click event of its own. Clicks reach the grid's CellContentClick
        /// or CellClick with a column and row index, and a header click arrives with RowIndex -1,
        /// which a handler has to skip before indexing Rows.
        /// </summary>
        private System.Windows.Forms.DataGridViewButtonColumn retorno_btn;
        private System.Windows.Forms.DataGridViewButtonColumn int_url_btn;
        private System.Windows.Forms.DataGridViewButtonColumn int_payload_btn;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_url;
        private System.Windows.Forms.DataGridViewTextBoxColumn int_payload;
        private System.Windows.Forms.Button button12;
        private System.Windows.Forms.Button btnAbrirPastaPainel;
        private System.Windows.Forms.CheckBox chkPendGED;
        private System.Windows.Forms.ToolStripMenuItem validarNFCeEmRejeiçãoToolStripMenuItem;
        private System.Windows.Forms.Button btnAbrirPastaAPI;
        private System.Windows.Forms.Button btnAbrirPastaLogsAPI;
        private System.Windows.Forms.CheckedListBox chkLogCFe;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Button btnChaves;
        private System.Windows.Forms.TextBox txtPathFile;
        private System.Windows.Forms.Label label29;
        private System.Windows.Forms.DataGridView dtgLoteChaves;
        /// <summary>
        /// FileName is only meaningful after ShowDialog returns DialogResult.OK; with Multiselect
        /// off it holds a single full path.
        /// </summary>
        private System.Windows.Forms.OpenFileDialog DlgAbrir;
        private System.Windows.Forms.Panel panel1;
        /// <summary>
        /// Public like tbPages, so other classes can change its pages; a page belongs to at most
        /// one TabControl at a time.
        /// </summary>
        public System.Windows.Forms.TabControl tbUtil;
        private System.Windows.Forms.TabPage tbXMLFaltante;
        private System.Windows.Forms.TabPage tbManutTrib;
        private System.Windows.Forms.GroupBox grdManut;
        private System.Windows.Forms.DataGridView DtgItens;
        private System.Windows.Forms.DateTimePicker dtIniTrib;
        private System.Windows.Forms.Label label27;
        private System.Windows.Forms.Label label28;
        private System.Windows.Forms.Label label30;
        private System.Windows.Forms.DateTimePicker dtFimTrib;
        private System.Windows.Forms.Button btnGerarXMLs;
        private System.Windows.Forms.Button btnAtualizar;
        private System.Windows.Forms.Button btnPesquisarTrib;
        private System.Windows.Forms.ComboBox cboFilialTrib;
        private System.Windows.Forms.TextBox txtCodProd;
        private System.Windows.Forms.Label label31;
        private System.Windows.Forms.GroupBox grdAtu;
        private System.Windows.Forms.ToolStripStatusLabel tsProcContPend;
        private System.Windows.Forms.DataGridViewTextBoxColumn codprod;
        private System.Windows.Forms.DataGridViewTextBoxColumn descricao;
        private System.Windows.Forms.DataGridViewTextBoxColumn tributolog;
        /// <summary>
        /// A combo cell whose Value is not among its column's Items, or among the entries of its
        /// DataSource, raises the grid's DataError event when drawn. Without a DataError handler,
        /// the grid shows its default error dialog.
        /// </summary>
        private System.Windows.Forms.DataGridViewComboBoxColumn tributo;
        private System.Windows.Forms.Button btnProcPendMysql;
        /// <summary>
        /// Declared as a TabPage despite its chk prefix, so it has no Checked property.
        /// </summary>
        private System.Windows.Forms.TabPage chkProcDivergencia;
        private System.Windows.Forms.GroupBox groupBox6;
        private System.Windows.Forms.CheckedListBox chkProcCaixas;
        private System.Windows.Forms.GroupBox gbProcRegistros;
        private System.Windows.Forms.Button btnProcProcessar;
        private System.Windows.Forms.ComboBox cboFilialProc;
        private System.Windows.Forms.DataGridView grdProc;
        private System.Windows.Forms.DateTimePicker dtProcInicio;
        private System.Windows.Forms.Label label33;
        private System.Windows.Forms.Label label34;
        private System.Windows.Forms.Label label35;
        private System.Windows.Forms.DateTimePicker dtProcFinal;
        private System.Windows.Forms.CheckBox chkProcDivStatus;
        private System.Windows.Forms.CheckBox chkProcPendTrans;
        private System.Windows.Forms.CheckBox chkProcContTrans;
        private System.Windows.Forms.CheckBox chkProcDivValor;
        private System.Windows.Forms.CheckBox chkProcFaltLogCFe;
        private System.Windows.Forms.CheckBox chkProcFaltWSArqs;
        private System.Windows.Forms.CheckBox chkProcTodosCaixas;
        private System.Windows.Forms.Label label32;
        private System.Windows.Forms.GroupBox gbFiltros;
        private System.Windows.Forms.Label label37;
        private System.Windows.Forms.Label label39;
        private System.Windows.Forms.Label label38;
        private System.Windows.Forms.Label lblProcTotalNaoCorrigido;
        private System.Windows.Forms.Label lblProcTotalCorrigido;
        private System.Windows.Forms.Label lblProcTotal;
        private System.Windows.Forms.Button btnProcPesquisar;
        private System.Windows.Forms.CheckBox chkProcAtu;
        private System.Windows.Forms.CheckBox chkProcNaoProc;
        private System.Windows.Forms.Label lblProcUltReg;
        private System.Windows.Forms.Label label40;
        private System.Windows.Forms.CheckBox chkProcContFalt;
        private System.Windows.Forms.Label label41;
        private System.Windows.Forms.CheckBox chkProcChaveDup;
        private System.Windows.Forms.Label label42;
        /// <summary>
        /// Holds the number only as text. Empty or non-numeric input has to be dealt with when it
        /// is parsed: int.TryParse on "abc" returns false and gives 0.
        /// </summary>
        private System.Windows.Forms.TextBox txtProcLimite;
        private System.Windows.Forms.PictureBox picDesativadoEngrenagem;
        private System.Windows.Forms.PictureBox picAtivadoEngrenagem;
        private System.Windows.Forms.GroupBox groupBox8;
        private System.Windows.Forms.TextBox txtProcRetorno;
        private System.Windows.Forms.Label label43;
        private System.Windows.Forms.Label lblProcStatus;
        private System.Windows.Forms.PictureBox picDesativado;
        private System.Windows.Forms.Panel panelProc;
        private System.Windows.Forms.Label label44;
        /// <summary>
        /// A single CheckBox despite its name; the list of branches with check boxes is lstFiliais,
        /// a CheckedListBox.
        /// </summary>
        private System.Windows.Forms.CheckBox chklstFiliais;
        private System.Windows.Forms.CheckBox chkFiltroData;
        private System.Windows.Forms.GroupBox gbPesquisa;
        private System.Windows.Forms.ComboBox cboTipoExec;
        private System.Windows.Forms.Label label36;
        private System.Windows.Forms.TextBox txtCodRej;
        private System.Windows.Forms.Label label45;
        private System.Windows.Forms.CheckBox chkProcStatusRej;
        private System.Windows.Forms.CheckBox chkProcDivXMLEmpresa;
        /// <summary>
        /// Radio buttons that share a parent container uncheck one another automatically; optInut,
        /// optPendente and optFaltaLog exclude each other only if they share a parent.
        /// </summary>
        private System.Windows.Forms.RadioButton optInut;
        private System.Windows.Forms.RadioButton optPendente;
        private System.Windows.Forms.ComboBox cboFilialXMLFaltante;
        private System.Windows.Forms.Label lblFilialXML;
        private System.Windows.Forms.GroupBox grpInut;
        private System.Windows.Forms.CheckBox chkProcRVSemNFCe;
        private System.Windows.Forms.CheckBox chkProcDuplicidade;
        private System.Windows.Forms.CheckBox chkProcDataIncorreta;
        private System.Windows.Forms.CheckBox chkProcTodos;
        private System.Windows.Forms.CheckBox chkRemoverInut;
        private System.Windows.Forms.DateTimePicker dtDataInicioInut;
        private System.Windows.Forms.Label label47;
        private System.Windows.Forms.Label label48;
        private System.Windows.Forms.DateTimePicker dtDataFinalInut;
        private System.Windows.Forms.Label label49;
        private System.Windows.Forms.GroupBox grpdataInut;
        private System.Windows.Forms.TabPage tbProcessamentos;
        private System.Windows.Forms.Panel panelProcessamentos;
        private System.Windows.Forms.GroupBox gbProcessamentos;
        private System.Windows.Forms.Button btnProcExecutar;
        private System.Windows.Forms.TextBox txtRetornoProc;
        private System.Windows.Forms.Label label50;
        private System.Windows.Forms.ComboBox cboProcTipos;
        private System.Windows.Forms.Label label51;
        private System.Windows.Forms.ComboBox cboProcFilial;
        private System.Windows.Forms.Label lblFilial;
        private System.Windows.Forms.TabPage tbTestes;
        private System.Windows.Forms.GroupBox groupBox7;
        private System.Windows.Forms.GroupBox groupBox9;
        private System.Windows.Forms.TextBox txtClient_id;
        private System.Windows.Forms.Label label55;
        private System.Windows.Forms.TextBox txtApiKey;
        private System.Windows.Forms.TextBox txtClient_secret;
        private System.Windows.Forms.Label label53;
        private System.Windows.Forms.Label label54;
        private System.Windows.Forms.Button btnConsContrato;
        private System.Windows.Forms.Button btnAtivarContrato;
        private System.Windows.Forms.Button btnIncluirLoja;
        private System.Windows.Forms.Button btnEditarLoja;
        private System.Windows.Forms.Button btnTransfLoja;
        private System.Windows.Forms.Button btnDelLoja;
        private System.Windows.Forms.Button btnConsultarLoja;
        private System.Windows.Forms.Button btnincluirCaixa;
        private System.Windows.Forms.Button btnEditarCaixa;
        private System.Windows.Forms.Button btnExcluirCaixa;
        private System.Windows.Forms.Button btnQrCode;
        private System.Windows.Forms.Button button6;
        private System.Windows.Forms.Button btnInfoCaixa;
        private System.Windows.Forms.Button button7;
        private System.Windows.Forms.RadioButton optFaltaLog;
        private System.Windows.Forms.Button btnIncluirPedido;
        private System.Windows.Forms.Button btnInfoPedido;
        private System.Windows.Forms.Button btnConfirmarPedido;
        private System.Windows.Forms.Button btnPedidoCancelar;
        private System.Windows.Forms.Button btnTransacaoEstorno;
        private System.Windows.Forms.Button btnInfoTrans;
        private System.Windows.Forms.Button button11;
        private System.Windows.Forms.Button btnLiquidaCliente;
        private System.Windows.Forms.Button button13;
        private System.Windows.Forms.Button btnLiquidaLote;
        private System.Windows.Forms.Button btnProcProtGed;
        private System.Windows.Forms.GroupBox gbProcData;
        private System.Windows.Forms.Label label56;
        private System.Windows.Forms.DateTimePicker dtProcInicial;
        private System.Windows.Forms.DateTimePicker dtProcFim;
        private System.Windows.Forms.Label label57;
        private System.Windows.Forms.Button btnProc526;
        private System.Windows.Forms.GroupBox groupBox10;
        /// <summary>
        /// rbRecArquivos and rbProcRegistros exclude each other only while they share a parent
        /// container; in different containers both could be checked at once.
        /// </summary>
        private System.Windows.Forms.RadioButton rbRecArquivos;
        private System.Windows.Forms.RadioButton rbProcRegistros;
        private System.Windows.Forms.GroupBox gbRecriarArquivos;
        private System.Windows.Forms.ComboBox cboRecTipoArquivo;
        private System.Windows.Forms.Label label58;
        private System.Windows.Forms.ComboBox cboRecTipoConsulta;
        private System.Windows.Forms.Label label59;
        private System.Windows.Forms.GroupBox gbRecIntervalo;
        /// <summary>
        /// The two range bounds are plain text boxes, so nothing in the control stops a final
        /// number smaller than the initial one; for example 50 to 10 has to be caught when the
        /// values are read.
        /// </summary>
        private System.Windows.Forms.TextBox txtRecNumFinal;
        private System.Windows.Forms.TextBox txtRecNumInicial;
        private System.Windows.Forms.Label label61;
        private System.Windows.Forms.Label label60;
        private System.Windows.Forms.CheckBox chkRecIntervalo;
        private System.Windows.Forms.Label label62;
        private System.Windows.Forms.Label label63;
        private System.Windows.Forms.Label lblProcTotalPendente;
        private System.Windows.Forms.Label label64;
        private System.Windows.Forms.ComboBox cboFilialCaixaAtivos;
        private System.Windows.Forms.GroupBox grpLegendas;
        private System.Windows.Forms.GroupBox grpValidade;
        private System.Windows.Forms.Label label68;
        private System.Windows.Forms.Label label67;
        private System.Windows.Forms.Label label66;
        private System.Windows.Forms.GroupBox grpCSC;
        private System.Windows.Forms.Label label65;
        private System.Windows.Forms.Label label52;
        private System.Windows.Forms.TabControl tabConfiguracao;
        private System.Windows.Forms.TabPage tabConfigGeral;
        private System.Windows.Forms.TabPage tabConfigEmpresa;
        private System.Windows.Forms.DataGridView grdConfigEmpresa;
        private System.Windows.Forms.Label label69;
        private System.Windows.Forms.Label label70;
        /// <summary>
        /// Inside this class, the bare name Label in an expression means this column, not the
        /// control type; that is why the label fields here spell System.Windows.Forms.Label in
        /// full.
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn Label;
        private System.Windows.Forms.DataGridViewTextBoxColumn Valor;
        private System.Windows.Forms.DataGridViewTextBoxColumn empID;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private System.Windows.Forms.CheckBox chkProcXMLCancRVEfetivo;
        private System.Windows.Forms.CheckBox chkProcXMLEfetivoRVCancelado;
        private System.Windows.Forms.PictureBox pctAlertaCont;
        private System.Windows.Forms.PictureBox pctWarningGeneric;
        /// <summary>
        /// This field and the controls below it, up to cboDevolucaoCaixa, are public except
        /// chkDevolucaoTodos, so code outside the form can read and change them. As with any
        /// control, access from a thread other than the one that created it must go through Invoke
        /// or BeginInvoke.
        /// </summary>
        public System.Windows.Forms.TabPage tbImportacaoColetor;
        public System.Windows.Forms.Panel panelDevolucaoRegistros;
        public System.Windows.Forms.GroupBox gbDevolucaoFiltros;
        /// <summary>
        /// Public like the rest of this group; any class holding the form can change its rows or
        /// DataSource directly.
        /// </summary>
        public System.Windows.Forms.DataGridView dgImportacaoColetor;
        public System.Windows.Forms.Label lblDevolucaoCaixa;
        public System.Windows.Forms.DateTimePicker dtDevolucaoData;
        public System.Windows.Forms.Label label74;
        public System.Windows.Forms.ComboBox cboDevolucaoFilial;
        public System.Windows.Forms.TextBox txtDevolucaoRV;
        public System.Windows.Forms.Label lblDevolucaoRV;
        public System.Windows.Forms.Label lblDevolucaoData;
        public System.Windows.Forms.Button btnDevolucaoExcluir;
        public System.Windows.Forms.Button cmdDevolucaoIncluir;
        public System.Windows.Forms.Button btnDevolucaoSelecionar;
        public System.Windows.Forms.Button btnDevolucaoExecutar;
        public System.Windows.Forms.CheckBox chkDevolucaoAtu;
        private System.Windows.Forms.CheckBox chkDevolucaoTodos;
        public System.Windows.Forms.ComboBox cboDevolucaoCaixa;
        /// <summary>
        /// Read-only: a click toggles it once, in dgDevolucaoRegistros_MouseClick.
        /// </summary>
        private System.Windows.Forms.DataGridViewCheckBoxColumn devolucaoSelecionado;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoFilial;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoData;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoCaixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoRV;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoValorTotal;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoCodigoColeta;
        private System.Windows.Forms.DataGridViewTextBoxColumn devolucaoSituacao;
        public System.Windows.Forms.Button btnDevolucaoNovo;
        private System.Windows.Forms.Label lblProcCaixas;
        /// <summary>
        /// A check box cell's new value is not committed until the cell leaves edit mode.
        /// </summary>
        private System.Windows.Forms.DataGridViewCheckBoxColumn selecionados;
        private System.Windows.Forms.DataGridViewImageColumn imgGED;
        private System.Windows.Forms.DataGridViewImageColumn check_rx;
        private System.Windows.Forms.DataGridViewTextBoxColumn data;
        private System.Windows.Forms.DataGridViewTextBoxColumn hora;
        private System.Windows.Forms.DataGridViewTextBoxColumn Recebido;
        private System.Windows.Forms.DataGridViewTextBoxColumn Statusreg;
        private System.Windows.Forms.DataGridViewTextBoxColumn StatusCFe;
        private System.Windows.Forms.DataGridViewTextBoxColumn Caixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn RV;
        private System.Windows.Forms.DataGridViewTextBoxColumn NumNFCe;
        private System.Windows.Forms.DataGridViewTextBoxColumn modelo;
        private System.Windows.Forms.DataGridViewTextBoxColumn Serie;
        private System.Windows.Forms.DataGridViewTextBoxColumn Filial;
        private System.Windows.Forms.DataGridViewTextBoxColumn cpfcnpj;
        private System.Windows.Forms.DataGridViewTextBoxColumn vlrNFCe;
        private System.Windows.Forms.DataGridViewTextBoxColumn tipo_arq;
        private System.Windows.Forms.DataGridViewTextBoxColumn chavefe;
        private System.Windows.Forms.DataGridViewTextBoxColumn cstat;
        private System.Windows.Forms.DataGridViewTextBoxColumn protocolo;
        private System.Windows.Forms.DataGridViewTextBoxColumn xMotivo;
        private System.Windows.Forms.DataGridViewTextBoxColumn status_arq;
        private System.Windows.Forms.DataGridViewTextBoxColumn qtdrej;
        private System.Windows.Forms.DataGridViewTextBoxColumn protocoloaut;
        private System.Windows.Forms.DataGridViewTextBoxColumn id;
        private System.Windows.Forms.DataGridViewTextBoxColumn nfeDevol;
        /// <summary>
        /// Like any check box column without ThreeState, a cell's value is normally a bool, but a
        /// cell that was never set can still return null, so reading it needs a null check before
        /// the cast.
        /// </summary>
        private System.Windows.Forms.DataGridViewCheckBoxColumn ProcStatus;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcFilial;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcData;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcCaixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcSerie;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcNFCe;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcRV;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataProc;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcTipoProc;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcProcessamento;
        private System.Windows.Forms.DataGridViewTextBoxColumn TipoExec;
        private System.Windows.Forms.DataGridViewTextBoxColumn CodRej;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProcSituacao;
        private System.Windows.Forms.TabPage tbInutilizacao;
        private System.Windows.Forms.GroupBox grpSaltos;
        private System.Windows.Forms.Label lblSaltosTotal;
        private System.Windows.Forms.Label label46;
        private System.Windows.Forms.CheckBox chkSelTodos;
        private System.Windows.Forms.Button btnRecriarSelecionados;
        private System.Windows.Forms.Button btnInutTodos;
        private System.Windows.Forms.Label label26;
        private System.Windows.Forms.ComboBox cboFilialLacunas;
        private System.Windows.Forms.Button button9;
        private System.Windows.Forms.DataGridView dtgSaltos;
        private System.Windows.Forms.DataGridViewCheckBoxColumn chkSel;
        private System.Windows.Forms.DataGridViewTextBoxColumn filiallacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn caixalacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn serielacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn iniciolacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn finallacuna;
        /// <summary>
        /// Clicks arrive through the grid's cell events. A button cell shows its own Value as the
        /// caption unless UseColumnTextForButtonValue is true, in which case every cell shows the
        /// column's Text.
        /// </summary>
        private System.Windows.Forms.DataGridViewButtonColumn btnInutFaixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn nprot;
        private System.Windows.Forms.DateTimePicker dtMes;
        private System.Windows.Forms.TabPage tbExportacao;
        private System.Windows.Forms.GroupBox gpExportacaoXML;
        private System.Windows.Forms.Panel panelExportXML;
        private System.Windows.Forms.Button btnExecutarExp;
        private System.Windows.Forms.CheckBox chkTodosExp;
        private System.Windows.Forms.Label lblRegistrosExp;
        private System.Windows.Forms.GroupBox grbNavegacaoExp;
        private System.Windows.Forms.Label lblPagesExp;
        private System.Windows.Forms.Button btnUltimoExp;
        private System.Windows.Forms.Button btnPrimeiroExp;
        private System.Windows.Forms.Button btnAnteriorExp;
        private System.Windows.Forms.Button btnProximoExp;
        private System.Windows.Forms.DataGridView dtgExportacaoXML;
        private System.Windows.Forms.GroupBox gbFiltroExportacaoXML;
        private System.Windows.Forms.Button btnExportarXML2;
        private System.Windows.Forms.Button btnPesquisarExp;
        private System.Windows.Forms.ComboBox cboFilialExp;
        private System.Windows.Forms.DateTimePicker dtInicialExp;
        private System.Windows.Forms.Label label71;
        private System.Windows.Forms.Label label72;
        private System.Windows.Forms.Label label75;
        /// <summary>
        /// A separate picker from dtExportInutDataFim declared below; the two have similar names
        /// but are two distinct controls with independent values.
        /// </summary>
        private System.Windows.Forms.DateTimePicker dtExportInutDataFinal;
        private System.Windows.Forms.GroupBox gbExpXMLInutilizacao;
        private System.Windows.Forms.DataGridView dgExportInut;
        private System.Windows.Forms.Button btnExportInut;
        private System.Windows.Forms.Button btnExportInutPesquisar;
        private System.Windows.Forms.ComboBox cboExportInutFilial;
        private System.Windows.Forms.DateTimePicker dtExportInutDataInicial;
        private System.Windows.Forms.Label lblDataInicioExpInut;
        private System.Windows.Forms.Label label76;
        private System.Windows.Forms.Label lblDataFimExpInut;
        private System.Windows.Forms.CheckBox chkTodosExpInut;
        private System.Windows.Forms.DateTimePicker dtExportInutDataFim;
        private System.Windows.Forms.DateTimePicker dtFinalExp;
        private System.Windows.Forms.Label lblRegistrosExpInut;
        /// <summary>
        /// Separate from ExpSelecaoInut in dgExportInut: ticking rows in one export grid has no
        /// effect on the other.
        /// </summary>
        private System.Windows.Forms.DataGridViewCheckBoxColumn ExpSelecao;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpData;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpFilial;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpSerie;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpCaixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNRV;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpStatus;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNFCeInicial;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNFCeFinal;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpModelo;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpProtocolo;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpChave;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipo;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipoDados;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipoArq;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpCstat;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpId;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpProtocoloAut;
        private System.Windows.Forms.CheckBox chkProcCont539NaoRemovido;
        private System.Windows.Forms.DataGridViewTextBoxColumn chavenfe;
        private System.Windows.Forms.DataGridViewTextBoxColumn num_nfce;
        private System.Windows.Forms.DataGridViewTextBoxColumn nrv;
        private System.Windows.Forms.DataGridViewTextBoxColumn nserie;
        private System.Windows.Forms.DataGridViewTextBoxColumn nfce_cont;
        /// <summary>
        /// An image column; a null value shows the grid's error image unless NullValue is set, as
        /// with the other image columns here.
        /// </summary>
        private System.Windows.Forms.DataGridViewImageColumn status;
        private System.Windows.Forms.GroupBox groupBox11;
        private System.Windows.Forms.Label label90;
        private System.Windows.Forms.Button button16;
        private System.Windows.Forms.Panel PanelAnalitico;
        private System.Windows.Forms.TabControl tabPainelAnalitico;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
        private System.Windows.Forms.DataVisualization.Charting.Chart grafWSFaixaHora;
        private System.Windows.Forms.DataVisualization.Charting.Chart grafVendasFilial;
        private System.Windows.Forms.DateTimePicker dtInicioAnalitico;
        private System.Windows.Forms.Button btnPesquisarAnalitico;
        private System.Windows.Forms.Label label78;
        private System.Windows.Forms.ComboBox cboFilialAnalitico;
        private System.Windows.Forms.Label label80;
        private System.Windows.Forms.Label label87;
        private System.Windows.Forms.DateTimePicker dtFimAnalitico;
        private System.Windows.Forms.Button button15;
        private System.Windows.Forms.TextBox txtExportInutNumFIn;
        private System.Windows.Forms.TextBox txtExportInutNumIni;
        private System.Windows.Forms.TextBox txtExportInutSerie;
        private System.Windows.Forms.Label label79;
        private System.Windows.Forms.Label label81;
        private System.Windows.Forms.Label label82;
        private System.Windows.Forms.TextBox txtNumFinExp;
        private System.Windows.Forms.TextBox txtNumIniExp;
        private System.Windows.Forms.TextBox txtSerieExp;
        private System.Windows.Forms.Label label83;
        private System.Windows.Forms.Label label84;
        private System.Windows.Forms.Label label85;
        private System.Windows.Forms.CheckBox chkFiltrosExtrasExp;
        private System.Windows.Forms.GroupBox gbFiltrosExtrasExp;
        /// <summary>
        /// Each pair of items with the same name stem, with and without a trailing 1, is two
        /// separate instances. A ToolStripItem belongs to one owner at a time, and adding it to a
        /// second menu removes it from the first, so offering the same command in two menus takes
        /// two items.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem recriarRVPDVToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem recriarRVPDVToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem recriarXMLPDVToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem recriarXMLPDVToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem reprocessarRVToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem reprocessarRVToolStripMenuItem1;
        private System.Windows.Forms.Button btnStatusSefazMonitoramento;
        private System.Windows.Forms.CheckBox chkMesSalto;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_filial;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_razao;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_nomeFantasia;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_cnpj;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_UF;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_csc;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_idtoken;
        private System.Windows.Forms.DataGridViewTextBoxColumn g_validade;
        /// <summary>
        /// Both g_status and g_SGRConfig are button columns, so their clicks arrive through the
        /// grid's cell events with the column index telling them apart.
        /// </summary>
        private System.Windows.Forms.DataGridViewButtonColumn g_status;
        private System.Windows.Forms.DataGridViewButtonColumn g_SGRConfig;
        private System.Windows.Forms.TabPage pagLinearTransportador;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.TextBox txtIdentificadorTransp;
        private System.Windows.Forms.CheckBox chkHabilitarTodosTransp;
        private System.Windows.Forms.GroupBox gpbLinearTransportador;
        private System.Windows.Forms.CheckBox chkTransportadorHabilitado;
        private System.Windows.Forms.Button btnSalvarConfigTransportador;
        private System.Windows.Forms.Button btnExibirTelaTransportador;
        private System.Windows.Forms.PictureBox ptbLinearTransportador;
        private System.Windows.Forms.Label lblReinicializacaoTransportador;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label lblProgressExpInut;
        /// <summary>
        /// A plain ProgressBar rejects a Value outside Minimum and Maximum with
        /// ArgumentOutOfRangeException; with the default range of 0 to 100, 3 of 12 items done is
        /// shown as 3 * 100 / 12 = 25.
        /// </summary>
        private System.Windows.Forms.ProgressBar pgbExpInut;
        /// <summary>
        /// A CheckedListBox, unlike chkFilial just below, which is a single CheckBox.
        /// </summary>
        private System.Windows.Forms.CheckedListBox chkFilialList;
        private System.Windows.Forms.CheckBox chkFilial;
        private System.Windows.Forms.Button btnCancelProcessar;
        private System.Windows.Forms.DataGridViewCheckBoxColumn ExpSelecaoInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpDataInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpFilialInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpSerieInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpCaixaInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNRVInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpStatusInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNFCeInicialInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpNFCeFinalInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpModeloInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpProtocoloInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpChaveInut;
        /// <summary>
        /// The image columns of dgExportInut also draw the error image for null values unless
        /// NullValue is set.
        /// </summary>
        private System.Windows.Forms.DataGridViewImageColumn ExpExportado;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipoInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipoDadosInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpTipoArqInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpCstatInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpIdInut;
        private System.Windows.Forms.DataGridViewTextBoxColumn ExpProtocoloAutInut;
        private System.Windows.Forms.DataGridViewImageColumn ExpStatusGEDInut;
        /// <summary>
        /// Each check box in this group holds its own Checked state, and none of them excludes
        /// another.
        /// </summary>
        private System.Windows.Forms.GroupBox gbSalvarLogs;
        private System.Windows.Forms.CheckBox checkCyteDor;
        private System.Windows.Forms.CheckBox checkNFCe;
        private System.Windows.Forms.CheckBox checkClientes;
        private System.Windows.Forms.CheckBox checkOpr;
        private System.Windows.Forms.CheckBox checkPluPromo;
        private System.Windows.Forms.CheckBox checkPlu;
        private System.Windows.Forms.CheckBox checkCFe;
        private System.Windows.Forms.CheckBox checkLogsWS;
        private System.Windows.Forms.CheckBox checkClisitef;
        private System.Windows.Forms.CheckBox checkTF;
        private System.Windows.Forms.CheckBox checkRV;
        private System.Windows.Forms.CheckBox checkSelfPDV;
        private System.Windows.Forms.CheckBox checkTeclado;
        private System.Windows.Forms.CheckBox checkPDVBeltaro;
        private System.Windows.Forms.CheckBox checkVelleTo;
        /// <summary>
        /// A RadioButton with AutoCheck on cannot be unchecked by clicking it again; it clears only
        /// when another radio button in the same parent container is checked or when code sets
        /// Checked to false.
        /// </summary>
        private System.Windows.Forms.RadioButton rbSalvarLogsPdv;
        private System.Windows.Forms.Label lblRV;
        /// <summary>
        /// Its Text is a string and never null; an empty box reads as an empty string.
        /// </summary>
        private System.Windows.Forms.TextBox txtNrv;
    }
}
