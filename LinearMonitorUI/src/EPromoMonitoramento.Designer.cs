namespace LinearMonitorUI
{
    partial class EPromoMonitoramento
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EPromoMonitoramento));
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabVisaoGeral = new System.Windows.Forms.TabPage();
            this.gpbExecucaoManual = new System.Windows.Forms.GroupBox();
            this.grupoFiltrosRetransmitirVendas = new System.Windows.Forms.GroupBox();
            this.btnConfirmar = new System.Windows.Forms.Button();
            this.groupFilaisRetransmitirVendas = new System.Windows.Forms.GroupBox();
            this.chkFiliais = new System.Windows.Forms.CheckedListBox();
            this.txtDataFinal = new System.Windows.Forms.DateTimePicker();
            this.txtDataInicial = new System.Windows.Forms.DateTimePicker();
            this.label15 = new System.Windows.Forms.Label();
            this.label13 = new System.Windows.Forms.Label();
            this.txtCaixa = new System.Windows.Forms.TextBox();
            this.label11 = new System.Windows.Forms.Label();
            this.btnVendas = new System.Windows.Forms.Button();
            this.gpbQtdeErros = new System.Windows.Forms.GroupBox();
            this.label14 = new System.Windows.Forms.Label();
            this.lblErroVenda = new System.Windows.Forms.Label();
            this.tabEnvioErros = new System.Windows.Forms.TabPage();
            this.gpbGridErros = new System.Windows.Forms.GroupBox();
            this.chkSelAll = new System.Windows.Forms.CheckBox();
            this.btnForçarReenvio = new System.Windows.Forms.Button();
            this.dtgErros = new System.Windows.Forms.DataGridView();
            this.Selecao = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.Loja = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Caixa = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Cupom = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Data = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.DataHoraRequisicao = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Codigoerro = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.MsgErro = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Id = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Cancelamento = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.timerGeral = new System.Windows.Forms.Timer(this.components);
            this.btnCarregar = new System.Windows.Forms.Button();
            this.tabControl1.SuspendLayout();
            this.tabVisaoGeral.SuspendLayout();
            this.gpbExecucaoManual.SuspendLayout();
            this.grupoFiltrosRetransmitirVendas.SuspendLayout();
            this.groupFilaisRetransmitirVendas.SuspendLayout();
            this.gpbQtdeErros.SuspendLayout();
            this.tabEnvioErros.SuspendLayout();
            this.gpbGridErros.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgErros)).BeginInit();
            this.SuspendLayout();
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabVisaoGeral);
            this.tabControl1.Controls.Add(this.tabEnvioErros);
            this.tabControl1.Location = new System.Drawing.Point(2, 3);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(809, 447);
            this.tabControl1.TabIndex = 0;
            this.tabControl1.SelectedIndexChanged += new System.EventHandler(this.tabControl1_SelectedIndexChanged);
            // 
            // tabVisaoGeral
            // 
            this.tabVisaoGeral.BackColor = System.Drawing.Color.Transparent;
            this.tabVisaoGeral.Controls.Add(this.gpbExecucaoManual);
            this.tabVisaoGeral.Controls.Add(this.gpbQtdeErros);
            this.tabVisaoGeral.Location = new System.Drawing.Point(4, 22);
            this.tabVisaoGeral.Name = "tabVisaoGeral";
            this.tabVisaoGeral.Padding = new System.Windows.Forms.Padding(3);
            this.tabVisaoGeral.Size = new System.Drawing.Size(801, 421);
            this.tabVisaoGeral.TabIndex = 0;
            this.tabVisaoGeral.Tag = "tabVisaoGeral";
            this.tabVisaoGeral.Text = "Visão Geral";
            // 
            // gpbExecucaoManual
            // 
            this.gpbExecucaoManual.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gpbExecucaoManual.Controls.Add(this.grupoFiltrosRetransmitirVendas);
            this.gpbExecucaoManual.Controls.Add(this.btnVendas);
            this.gpbExecucaoManual.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gpbExecucaoManual.Location = new System.Drawing.Point(306, 18);
            this.gpbExecucaoManual.Name = "gpbExecucaoManual";
            this.gpbExecucaoManual.Size = new System.Drawing.Size(466, 385);
            this.gpbExecucaoManual.TabIndex = 4;
            this.gpbExecucaoManual.TabStop = false;
            this.gpbExecucaoManual.Text = "Execução Manual";
            // 
            // grupoFiltrosRetransmitirVendas
            // 
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.btnConfirmar);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.groupFilaisRetransmitirVendas);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.txtDataFinal);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.txtDataInicial);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.label15);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.label13);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.txtCaixa);
            this.grupoFiltrosRetransmitirVendas.Controls.Add(this.label11);
            this.grupoFiltrosRetransmitirVendas.Location = new System.Drawing.Point(17, 184);
            this.grupoFiltrosRetransmitirVendas.Name = "grupoFiltrosRetransmitirVendas";
            this.grupoFiltrosRetransmitirVendas.Size = new System.Drawing.Size(443, 184);
            this.grupoFiltrosRetransmitirVendas.TabIndex = 33;
            this.grupoFiltrosRetransmitirVendas.TabStop = false;
            this.grupoFiltrosRetransmitirVendas.Text = "Filtros/Seleção";
            // 
            // btnConfirmar
            // 
            this.btnConfirmar.Location = new System.Drawing.Point(329, 129);
            this.btnConfirmar.Name = "btnConfirmar";
            this.btnConfirmar.Size = new System.Drawing.Size(108, 27);
            this.btnConfirmar.TabIndex = 7;
            this.btnConfirmar.Text = "Confirmar";
            this.btnConfirmar.UseVisualStyleBackColor = true;
            this.btnConfirmar.Click += new System.EventHandler(this.btnConfirmar_Click);
            // 
            // groupFilaisRetransmitirVendas
            // 
            this.groupFilaisRetransmitirVendas.Controls.Add(this.chkFiliais);
            this.groupFilaisRetransmitirVendas.Location = new System.Drawing.Point(6, 18);
            this.groupFilaisRetransmitirVendas.Name = "groupFilaisRetransmitirVendas";
            this.groupFilaisRetransmitirVendas.Size = new System.Drawing.Size(431, 91);
            this.groupFilaisRetransmitirVendas.TabIndex = 6;
            this.groupFilaisRetransmitirVendas.TabStop = false;
            this.groupFilaisRetransmitirVendas.Text = "Filiais";
            // 
            // chkFiliais
            // 
            this.chkFiliais.BackColor = System.Drawing.SystemColors.Control;
            this.chkFiliais.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.chkFiliais.CheckOnClick = true;
            this.chkFiliais.FormattingEnabled = true;
            this.chkFiliais.Location = new System.Drawing.Point(6, 17);
            this.chkFiliais.Name = "chkFiliais";
            this.chkFiliais.Size = new System.Drawing.Size(416, 68);
            this.chkFiliais.TabIndex = 0;
            // 
            // txtDataFinal
            // 
            this.txtDataFinal.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.txtDataFinal.Location = new System.Drawing.Point(184, 131);
            this.txtDataFinal.Name = "txtDataFinal";
            this.txtDataFinal.Size = new System.Drawing.Size(88, 22);
            this.txtDataFinal.TabIndex = 3;
            // 
            // txtDataInicial
            // 
            this.txtDataInicial.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.txtDataInicial.Location = new System.Drawing.Point(93, 131);
            this.txtDataInicial.Name = "txtDataInicial";
            this.txtDataInicial.Size = new System.Drawing.Size(85, 22);
            this.txtDataInicial.TabIndex = 2;
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(188, 114);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(31, 16);
            this.label15.TabIndex = 5;
            this.label15.Text = "Até:";
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new System.Drawing.Point(97, 112);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(29, 16);
            this.label13.TabIndex = 4;
            this.label13.Text = "De:";
            // 
            // txtCaixa
            // 
            this.txtCaixa.Location = new System.Drawing.Point(15, 131);
            this.txtCaixa.MaxLength = 3;
            this.txtCaixa.Name = "txtCaixa";
            this.txtCaixa.Size = new System.Drawing.Size(72, 22);
            this.txtCaixa.TabIndex = 1;
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(16, 112);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(45, 16);
            this.label11.TabIndex = 2;
            this.label11.Text = "Caixa:";
            // 
            // btnVendas
            // 
            this.btnVendas.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.btnVendas.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnVendas.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnVendas.Location = new System.Drawing.Point(17, 43);
            this.btnVendas.Name = "btnVendas";
            this.btnVendas.Padding = new System.Windows.Forms.Padding(10, 0, 0, 0);
            this.btnVendas.Size = new System.Drawing.Size(443, 53);
            this.btnVendas.TabIndex = 32;
            this.btnVendas.Text = "Transmitir Movimentos de Vendas";
            this.btnVendas.UseVisualStyleBackColor = true;
            this.btnVendas.Click += new System.EventHandler(this.btnVendas_Click);
            // 
            // gpbQtdeErros
            // 
            this.gpbQtdeErros.Controls.Add(this.label14);
            this.gpbQtdeErros.Controls.Add(this.lblErroVenda);
            this.gpbQtdeErros.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gpbQtdeErros.Location = new System.Drawing.Point(15, 18);
            this.gpbQtdeErros.Name = "gpbQtdeErros";
            this.gpbQtdeErros.Size = new System.Drawing.Size(276, 145);
            this.gpbQtdeErros.TabIndex = 3;
            this.gpbQtdeErros.TabStop = false;
            this.gpbQtdeErros.Text = "Integração Vendas";
            // 
            // label14
            // 
            this.label14.Location = new System.Drawing.Point(57, 104);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(139, 19);
            this.label14.TabIndex = 3;
            this.label14.Text = "Vendas com Erros";
            this.label14.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // lblErroVenda
            // 
            this.lblErroVenda.Font = new System.Drawing.Font("Microsoft Sans Serif", 36F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblErroVenda.Location = new System.Drawing.Point(65, 31);
            this.lblErroVenda.Name = "lblErroVenda";
            this.lblErroVenda.Size = new System.Drawing.Size(131, 73);
            this.lblErroVenda.TabIndex = 2;
            this.lblErroVenda.Text = "0";
            this.lblErroVenda.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // tabEnvioErros
            // 
            this.tabEnvioErros.BackColor = System.Drawing.Color.Transparent;
            this.tabEnvioErros.Controls.Add(this.gpbGridErros);
            this.tabEnvioErros.Location = new System.Drawing.Point(4, 22);
            this.tabEnvioErros.Name = "tabEnvioErros";
            this.tabEnvioErros.Padding = new System.Windows.Forms.Padding(3);
            this.tabEnvioErros.Size = new System.Drawing.Size(801, 421);
            this.tabEnvioErros.TabIndex = 1;
            this.tabEnvioErros.Tag = "tabEnvioErros";
            this.tabEnvioErros.Text = "Envio Com Erros";
            // 
            // gpbGridErros
            // 
            this.gpbGridErros.Controls.Add(this.btnCarregar);
            this.gpbGridErros.Controls.Add(this.chkSelAll);
            this.gpbGridErros.Controls.Add(this.btnForçarReenvio);
            this.gpbGridErros.Controls.Add(this.dtgErros);
            this.gpbGridErros.Location = new System.Drawing.Point(0, 3);
            this.gpbGridErros.Name = "gpbGridErros";
            this.gpbGridErros.Size = new System.Drawing.Size(801, 414);
            this.gpbGridErros.TabIndex = 13;
            this.gpbGridErros.TabStop = false;
            // 
            // chkSelAll
            // 
            this.chkSelAll.AutoSize = true;
            this.chkSelAll.Location = new System.Drawing.Point(3, 19);
            this.chkSelAll.Name = "chkSelAll";
            this.chkSelAll.Size = new System.Drawing.Size(105, 17);
            this.chkSelAll.TabIndex = 16;
            this.chkSelAll.Text = "Selecionar todos";
            this.chkSelAll.UseVisualStyleBackColor = true;
            this.chkSelAll.CheckedChanged += new System.EventHandler(this.chkSelAll_CheckedChanged);
            // 
            // btnForçarReenvio
            // 
            this.btnForçarReenvio.Location = new System.Drawing.Point(684, 19);
            this.btnForçarReenvio.Name = "btnForçarReenvio";
            this.btnForçarReenvio.Size = new System.Drawing.Size(108, 27);
            this.btnForçarReenvio.TabIndex = 15;
            this.btnForçarReenvio.Text = "Forçar Reenvio";
            this.btnForçarReenvio.UseVisualStyleBackColor = true;
            this.btnForçarReenvio.Click += new System.EventHandler(this.btnForçarReenvio_Click);
            // 
            // dtgErros
            // 
            this.dtgErros.AllowUserToAddRows = false;
            this.dtgErros.AllowUserToOrderColumns = true;
            this.dtgErros.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            this.dtgErros.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dtgErros.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dtgErros.BackgroundColor = System.Drawing.SystemColors.Control;
            this.dtgErros.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dtgErros.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Selecao,
            this.Loja,
            this.Caixa,
            this.Cupom,
            this.Data,
            this.DataHoraRequisicao,
            this.Codigoerro,
            this.MsgErro,
            this.Id,
            this.Cancelamento});
            this.dtgErros.EnableHeadersVisualStyles = false;
            this.dtgErros.Location = new System.Drawing.Point(0, 54);
            this.dtgErros.Name = "dtgErros";
            this.dtgErros.RowHeadersVisible = false;
            this.dtgErros.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dtgErros.Size = new System.Drawing.Size(798, 354);
            this.dtgErros.TabIndex = 13;
            this.dtgErros.MouseClick += new System.Windows.Forms.MouseEventHandler(this.dtgErros_MouseClick);
            // 
            // Selecao
            // 
            this.Selecao.FillWeight = 30F;
            this.Selecao.Frozen = true;
            this.Selecao.HeaderText = "Sel";
            this.Selecao.Name = "Selecao";
            this.Selecao.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.Selecao.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.Selecao.Width = 30;
            // 
            // Loja
            // 
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Loja.DefaultCellStyle = dataGridViewCellStyle2;
            this.Loja.Frozen = true;
            this.Loja.HeaderText = "Loja";
            this.Loja.MinimumWidth = 40;
            this.Loja.Name = "Loja";
            this.Loja.ReadOnly = true;
            this.Loja.Width = 40;
            // 
            // Caixa
            // 
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Caixa.DefaultCellStyle = dataGridViewCellStyle3;
            this.Caixa.Frozen = true;
            this.Caixa.HeaderText = "Caixa";
            this.Caixa.Name = "Caixa";
            this.Caixa.ReadOnly = true;
            this.Caixa.Width = 40;
            // 
            // Cupom
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Cupom.DefaultCellStyle = dataGridViewCellStyle4;
            this.Cupom.Frozen = true;
            this.Cupom.HeaderText = "Cupom";
            this.Cupom.Name = "Cupom";
            this.Cupom.ReadOnly = true;
            this.Cupom.Width = 70;
            // 
            // Data
            // 
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Data.DefaultCellStyle = dataGridViewCellStyle5;
            this.Data.HeaderText = "Data";
            this.Data.MinimumWidth = 70;
            this.Data.Name = "Data";
            this.Data.ReadOnly = true;
            this.Data.Width = 70;
            // 
            // DataHoraRequisicao
            // 
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.DataHoraRequisicao.DefaultCellStyle = dataGridViewCellStyle6;
            this.DataHoraRequisicao.HeaderText = "Data/Hora Requisição";
            this.DataHoraRequisicao.MinimumWidth = 130;
            this.DataHoraRequisicao.Name = "DataHoraRequisicao";
            this.DataHoraRequisicao.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.DataHoraRequisicao.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.DataHoraRequisicao.Width = 130;
            // 
            // Codigoerro
            // 
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Codigoerro.DefaultCellStyle = dataGridViewCellStyle7;
            this.Codigoerro.HeaderText = "Código Erro";
            this.Codigoerro.MinimumWidth = 70;
            this.Codigoerro.Name = "Codigoerro";
            this.Codigoerro.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.Codigoerro.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Codigoerro.Width = 70;
            // 
            // MsgErro
            // 
            this.MsgErro.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            dataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.MsgErro.DefaultCellStyle = dataGridViewCellStyle8;
            this.MsgErro.HeaderText = "Mensagem Erro";
            this.MsgErro.MinimumWidth = 300;
            this.MsgErro.Name = "MsgErro";
            this.MsgErro.ReadOnly = true;
            // 
            // Id
            // 
            this.Id.HeaderText = "ID";
            this.Id.Name = "Id";
            this.Id.ReadOnly = true;
            this.Id.Visible = false;
            // 
            // Cancelamento
            // 
            this.Cancelamento.HeaderText = "Cancelamento";
            this.Cancelamento.Name = "Cancelamento";
            this.Cancelamento.ReadOnly = true;
            this.Cancelamento.Visible = false;
            // 
            // timerGeral
            // 
            this.timerGeral.Interval = 10000;
            this.timerGeral.Tick += new System.EventHandler(this.timerGeral_Tick);
            // 
            // btnCarregar
            // 
            this.btnCarregar.Location = new System.Drawing.Point(570, 19);
            this.btnCarregar.Name = "btnCarregar";
            this.btnCarregar.Size = new System.Drawing.Size(108, 27);
            this.btnCarregar.TabIndex = 17;
            this.btnCarregar.Text = "Carregar Erros";
            this.btnCarregar.UseVisualStyleBackColor = true;
            this.btnCarregar.Click += new System.EventHandler(this.btnCarregar_Click);
            // 
            // EPromoMonitoramento
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(833, 462);
            this.Controls.Add(this.tabControl1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EPromoMonitoramento";
            this.RightToLeftLayout = true;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Manutenção e Monitoramento Integração EPromo";
            this.Load += new System.EventHandler(this.EPromoMonitoramento_Load);
            this.tabControl1.ResumeLayout(false);
            this.tabVisaoGeral.ResumeLayout(false);
            this.gpbExecucaoManual.ResumeLayout(false);
            this.grupoFiltrosRetransmitirVendas.ResumeLayout(false);
            this.grupoFiltrosRetransmitirVendas.PerformLayout();
            this.groupFilaisRetransmitirVendas.ResumeLayout(false);
            this.gpbQtdeErros.ResumeLayout(false);
            this.tabEnvioErros.ResumeLayout(false);
            this.gpbGridErros.ResumeLayout(false);
            this.gpbGridErros.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgErros)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabVisaoGeral;
        private System.Windows.Forms.TabPage tabEnvioErros;
        private System.Windows.Forms.GroupBox gpbQtdeErros;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.Label lblErroVenda;
        private System.Windows.Forms.GroupBox gpbExecucaoManual;
        private System.Windows.Forms.Button btnVendas;
        private System.Windows.Forms.GroupBox grupoFiltrosRetransmitirVendas;
        private System.Windows.Forms.Button btnConfirmar;
        private System.Windows.Forms.GroupBox groupFilaisRetransmitirVendas;
        private System.Windows.Forms.CheckedListBox chkFiliais;
        private System.Windows.Forms.DateTimePicker txtDataFinal;
        private System.Windows.Forms.DateTimePicker txtDataInicial;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.TextBox txtCaixa;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Timer timerGeral;
        private System.Windows.Forms.GroupBox gpbGridErros;
        private System.Windows.Forms.DataGridView dtgErros;
        private System.Windows.Forms.CheckBox chkSelAll;
        private System.Windows.Forms.Button btnForçarReenvio;
        private System.Windows.Forms.DataGridViewCheckBoxColumn Selecao;
        private System.Windows.Forms.DataGridViewTextBoxColumn Loja;
        private System.Windows.Forms.DataGridViewTextBoxColumn Caixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn Cupom;
        private System.Windows.Forms.DataGridViewTextBoxColumn Data;
        private System.Windows.Forms.DataGridViewTextBoxColumn DataHoraRequisicao;
        private System.Windows.Forms.DataGridViewTextBoxColumn Codigoerro;
        private System.Windows.Forms.DataGridViewTextBoxColumn MsgErro;
        private System.Windows.Forms.DataGridViewTextBoxColumn Id;
        private System.Windows.Forms.DataGridViewTextBoxColumn Cancelamento;
        private System.Windows.Forms.Button btnCarregar;

    }
}
