using System.Windows.Forms;

namespace CydeRo.Forms
{
    partial class AnaliseDeVendas
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Label lblFilial;
        private System.Windows.Forms.ComboBox cmbFilial;
        private System.Windows.Forms.Label lblCaixa;
        private System.Windows.Forms.CheckedListBox clbCaixa;
        private System.Windows.Forms.Label lblDe;
        private System.Windows.Forms.DateTimePicker dtpDe;
        private System.Windows.Forms.Label lblAte;
        private System.Windows.Forms.DateTimePicker dtpAte;
        private System.Windows.Forms.CheckBox chkPendenteManutencao;
        private System.Windows.Forms.CheckBox chkTodosExibicao;
        private System.Windows.Forms.CheckBox chkCancelado;
        private System.Windows.Forms.CheckBox chkSemRelacionado;
        private System.Windows.Forms.CheckBox chkDivergenciaTotal;        
        private System.Windows.Forms.CheckBox chkInutilizados;
        private System.Windows.Forms.CheckBox chkNFCeEntradaDevolucao;
        private System.Windows.Forms.CheckBox chkRejeitados;
        private System.Windows.Forms.Button btnPesquisar;
        private System.Windows.Forms.Button btnSair;

        private Panel pnlExibicao;
        private Label lblExibicaoLegenda;       
        private DataGridView dgvAnalisesDiaria;
        private Label lblAnalisesDiaria;
        private DataGridView dgvAnaliseCFeNFCeVersusRV;
        private Label lblAnaliseCFeNFCeVersusRV;
        private Label lblTotalizacao;
        private TextBox txtTotalizacao;
        private Label lblEntradaDevolucao;
        private TextBox txtEntradaDevolucao;
        private Label lblLiquido;
        private TextBox txtLiquido;

        private Label lblTotalizacaoDetalhes;
        private TextBox txtTotalizacaoDetalhes;

        private Button btnImprimir;

        private Label label1;
        private Panel panel1;
        private Panel panel2;
        private Panel panel3;
        private Label label2;
        private Label label3;
        private Panel panel4;
        private ContextMenuStrip ctxMenuDetalhesRegistro;
        private CheckBox chkEfetivos;
        private CheckBox chkTodosManutencao;
        private Panel pnlAguarde;
        private Label lblAguarde;
        private PictureBox ptbAguardeGif;
        private Carregamento _carregamento = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Forms.AnaliseDeVendas));
            this.lblFilial = new System.Windows.Forms.Label();
            this.cmbFilial = new System.Windows.Forms.ComboBox();
            this.lblCaixa = new System.Windows.Forms.Label();
            this.clbCaixa = new System.Windows.Forms.CheckedListBox();
            this.lblDe = new System.Windows.Forms.Label();
            this.dtpDe = new System.Windows.Forms.DateTimePicker();
            this.lblAte = new System.Windows.Forms.Label();
            this.dtpAte = new System.Windows.Forms.DateTimePicker();
            this.chkPendenteManutencao = new System.Windows.Forms.CheckBox();
            this.chkTodosExibicao = new System.Windows.Forms.CheckBox();
            this.chkCancelado = new System.Windows.Forms.CheckBox();
            this.chkSemRelacionado = new System.Windows.Forms.CheckBox();
            this.chkDivergenciaTotal = new System.Windows.Forms.CheckBox();
            this.chkInutilizados = new System.Windows.Forms.CheckBox();
            this.chkNFCeEntradaDevolucao = new System.Windows.Forms.CheckBox();
            this.chkRejeitados = new System.Windows.Forms.CheckBox();
            this.btnPesquisar = new System.Windows.Forms.Button();
            this.btnSair = new System.Windows.Forms.Button();
            this.pnlExibicao = new System.Windows.Forms.Panel();
            this.lblExibicaoLegenda = new System.Windows.Forms.Label();
            this.dgvAnalisesDiaria = new System.Windows.Forms.DataGridView();
            this.lblAnalisesDiaria = new System.Windows.Forms.Label();
            this.dgvAnaliseCFeNFCeVersusRV = new System.Windows.Forms.DataGridView();
            this.lblAnaliseCFeNFCeVersusRV = new System.Windows.Forms.Label();
            this.lblTotalizacao = new System.Windows.Forms.Label();
            this.txtTotalizacao = new System.Windows.Forms.TextBox();
            this.lblEntradaDevolucao = new System.Windows.Forms.Label();
            this.txtEntradaDevolucao = new System.Windows.Forms.TextBox();
            this.lblLiquido = new System.Windows.Forms.Label();
            this.txtLiquido = new System.Windows.Forms.TextBox();
            this.lblTotalizacaoDetalhes = new System.Windows.Forms.Label();
            this.txtTotalizacaoDetalhes = new System.Windows.Forms.TextBox();
            this.btnImprimir = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.chkEfetivos = new System.Windows.Forms.CheckBox();
            this.panel3 = new System.Windows.Forms.Panel();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.panel4 = new System.Windows.Forms.Panel();
            this.ctxMenuDetalhesRegistro = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.chkTodosManutencao = new System.Windows.Forms.CheckBox();
            this.pnlAguarde = new System.Windows.Forms.Panel();
            this.ptbAguardeGif = new System.Windows.Forms.PictureBox();
            this.lblAguarde = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgvAnalisesDiaria)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvAnaliseCFeNFCeVersusRV)).BeginInit();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.pnlAguarde.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptbAguardeGif)).BeginInit();
            this.SuspendLayout();
            // 
            // lblFilial
            // 
            this.lblFilial.AutoSize = true;
            this.lblFilial.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblFilial.Location = new System.Drawing.Point(12, 25);
            this.lblFilial.Name = "lblFilial";
            this.lblFilial.Size = new System.Drawing.Size(33, 13);
            this.lblFilial.TabIndex = 0;
            this.lblFilial.Text = "Filial";
            // 
            // cmbFilial
            // 
            this.cmbFilial.BackColor = System.Drawing.Color.White;
            this.cmbFilial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbFilial.FormattingEnabled = true;
            this.cmbFilial.Location = new System.Drawing.Point(12, 41);
            this.cmbFilial.Name = "cmbFilial";
            this.cmbFilial.Size = new System.Drawing.Size(60, 21);
            this.cmbFilial.TabIndex = 1;
            this.cmbFilial.SelectedIndexChanged += new System.EventHandler(this.CmbFilial_SelectedIndexChanged);
            // 
            // lblCaixa
            // 
            this.lblCaixa.AutoSize = true;
            this.lblCaixa.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblCaixa.Location = new System.Drawing.Point(85, 25);
            this.lblCaixa.Name = "lblCaixa";
            this.lblCaixa.Size = new System.Drawing.Size(38, 13);
            this.lblCaixa.TabIndex = 2;
            this.lblCaixa.Text = "Caixa";
            // 
            // clbCaixa
            // 
            this.clbCaixa.BackColor = System.Drawing.Color.White;
            this.clbCaixa.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.clbCaixa.FormattingEnabled = true;
            this.clbCaixa.Location = new System.Drawing.Point(85, 41);
            this.clbCaixa.Name = "clbCaixa";
            this.clbCaixa.Size = new System.Drawing.Size(85, 32);
            this.clbCaixa.TabIndex = 3;
            this.clbCaixa.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.clbCaixa_ItemCheck);
            // 
            // lblDe
            // 
            this.lblDe.AutoSize = true;
            this.lblDe.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblDe.Location = new System.Drawing.Point(180, 25);
            this.lblDe.Name = "lblDe";
            this.lblDe.Size = new System.Drawing.Size(71, 13);
            this.lblDe.TabIndex = 4;
            this.lblDe.Text = "Data Início";
            // 
            // dtpDe
            // 
            this.dtpDe.CalendarMonthBackground = System.Drawing.Color.White;
            this.dtpDe.CustomFormat = "dd/MM/yy";
            this.dtpDe.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dtpDe.Location = new System.Drawing.Point(180, 41);
            this.dtpDe.Name = "dtpDe";
            this.dtpDe.Size = new System.Drawing.Size(80, 20);
            this.dtpDe.TabIndex = 5;
            // 
            // lblAte
            // 
            this.lblAte.AutoSize = true;
            this.lblAte.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAte.Location = new System.Drawing.Point(270, 25);
            this.lblAte.Name = "lblAte";
            this.lblAte.Size = new System.Drawing.Size(57, 13);
            this.lblAte.TabIndex = 6;
            this.lblAte.Text = "Data Fim";
            // 
            // dtpAte
            // 
            this.dtpAte.CalendarMonthBackground = System.Drawing.Color.White;
            this.dtpAte.CustomFormat = "dd/MM/yy";
            this.dtpAte.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dtpAte.Location = new System.Drawing.Point(270, 41);
            this.dtpAte.Name = "dtpAte";
            this.dtpAte.Size = new System.Drawing.Size(80, 20);
            this.dtpAte.TabIndex = 7;
            // 
            // chkPendenteManutencao
            // 
            this.chkPendenteManutencao.AutoSize = true;
            this.chkPendenteManutencao.BackColor = System.Drawing.Color.Transparent;
            this.chkPendenteManutencao.Location = new System.Drawing.Point(360, 17);
            this.chkPendenteManutencao.Name = "chkPendenteManutencao";
            this.chkPendenteManutencao.Size = new System.Drawing.Size(135, 17);
            this.chkPendenteManutencao.TabIndex = 8;
            this.chkPendenteManutencao.Text = "Pendente Manutenção";
            this.chkPendenteManutencao.UseVisualStyleBackColor = false;
            this.chkPendenteManutencao.CheckedChanged += new System.EventHandler(this.chkPendenteManutencao_CheckedChanged);
            // 
            // chkTodosExibicao
            // 
            this.chkTodosExibicao.AutoSize = true;
            this.chkTodosExibicao.Location = new System.Drawing.Point(651, 7);
            this.chkTodosExibicao.Name = "chkTodosExibicao";
            this.chkTodosExibicao.Size = new System.Drawing.Size(15, 14);
            this.chkTodosExibicao.TabIndex = 9;
            this.chkTodosExibicao.UseVisualStyleBackColor = false;
            this.chkTodosExibicao.CheckedChanged += new System.EventHandler(this.ChkTodos_CheckedChanged);
            // 
            // chkCancelado
            // 
            this.chkCancelado.AutoSize = true;
            this.chkCancelado.BackColor = System.Drawing.Color.White;
            this.chkCancelado.ForeColor = System.Drawing.Color.Red;
            this.chkCancelado.Location = new System.Drawing.Point(74, 3);
            this.chkCancelado.Name = "chkCancelado";
            this.chkCancelado.Size = new System.Drawing.Size(82, 17);
            this.chkCancelado.TabIndex = 10;
            this.chkCancelado.Text = "Cancelados";
            this.chkCancelado.UseVisualStyleBackColor = false;
            this.chkCancelado.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // chkSemRelacionado
            // 
            this.chkSemRelacionado.AutoSize = true;
            this.chkSemRelacionado.BackColor = System.Drawing.Color.White;
            this.chkSemRelacionado.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkSemRelacionado.Location = new System.Drawing.Point(3, 26);
            this.chkSemRelacionado.Name = "chkSemRelacionado";
            this.chkSemRelacionado.Size = new System.Drawing.Size(101, 17);
            this.chkSemRelacionado.TabIndex = 12;
            this.chkSemRelacionado.Text = "XML Faltante";
            this.chkSemRelacionado.UseVisualStyleBackColor = false;
            this.chkSemRelacionado.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // chkDivergenciaTotal
            // 
            this.chkDivergenciaTotal.AutoSize = true;
            this.chkDivergenciaTotal.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.chkDivergenciaTotal.ForeColor = System.Drawing.Color.White;
            this.chkDivergenciaTotal.Location = new System.Drawing.Point(3, 3);
            this.chkDivergenciaTotal.Name = "chkDivergenciaTotal";
            this.chkDivergenciaTotal.Size = new System.Drawing.Size(110, 17);
            this.chkDivergenciaTotal.TabIndex = 13;
            this.chkDivergenciaTotal.Text = "Divergência Total";
            this.chkDivergenciaTotal.UseVisualStyleBackColor = false;
            this.chkDivergenciaTotal.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // chkInutilizados
            // 
            this.chkInutilizados.AutoSize = true;
            this.chkInutilizados.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(192)))), ((int)(((byte)(0)))));
            this.chkInutilizados.ForeColor = System.Drawing.Color.Black;
            this.chkInutilizados.Location = new System.Drawing.Point(4, 26);
            this.chkInutilizados.Name = "chkInutilizados";
            this.chkInutilizados.Size = new System.Drawing.Size(78, 17);
            this.chkInutilizados.TabIndex = 16;
            this.chkInutilizados.Text = "Inutilizados";
            this.chkInutilizados.UseVisualStyleBackColor = false;
            this.chkInutilizados.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // chkNFCeEntradaDevolucao
            // 
            this.chkNFCeEntradaDevolucao.AutoSize = true;
            this.chkNFCeEntradaDevolucao.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.chkNFCeEntradaDevolucao.ForeColor = System.Drawing.Color.Black;
            this.chkNFCeEntradaDevolucao.Location = new System.Drawing.Point(88, 26);
            this.chkNFCeEntradaDevolucao.Name = "chkNFCeEntradaDevolucao";
            this.chkNFCeEntradaDevolucao.Size = new System.Drawing.Size(127, 17);
            this.chkNFCeEntradaDevolucao.TabIndex = 18;
            this.chkNFCeEntradaDevolucao.Text = "NFCe Entrada Devol.";
            this.chkNFCeEntradaDevolucao.UseVisualStyleBackColor = false;
            this.chkNFCeEntradaDevolucao.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // chkRejeitados
            // 
            this.chkRejeitados.AutoSize = true;
            this.chkRejeitados.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(128)))), ((int)(((byte)(128)))));
            this.chkRejeitados.ForeColor = System.Drawing.Color.Black;
            this.chkRejeitados.Location = new System.Drawing.Point(119, 3);
            this.chkRejeitados.Name = "chkRejeitados";
            this.chkRejeitados.Size = new System.Drawing.Size(76, 17);
            this.chkRejeitados.TabIndex = 19;
            this.chkRejeitados.Text = "Rejeitados";
            this.chkRejeitados.UseVisualStyleBackColor = false;
            this.chkRejeitados.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // btnPesquisar
            // 
            this.btnPesquisar.BackColor = System.Drawing.SystemColors.ActiveCaption;
            this.btnPesquisar.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPesquisar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnPesquisar.Location = new System.Drawing.Point(360, 40);
            this.btnPesquisar.Name = "btnPesquisar";
            this.btnPesquisar.Size = new System.Drawing.Size(75, 23);
            this.btnPesquisar.TabIndex = 16;
            this.btnPesquisar.Text = "Pesquisar";
            this.btnPesquisar.UseVisualStyleBackColor = false;
            this.btnPesquisar.Click += new System.EventHandler(this.BtnPesquisar_Click);
            // 
            // btnSair
            // 
            this.btnSair.BackColor = System.Drawing.Color.LightCoral;
            this.btnSair.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSair.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSair.Location = new System.Drawing.Point(441, 40);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(50, 23);
            this.btnSair.TabIndex = 17;
            this.btnSair.Text = "Sair";
            this.btnSair.UseVisualStyleBackColor = false;
            this.btnSair.Click += new System.EventHandler(this.BtnSair_Click);
            // 
            // pnlExibicao
            // 
            this.pnlExibicao.BackColor = System.Drawing.Color.LightSteelBlue;
            this.pnlExibicao.Location = new System.Drawing.Point(942, 146);
            this.pnlExibicao.Name = "pnlExibicao";
            this.pnlExibicao.Size = new System.Drawing.Size(130, 150);
            this.pnlExibicao.TabIndex = 18;
            this.pnlExibicao.Visible = false;
            // 
            // lblExibicaoLegenda
            // 
            this.lblExibicaoLegenda.AutoSize = true;
            this.lblExibicaoLegenda.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblExibicaoLegenda.Location = new System.Drawing.Point(512, 7);
            this.lblExibicaoLegenda.Name = "lblExibicaoLegenda";
            this.lblExibicaoLegenda.Size = new System.Drawing.Size(133, 13);
            this.lblExibicaoLegenda.TabIndex = 19;
            this.lblExibicaoLegenda.Text = "Informativo / Legenda";
            // 
            // dgvAnalisesDiaria
            // 
            this.dgvAnalisesDiaria.AllowUserToAddRows = false;
            this.dgvAnalisesDiaria.AllowUserToDeleteRows = false;
            this.dgvAnalisesDiaria.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.dgvAnalisesDiaria.BackgroundColor = System.Drawing.SystemColors.GradientActiveCaption;
            this.dgvAnalisesDiaria.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvAnalisesDiaria.Location = new System.Drawing.Point(12, 120);
            this.dgvAnalisesDiaria.Name = "dgvAnalisesDiaria";
            this.dgvAnalisesDiaria.ReadOnly = true;
            this.dgvAnalisesDiaria.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvAnalisesDiaria.Size = new System.Drawing.Size(480, 454);
            this.dgvAnalisesDiaria.TabIndex = 20;
            this.dgvAnalisesDiaria.SelectionChanged += new System.EventHandler(this.DgvAnalisesDiaria_SelectionChanged);
            // 
            // lblAnalisesDiaria
            // 
            this.lblAnalisesDiaria.BackColor = System.Drawing.Color.LightGreen;
            this.lblAnalisesDiaria.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblAnalisesDiaria.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAnalisesDiaria.ForeColor = System.Drawing.Color.Black;
            this.lblAnalisesDiaria.Location = new System.Drawing.Point(12, 99);
            this.lblAnalisesDiaria.Name = "lblAnalisesDiaria";
            this.lblAnalisesDiaria.Padding = new System.Windows.Forms.Padding(3);
            this.lblAnalisesDiaria.Size = new System.Drawing.Size(480, 19);
            this.lblAnalisesDiaria.TabIndex = 21;
            this.lblAnalisesDiaria.Text = "Análise Diária";
            this.lblAnalisesDiaria.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // dgvAnaliseCFeNFCeVersusRV
            // 
            this.dgvAnaliseCFeNFCeVersusRV.AllowUserToAddRows = false;
            this.dgvAnaliseCFeNFCeVersusRV.AllowUserToDeleteRows = false;
            this.dgvAnaliseCFeNFCeVersusRV.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvAnaliseCFeNFCeVersusRV.BackgroundColor = System.Drawing.SystemColors.GradientActiveCaption;
            this.dgvAnaliseCFeNFCeVersusRV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Transparent;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvAnaliseCFeNFCeVersusRV.DefaultCellStyle = dataGridViewCellStyle1;
            this.dgvAnaliseCFeNFCeVersusRV.Location = new System.Drawing.Point(510, 120);
            this.dgvAnaliseCFeNFCeVersusRV.Name = "dgvAnaliseCFeNFCeVersusRV";
            this.dgvAnaliseCFeNFCeVersusRV.ReadOnly = true;
            this.dgvAnaliseCFeNFCeVersusRV.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvAnaliseCFeNFCeVersusRV.Size = new System.Drawing.Size(562, 454);
            this.dgvAnaliseCFeNFCeVersusRV.TabIndex = 22;
            this.dgvAnaliseCFeNFCeVersusRV.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvAnaliseCFeNFCeVersusRV_CellClick);
            this.dgvAnaliseCFeNFCeVersusRV.SelectionChanged += new System.EventHandler(this.dgvAnaliseCFeNFCeVersusRV_SelectionChanged);
            this.dgvAnaliseCFeNFCeVersusRV.Leave += new System.EventHandler(this.dgvAnaliseCFeNFCeVersusRV_Leave);
            this.dgvAnaliseCFeNFCeVersusRV.MouseUp += new System.Windows.Forms.MouseEventHandler(this.dgvAnaliseCFeNFCeVersusRV_MouseUp);
            // 
            // lblAnaliseCFeNFCeVersusRV
            // 
            this.lblAnaliseCFeNFCeVersusRV.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblAnaliseCFeNFCeVersusRV.BackColor = System.Drawing.Color.LightBlue;
            this.lblAnaliseCFeNFCeVersusRV.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblAnaliseCFeNFCeVersusRV.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAnaliseCFeNFCeVersusRV.ForeColor = System.Drawing.Color.Black;
            this.lblAnaliseCFeNFCeVersusRV.Location = new System.Drawing.Point(510, 99);
            this.lblAnaliseCFeNFCeVersusRV.Name = "lblAnaliseCFeNFCeVersusRV";
            this.lblAnaliseCFeNFCeVersusRV.Padding = new System.Windows.Forms.Padding(3);
            this.lblAnaliseCFeNFCeVersusRV.Size = new System.Drawing.Size(562, 19);
            this.lblAnaliseCFeNFCeVersusRV.TabIndex = 23;
            this.lblAnaliseCFeNFCeVersusRV.Text = "Análise Detalhes NFCe";
            this.lblAnaliseCFeNFCeVersusRV.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblTotalizacao
            // 
            this.lblTotalizacao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lblTotalizacao.AutoSize = true;
            this.lblTotalizacao.Location = new System.Drawing.Point(318, 582);
            this.lblTotalizacao.Name = "lblTotalizacao";
            this.lblTotalizacao.Size = new System.Drawing.Size(65, 13);
            this.lblTotalizacao.TabIndex = 24;
            this.lblTotalizacao.Text = "Totalização:";
            // 
            // txtTotalizacao
            // 
            this.txtTotalizacao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.txtTotalizacao.BackColor = System.Drawing.Color.LightGreen;
            this.txtTotalizacao.Location = new System.Drawing.Point(391, 579);
            this.txtTotalizacao.Name = "txtTotalizacao";
            this.txtTotalizacao.ReadOnly = true;
            this.txtTotalizacao.Size = new System.Drawing.Size(100, 20);
            this.txtTotalizacao.TabIndex = 25;
            this.txtTotalizacao.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // lblEntradaDevolucao
            // 
            this.lblEntradaDevolucao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lblEntradaDevolucao.AutoSize = true;
            this.lblEntradaDevolucao.Location = new System.Drawing.Point(102, 582);
            this.lblEntradaDevolucao.Name = "lblEntradaDevolucao";
            this.lblEntradaDevolucao.Size = new System.Drawing.Size(102, 13);
            this.lblEntradaDevolucao.TabIndex = 26;
            this.lblEntradaDevolucao.Text = "Entrada Devolução:";
            // 
            // txtEntradaDevolucao
            // 
            this.txtEntradaDevolucao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.txtEntradaDevolucao.BackColor = System.Drawing.Color.Orange;
            this.txtEntradaDevolucao.Location = new System.Drawing.Point(212, 579);
            this.txtEntradaDevolucao.Name = "txtEntradaDevolucao";
            this.txtEntradaDevolucao.ReadOnly = true;
            this.txtEntradaDevolucao.Size = new System.Drawing.Size(100, 20);
            this.txtEntradaDevolucao.TabIndex = 27;
            this.txtEntradaDevolucao.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // lblLiquido
            // 
            this.lblLiquido.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lblLiquido.AutoSize = true;
            this.lblLiquido.Location = new System.Drawing.Point(340, 608);
            this.lblLiquido.Name = "lblLiquido";
            this.lblLiquido.Size = new System.Drawing.Size(46, 13);
            this.lblLiquido.TabIndex = 28;
            this.lblLiquido.Text = "Líquido:";
            // 
            // txtLiquido
            // 
            this.txtLiquido.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.txtLiquido.BackColor = System.Drawing.Color.LightBlue;
            this.txtLiquido.Location = new System.Drawing.Point(391, 605);
            this.txtLiquido.Name = "txtLiquido";
            this.txtLiquido.ReadOnly = true;
            this.txtLiquido.Size = new System.Drawing.Size(100, 20);
            this.txtLiquido.TabIndex = 29;
            this.txtLiquido.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // lblTotalizacaoDetalhes
            // 
            this.lblTotalizacaoDetalhes.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.lblTotalizacaoDetalhes.AutoSize = true;
            this.lblTotalizacaoDetalhes.Location = new System.Drawing.Point(779, 585);
            this.lblTotalizacaoDetalhes.Name = "lblTotalizacaoDetalhes";
            this.lblTotalizacaoDetalhes.Size = new System.Drawing.Size(65, 13);
            this.lblTotalizacaoDetalhes.TabIndex = 30;
            this.lblTotalizacaoDetalhes.Text = "Totalização:";
            // 
            // txtTotalizacaoDetalhes
            // 
            this.txtTotalizacaoDetalhes.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.txtTotalizacaoDetalhes.BackColor = System.Drawing.Color.LightBlue;
            this.txtTotalizacaoDetalhes.Location = new System.Drawing.Point(852, 582);
            this.txtTotalizacaoDetalhes.Name = "txtTotalizacaoDetalhes";
            this.txtTotalizacaoDetalhes.ReadOnly = true;
            this.txtTotalizacaoDetalhes.Size = new System.Drawing.Size(100, 20);
            this.txtTotalizacaoDetalhes.TabIndex = 31;
            this.txtTotalizacaoDetalhes.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // btnImprimir
            // 
            this.btnImprimir.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnImprimir.BackColor = System.Drawing.Color.LightGreen;
            this.btnImprimir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnImprimir.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnImprimir.Location = new System.Drawing.Point(997, 73);
            this.btnImprimir.Name = "btnImprimir";
            this.btnImprimir.Size = new System.Drawing.Size(75, 23);
            this.btnImprimir.TabIndex = 32;
            this.btnImprimir.Text = "Imprimir";
            this.btnImprimir.UseVisualStyleBackColor = false;
            this.btnImprimir.Visible = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(753, 7);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(144, 13);
            this.label1.TabIndex = 33;
            this.label1.Text = "Manutenção Necessária";
            // 
            // panel1
            // 
            this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel1.Controls.Add(this.chkDivergenciaTotal);
            this.panel1.Controls.Add(this.chkSemRelacionado);
            this.panel1.Controls.Add(this.chkRejeitados);
            this.panel1.Location = new System.Drawing.Point(756, 31);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(200, 47);
            this.panel1.TabIndex = 34;
            // 
            // panel2
            // 
            this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel2.Controls.Add(this.chkEfetivos);
            this.panel2.Controls.Add(this.chkCancelado);
            this.panel2.Controls.Add(this.chkInutilizados);
            this.panel2.Controls.Add(this.chkNFCeEntradaDevolucao);
            this.panel2.Location = new System.Drawing.Point(515, 32);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(221, 46);
            this.panel2.TabIndex = 35;
            // 
            // chkEfetivos
            // 
            this.chkEfetivos.AutoSize = true;
            this.chkEfetivos.BackColor = System.Drawing.Color.LightBlue;
            this.chkEfetivos.ForeColor = System.Drawing.Color.Black;
            this.chkEfetivos.Location = new System.Drawing.Point(4, 3);
            this.chkEfetivos.Name = "chkEfetivos";
            this.chkEfetivos.Size = new System.Drawing.Size(64, 17);
            this.chkEfetivos.TabIndex = 19;
            this.chkEfetivos.Text = "Efetivos";
            this.chkEfetivos.UseVisualStyleBackColor = false;
            this.chkEfetivos.CheckedChanged += new System.EventHandler(this.ChkFiltroIndividual_CheckedChanged);
            // 
            // panel3
            // 
            this.panel3.BackColor = System.Drawing.Color.LightBlue;
            this.panel3.Location = new System.Drawing.Point(12, 79);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(15, 15);
            this.panel3.TabIndex = 36;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.ForeColor = System.Drawing.Color.DeepSkyBlue;
            this.label2.Location = new System.Drawing.Point(27, 80);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(132, 13);
            this.label2.TabIndex = 37;
            this.label2.Text = "- Dias Sem Pendência";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.ForeColor = System.Drawing.Color.Red;
            this.label3.Location = new System.Drawing.Point(194, 81);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(196, 13);
            this.label3.TabIndex = 39;
            this.label3.Text = "- Dias Pendentes de Manutenção";
            // 
            // panel4
            // 
            this.panel4.BackColor = System.Drawing.Color.Red;
            this.panel4.Location = new System.Drawing.Point(179, 80);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(15, 15);
            this.panel4.TabIndex = 38;
            // 
            // ctxMenuDetalhesRegistro
            // 
            this.ctxMenuDetalhesRegistro.Name = "ctxMenuDetalhesRegistro";
            this.ctxMenuDetalhesRegistro.Size = new System.Drawing.Size(61, 4);
            // 
            // chkTodosManutencao
            // 
            this.chkTodosManutencao.AutoSize = true;
            this.chkTodosManutencao.Location = new System.Drawing.Point(898, 6);
            this.chkTodosManutencao.Name = "chkTodosManutencao";
            this.chkTodosManutencao.Size = new System.Drawing.Size(15, 14);
            this.chkTodosManutencao.TabIndex = 41;
            this.chkTodosManutencao.UseVisualStyleBackColor = false;
            this.chkTodosManutencao.CheckedChanged += new System.EventHandler(this.chkTodosManutencao_CheckedChanged);
            // 
            // pnlAguarde
            // 
            this.pnlAguarde.BackColor = System.Drawing.Color.White;
            this.pnlAguarde.Controls.Add(this.ptbAguardeGif);
            this.pnlAguarde.Controls.Add(this.lblAguarde);
            this.pnlAguarde.Location = new System.Drawing.Point(367, 257);
            this.pnlAguarde.Name = "pnlAguarde";
            this.pnlAguarde.Size = new System.Drawing.Size(268, 117);
            this.pnlAguarde.TabIndex = 42;
            this.pnlAguarde.Visible = false;
            // 
            // ptbAguardeGif
            // 
            this.ptbAguardeGif.Image = ((System.Drawing.Image)(resources.GetObject("ptbAguardeGif.Image")));
            this.ptbAguardeGif.Location = new System.Drawing.Point(100, 49);
            this.ptbAguardeGif.Name = "ptbAguardeGif";
            this.ptbAguardeGif.Size = new System.Drawing.Size(65, 50);
            this.ptbAguardeGif.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.ptbAguardeGif.TabIndex = 1;
            this.ptbAguardeGif.TabStop = false;
            // 
            // lblAguarde
            // 
            this.lblAguarde.AutoSize = true;
            this.lblAguarde.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAguarde.Location = new System.Drawing.Point(15, 18);
            this.lblAguarde.Name = "lblAguarde";
            this.lblAguarde.Size = new System.Drawing.Size(239, 16);
            this.lblAguarde.TabIndex = 0;
            this.lblAguarde.Text = "Aguarde, Carregando Registros...";
            // 
            // AnaliseDeVendas
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1089, 631);
            this.Controls.Add(this.pnlAguarde);
            this.Controls.Add(this.chkTodosManutencao);
            this.Controls.Add(this.chkTodosExibicao);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.panel4);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.btnImprimir);
            this.Controls.Add(this.txtTotalizacaoDetalhes);
            this.Controls.Add(this.lblTotalizacaoDetalhes);
            this.Controls.Add(this.txtLiquido);
            this.Controls.Add(this.lblLiquido);
            this.Controls.Add(this.txtEntradaDevolucao);
            this.Controls.Add(this.lblEntradaDevolucao);
            this.Controls.Add(this.txtTotalizacao);
            this.Controls.Add(this.lblTotalizacao);
            this.Controls.Add(this.lblAnaliseCFeNFCeVersusRV);
            this.Controls.Add(this.dgvAnaliseCFeNFCeVersusRV);
            this.Controls.Add(this.lblAnalisesDiaria);
            this.Controls.Add(this.dgvAnalisesDiaria);
            this.Controls.Add(this.lblExibicaoLegenda);
            this.Controls.Add(this.pnlExibicao);
            this.Controls.Add(this.btnSair);
            this.Controls.Add(this.btnPesquisar);
            this.Controls.Add(this.chkPendenteManutencao);
            this.Controls.Add(this.dtpAte);
            this.Controls.Add(this.lblAte);
            this.Controls.Add(this.dtpDe);
            this.Controls.Add(this.lblDe);
            this.Controls.Add(this.clbCaixa);
            this.Controls.Add(this.lblCaixa);
            this.Controls.Add(this.cmbFilial);
            this.Controls.Add(this.lblFilial);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(950, 356);
            this.Name = "AnaliseDeVendas";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Análise Fiscal NFCe";
            this.Load += new System.EventHandler(this.AnaliseDeVendas_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dgvAnalisesDiaria)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvAnaliseCFeNFCeVersusRV)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.pnlAguarde.ResumeLayout(false);
            this.pnlAguarde.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptbAguardeGif)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
