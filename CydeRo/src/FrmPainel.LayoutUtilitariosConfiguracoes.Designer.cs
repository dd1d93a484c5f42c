namespace CydeRo
{
    public partial class FrmPainel : System.Windows.Forms.Form
    {
        private void InitializeUtilityAndConfigurationTabs()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle37 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle38 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle39 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle40 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle41 = new System.Windows.Forms.DataGridViewCellStyle();
            this.ProcTipoProc.HeaderText = "Tipo";
            this.ProcTipoProc.Name = "ProcTipoProc";
            this.ProcTipoProc.ReadOnly = true;
            this.ProcTipoProc.Width = 30;
            this.ProcProcessamento.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCellsExceptHeader;
            this.ProcProcessamento.FillWeight = 63.82978F;
            this.ProcProcessamento.HeaderText = "Descrição";
            this.ProcProcessamento.Name = "ProcProcessamento";
            this.ProcProcessamento.ReadOnly = true;
            this.ProcProcessamento.Width = 5;
            this.TipoExec.HeaderText = "Tipo Execução";
            this.TipoExec.Name = "TipoExec";
            this.TipoExec.ReadOnly = true;
            this.TipoExec.Width = 70;
            this.CodRej.HeaderText = "Rejeição";
            this.CodRej.Name = "CodRej";
            this.CodRej.ReadOnly = true;
            this.CodRej.Width = 60;
            this.ProcSituacao.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.ProcSituacao.FillWeight = 63.82978F;
            this.ProcSituacao.HeaderText = "Situação";
            this.ProcSituacao.Name = "ProcSituacao";
            this.ProcSituacao.ReadOnly = true;
            // tbManutTrib
            this.tbManutTrib.Controls.Add(this.grdManut);
            this.tbManutTrib.Location = new System.Drawing.Point(4, 22);
            this.tbManutTrib.Name = "tbManutTrib";
            this.tbManutTrib.Size = new System.Drawing.Size(1166, 644);
            this.tbManutTrib.TabIndex = 2;
            this.tbManutTrib.Text = "Manutenção Tributação Produtos";
            this.tbManutTrib.UseVisualStyleBackColor = true;
            // grdManut
            this.grdManut.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grdManut.Controls.Add(this.grdAtu);
            this.grdManut.Controls.Add(this.txtCodProd);
            this.grdManut.Controls.Add(this.label31);
            this.grdManut.Controls.Add(this.cboFilialTrib);
            this.grdManut.Controls.Add(this.DtgItens);
            this.grdManut.Controls.Add(this.dtIniTrib);
            this.grdManut.Controls.Add(this.label27);
            this.grdManut.Controls.Add(this.label28);
            this.grdManut.Controls.Add(this.label30);
            this.grdManut.Controls.Add(this.dtFimTrib);
            this.grdManut.Location = new System.Drawing.Point(9, 3);
            this.grdManut.Name = "grdManut";
            this.grdManut.Size = new System.Drawing.Size(1154, 632);
            this.grdManut.TabIndex = 0;
            this.grdManut.TabStop = false;
            this.grdManut.Text = "Manutenção Tributação Produtos";
            // grdAtu
            this.grdAtu.Controls.Add(this.btnAtualizar);
            this.grdAtu.Controls.Add(this.btnGerarXMLs);
            this.grdAtu.Controls.Add(this.btnPesquisarTrib);
            this.grdAtu.Location = new System.Drawing.Point(519, 0);
            this.grdAtu.Name = "grdAtu";
            this.grdAtu.Size = new System.Drawing.Size(286, 58);
            this.grdAtu.TabIndex = 39;
            this.grdAtu.TabStop = false;
            // btnAtualizar
            this.btnAtualizar.Location = new System.Drawing.Point(100, 26);
            this.btnAtualizar.Name = "btnAtualizar";
            this.btnAtualizar.Size = new System.Drawing.Size(85, 26);
            this.btnAtualizar.TabIndex = 35;
            this.btnAtualizar.Text = "Atualizar Logs";
            this.btnAtualizar.UseVisualStyleBackColor = true;
            this.btnAtualizar.Click += new System.EventHandler(this.btnAtualizar_Click);
            // btnGerarXMLs
            this.btnGerarXMLs.Location = new System.Drawing.Point(191, 26);
            this.btnGerarXMLs.Name = "btnGerarXMLs";
            this.btnGerarXMLs.Size = new System.Drawing.Size(85, 26);
            this.btnGerarXMLs.TabIndex = 36;
            this.btnGerarXMLs.Text = "Gerar XMLs";
            this.btnGerarXMLs.UseVisualStyleBackColor = true;
            this.btnGerarXMLs.Click += new System.EventHandler(this.btnGerarXMLs_Click);
            // btnPesquisarTrib
            this.btnPesquisarTrib.Location = new System.Drawing.Point(9, 26);
            this.btnPesquisarTrib.Name = "btnPesquisarTrib";
            this.btnPesquisarTrib.Size = new System.Drawing.Size(85, 26);
            this.btnPesquisarTrib.TabIndex = 34;
            this.btnPesquisarTrib.Text = "Pesquisar";
            this.btnPesquisarTrib.UseVisualStyleBackColor = true;
            this.btnPesquisarTrib.Click += new System.EventHandler(this.btnPesquisarTrib_Click);
            // txtCodProd
            this.txtCodProd.Location = new System.Drawing.Point(273, 35);
            this.txtCodProd.MaxLength = 6;
            this.txtCodProd.Name = "txtCodProd";
            this.txtCodProd.Size = new System.Drawing.Size(76, 20);
            this.txtCodProd.TabIndex = 37;
            this.txtCodProd.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtCodProd_KeyPress);
            // label31
            this.label31.AutoSize = true;
            this.label31.Location = new System.Drawing.Point(270, 19);
            this.label31.Name = "label31";
            this.label31.Size = new System.Drawing.Size(80, 13);
            this.label31.TabIndex = 38;
            this.label31.Text = "Código Produto";
            // cboFilialTrib
            this.cboFilialTrib.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFilialTrib.FormattingEnabled = true;
            this.cboFilialTrib.Location = new System.Drawing.Point(208, 34);
            this.cboFilialTrib.Name = "cboFilialTrib";
            this.cboFilialTrib.Size = new System.Drawing.Size(59, 21);
            this.cboFilialTrib.TabIndex = 1;
            // DtgItens
            this.DtgItens.AllowUserToAddRows = false;
            this.DtgItens.AllowUserToDeleteRows = false;
            this.DtgItens.AllowUserToResizeColumns = false;
            this.DtgItens.AllowUserToResizeRows = false;
            this.DtgItens.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DtgItens.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.codprod,
            this.descricao,
            this.tributolog,
            this.tributo});
            this.DtgItens.Location = new System.Drawing.Point(8, 61);
            this.DtgItens.Name = "DtgItens";
            this.DtgItens.RowHeadersVisible = false;
            this.DtgItens.Size = new System.Drawing.Size(797, 562);
            this.DtgItens.TabIndex = 33;
            // codprod
            this.codprod.HeaderText = "Código";
            this.codprod.Name = "codprod";
            this.codprod.ReadOnly = true;
            // descricao
            this.descricao.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.descricao.HeaderText = "Descrição";
            this.descricao.Name = "descricao";
            this.descricao.ReadOnly = true;
            // tributolog
            this.tributolog.HeaderText = "TributoLog";
            this.tributolog.Name = "tributolog";
            this.tributolog.Width = 150;
            // tributo
            this.tributo.HeaderText = "Atualizar";
            this.tributo.Name = "tributo";
            this.tributo.Width = 150;
            // dtIniTrib
            this.dtIniTrib.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtIniTrib.Location = new System.Drawing.Point(6, 35);
            this.dtIniTrib.Name = "dtIniTrib";
            this.dtIniTrib.Size = new System.Drawing.Size(95, 20);
            this.dtIniTrib.TabIndex = 27;
            // label27
            this.label27.AutoSize = true;
            this.label27.Location = new System.Drawing.Point(5, 19);
            this.label27.Name = "label27";
            this.label27.Size = new System.Drawing.Size(63, 13);
            this.label27.TabIndex = 28;
            this.label27.Text = "Data Início:";
            // label28
            this.label28.AutoSize = true;
            this.label28.Location = new System.Drawing.Point(205, 19);
            this.label28.Name = "label28";
            this.label28.Size = new System.Drawing.Size(30, 13);
            this.label28.TabIndex = 30;
            this.label28.Text = "Filial:";
            // label30
            this.label30.AutoSize = true;
            this.label30.Location = new System.Drawing.Point(107, 19);
            this.label30.Name = "label30";
            this.label30.Size = new System.Drawing.Size(52, 13);
            this.label30.TabIndex = 32;
            this.label30.Text = "Data Fim:";
            // dtFimTrib
            this.dtFimTrib.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtFimTrib.Location = new System.Drawing.Point(107, 35);
            this.dtFimTrib.Name = "dtFimTrib";
            this.dtFimTrib.Size = new System.Drawing.Size(95, 20);
            this.dtFimTrib.TabIndex = 31;
            // tbXMLFaltante
            this.tbXMLFaltante.Controls.Add(this.groupBox4);
            this.tbXMLFaltante.Location = new System.Drawing.Point(4, 22);
            this.tbXMLFaltante.Name = "tbXMLFaltante";
            this.tbXMLFaltante.Padding = new System.Windows.Forms.Padding(3);
            this.tbXMLFaltante.Size = new System.Drawing.Size(1166, 644);
            this.tbXMLFaltante.TabIndex = 1;
            this.tbXMLFaltante.Text = "Recriar XML por Arquivo";
            this.tbXMLFaltante.UseVisualStyleBackColor = true;
            // groupBox4
            this.groupBox4.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.groupBox4.Controls.Add(this.optFaltaLog);
            this.groupBox4.Controls.Add(this.label49);
            this.groupBox4.Controls.Add(this.grpInut);
            this.groupBox4.Controls.Add(this.btnChaves);
            this.groupBox4.Controls.Add(this.txtPathFile);
            this.groupBox4.Controls.Add(this.optInut);
            this.groupBox4.Controls.Add(this.label29);
            this.groupBox4.Controls.Add(this.dtgLoteChaves);
            this.groupBox4.Controls.Add(this.optPendente);
            this.groupBox4.Location = new System.Drawing.Point(6, 6);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(1154, 632);
            this.groupBox4.TabIndex = 5;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Recriar Arquivos Faltantes";
            // optFaltaLog
            this.optFaltaLog.AutoSize = true;
            this.optFaltaLog.Location = new System.Drawing.Point(98, 54);
            this.optFaltaLog.Name = "optFaltaLog";
            this.optFaltaLog.Size = new System.Drawing.Size(103, 17);
            this.optFaltaLog.TabIndex = 35;
            this.optFaltaLog.Text = "Faltante LogCFe";
            this.optFaltaLog.UseVisualStyleBackColor = true;
            // label49
            this.label49.AutoSize = true;
            this.label49.Location = new System.Drawing.Point(7, 29);
            this.label49.Name = "label49";
            this.label49.Size = new System.Drawing.Size(85, 13);
            this.label49.TabIndex = 34;
            this.label49.Text = "Tipo de Arquivo:";
            // grpInut
            this.grpInut.Controls.Add(this.grpdataInut);
            this.grpInut.Controls.Add(this.chkRemoverInut);
            this.grpInut.Controls.Add(this.cboFilialXMLFaltante);
            this.grpInut.Controls.Add(this.lblFilialXML);
            this.grpInut.Location = new System.Drawing.Point(387, 11);
            this.grpInut.Name = "grpInut";
            this.grpInut.Size = new System.Drawing.Size(436, 109);
            this.grpInut.TabIndex = 33;
            this.grpInut.TabStop = false;
            this.grpInut.Text = "Dados de Inutilização";
            this.grpInut.Visible = false;
            // grpdataInut
            this.grpdataInut.Controls.Add(this.label48);
            this.grpdataInut.Controls.Add(this.dtDataInicioInut);
            this.grpdataInut.Controls.Add(this.dtDataFinalInut);
            this.grpdataInut.Controls.Add(this.label47);
            this.grpdataInut.Location = new System.Drawing.Point(144, 47);
            this.grpdataInut.Name = "grpdataInut";
            this.grpdataInut.Size = new System.Drawing.Size(286, 56);
            this.grpdataInut.TabIndex = 39;
            this.grpdataInut.TabStop = false;
            this.grpdataInut.Visible = false;
            // label48
            this.label48.AutoSize = true;
            this.label48.Location = new System.Drawing.Point(124, 10);
            this.label48.Name = "label48";
            this.label48.Size = new System.Drawing.Size(52, 13);
            this.label48.TabIndex = 38;
            this.label48.Text = "Data Fim:";
            // dtDataInicioInut
            this.dtDataInicioInut.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtDataInicioInut.Location = new System.Drawing.Point(13, 27);
            this.dtDataInicioInut.Name = "dtDataInicioInut";
            this.dtDataInicioInut.Size = new System.Drawing.Size(95, 20);
            this.dtDataInicioInut.TabIndex = 35;
            // dtDataFinalInut
            this.dtDataFinalInut.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtDataFinalInut.Location = new System.Drawing.Point(127, 27);
            this.dtDataFinalInut.Name = "dtDataFinalInut";
            this.dtDataFinalInut.Size = new System.Drawing.Size(95, 20);
            this.dtDataFinalInut.TabIndex = 37;
            // label47
            this.label47.AutoSize = true;
            this.label47.Location = new System.Drawing.Point(10, 10);
            this.label47.Name = "label47";
            this.label47.Size = new System.Drawing.Size(63, 13);
            this.label47.TabIndex = 36;
            this.label47.Text = "Data Início:";
            // chkRemoverInut
            this.chkRemoverInut.AutoSize = true;
            this.chkRemoverInut.Location = new System.Drawing.Point(144, 17);
            this.chkRemoverInut.Name = "chkRemoverInut";
            this.chkRemoverInut.Size = new System.Drawing.Size(257, 30);
            this.chkRemoverInut.TabIndex = 34;
            this.chkRemoverInut.Text = "NÃO recriar XML e apenas remover registros que\r\nnão pertencem ao périodo do regis" +
    "tro inutilizado";
            this.chkRemoverInut.UseVisualStyleBackColor = true;
            this.chkRemoverInut.CheckedChanged += new System.EventHandler(this.chkRemoverInut_CheckedChanged);
            // cboFilialXMLFaltante
            this.cboFilialXMLFaltante.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFilialXMLFaltante.FormattingEnabled = true;
            this.cboFilialXMLFaltante.Location = new System.Drawing.Point(11, 31);
            this.cboFilialXMLFaltante.Name = "cboFilialXMLFaltante";
            this.cboFilialXMLFaltante.Size = new System.Drawing.Size(57, 21);
            this.cboFilialXMLFaltante.TabIndex = 31;
            // lblFilialXML
            this.lblFilialXML.AutoSize = true;
            this.lblFilialXML.Location = new System.Drawing.Point(7, 17);
            this.lblFilialXML.Name = "lblFilialXML";
            this.lblFilialXML.Size = new System.Drawing.Size(30, 13);
            this.lblFilialXML.TabIndex = 32;
            this.lblFilialXML.Text = "Filial:";
            // btnChaves
            this.btnChaves.Location = new System.Drawing.Point(329, 97);
            this.btnChaves.Name = "btnChaves";
            this.btnChaves.Size = new System.Drawing.Size(46, 22);
            this.btnChaves.TabIndex = 15;
            this.btnChaves.Text = "...";
            this.btnChaves.UseVisualStyleBackColor = true;
            this.btnChaves.Click += new System.EventHandler(this.button6_Click_1);
            // txtPathFile
            this.txtPathFile.Location = new System.Drawing.Point(8, 98);
            this.txtPathFile.Name = "txtPathFile";
            this.txtPathFile.Size = new System.Drawing.Size(320, 20);
            this.txtPathFile.TabIndex = 13;
            // optInut
            this.optInut.AutoSize = true;
            this.optInut.Location = new System.Drawing.Point(98, 36);
            this.optInut.Name = "optInut";
            this.optInut.Size = new System.Drawing.Size(83, 17);
            this.optInut.TabIndex = 17;
            this.optInut.Text = "Inutilizações";
            this.optInut.UseVisualStyleBackColor = true;
            this.optInut.CheckedChanged += new System.EventHandler(this.optInut_CheckedChanged);
            // label29
            this.label29.AutoSize = true;
            this.label29.Location = new System.Drawing.Point(7, 82);
            this.label29.Name = "label29";
            this.label29.Size = new System.Drawing.Size(187, 13);
            this.label29.TabIndex = 14;
            this.label29.Text = "Arquivo de texto contendo as chaves:";
            // dtgLoteChaves
            this.dtgLoteChaves.AllowUserToAddRows = false;
            this.dtgLoteChaves.AllowUserToDeleteRows = false;
            this.dtgLoteChaves.AllowUserToResizeColumns = false;
            this.dtgLoteChaves.AllowUserToResizeRows = false;
            this.dtgLoteChaves.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.dtgLoteChaves.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dtgLoteChaves.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.chavenfe,
            this.num_nfce,
            this.nrv,
            this.nserie,
            this.nfce_cont,
            this.status});
            this.dtgLoteChaves.Location = new System.Drawing.Point(8, 126);
            this.dtgLoteChaves.Name = "dtgLoteChaves";
            this.dtgLoteChaves.RowHeadersVisible = false;
            this.dtgLoteChaves.Size = new System.Drawing.Size(1140, 500);
            this.dtgLoteChaves.TabIndex = 12;
            // chavenfe
            this.chavenfe.HeaderText = "Chave NFe Pendente";
            this.chavenfe.Name = "chavenfe";
            this.chavenfe.ReadOnly = true;
            this.chavenfe.Width = 300;
            // num_nfce
            this.num_nfce.HeaderText = "NFCe";
            this.num_nfce.Name = "num_nfce";
            this.num_nfce.ReadOnly = true;
            // nrv
            this.nrv.HeaderText = "RV";
            this.nrv.Name = "nrv";
            this.nrv.ReadOnly = true;
            // nserie
            this.nserie.HeaderText = "Serie";
            this.nserie.Name = "nserie";
            this.nserie.ReadOnly = true;
            this.nserie.Width = 45;
            // nfce_cont
            this.nfce_cont.HeaderText = "NFCe(Cont.)";
            this.nfce_cont.Name = "nfce_cont";
            this.nfce_cont.ReadOnly = true;
            // status
            this.status.HeaderText = "Status";
            this.status.Name = "status";
            this.status.ReadOnly = true;
            this.status.Width = 50;
            // optPendente
            this.optPendente.AutoSize = true;
            this.optPendente.Checked = true;
            this.optPendente.Location = new System.Drawing.Point(98, 18);
            this.optPendente.Name = "optPendente";
            this.optPendente.Size = new System.Drawing.Size(76, 17);
            this.optPendente.TabIndex = 16;
            this.optPendente.TabStop = true;
            this.optPendente.Text = "Pendentes";
            this.optPendente.UseVisualStyleBackColor = true;
            this.optPendente.CheckedChanged += new System.EventHandler(this.optPendente_CheckedChanged);
            // tbProcessamentos
            this.tbProcessamentos.Controls.Add(this.panelProcessamentos);
            this.tbProcessamentos.Location = new System.Drawing.Point(4, 22);
            this.tbProcessamentos.Name = "tbProcessamentos";
            this.tbProcessamentos.Size = new System.Drawing.Size(1166, 644);
            this.tbProcessamentos.TabIndex = 4;
            this.tbProcessamentos.Text = "Processamentos";
            this.tbProcessamentos.UseVisualStyleBackColor = true;
            // panelProcessamentos
            this.panelProcessamentos.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.panelProcessamentos.Controls.Add(this.gbProcessamentos);
            this.panelProcessamentos.Location = new System.Drawing.Point(4, 4);
            this.panelProcessamentos.Name = "panelProcessamentos";
            this.panelProcessamentos.Size = new System.Drawing.Size(1159, 637);
            this.panelProcessamentos.TabIndex = 0;
            // gbProcessamentos
            this.gbProcessamentos.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.gbProcessamentos.Controls.Add(this.gbProcData);
            this.gbProcessamentos.Controls.Add(this.cboProcFilial);
            this.gbProcessamentos.Controls.Add(this.lblFilial);
            this.gbProcessamentos.Controls.Add(this.btnProcExecutar);
            this.gbProcessamentos.Controls.Add(this.txtRetornoProc);
            this.gbProcessamentos.Controls.Add(this.label50);
            this.gbProcessamentos.Controls.Add(this.cboProcTipos);
            this.gbProcessamentos.Controls.Add(this.label51);
            this.gbProcessamentos.Location = new System.Drawing.Point(4, 3);
            this.gbProcessamentos.Name = "gbProcessamentos";
            this.gbProcessamentos.Size = new System.Drawing.Size(1152, 631);
            this.gbProcessamentos.TabIndex = 0;
            this.gbProcessamentos.TabStop = false;
            this.gbProcessamentos.Text = "Execução de Processamentos";
            // gbProcData
            this.gbProcData.Controls.Add(this.label56);
            this.gbProcData.Controls.Add(this.dtProcInicial);
            this.gbProcData.Controls.Add(this.dtProcFim);
            this.gbProcData.Controls.Add(this.label57);
            this.gbProcData.Location = new System.Drawing.Point(312, 11);
            this.gbProcData.Name = "gbProcData";
            this.gbProcData.Size = new System.Drawing.Size(237, 54);
            this.gbProcData.TabIndex = 42;
            this.gbProcData.TabStop = false;
            this.gbProcData.Visible = false;
            // label56
            this.label56.AutoSize = true;
            this.label56.Location = new System.Drawing.Point(124, 10);
            this.label56.Name = "label56";
            this.label56.Size = new System.Drawing.Size(52, 13);
            this.label56.TabIndex = 38;
            this.label56.Text = "Data Fim:";
            // dtProcInicial
            this.dtProcInicial.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtProcInicial.Location = new System.Drawing.Point(13, 27);
            this.dtProcInicial.Name = "dtProcInicial";
            this.dtProcInicial.Size = new System.Drawing.Size(95, 20);
            this.dtProcInicial.TabIndex = 35;
            // dtProcFim
            this.dtProcFim.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtProcFim.Location = new System.Drawing.Point(127, 27);
            this.dtProcFim.Name = "dtProcFim";
            this.dtProcFim.Size = new System.Drawing.Size(95, 20);
            this.dtProcFim.TabIndex = 37;
            // label57
            this.label57.AutoSize = true;
            this.label57.Location = new System.Drawing.Point(10, 10);
            this.label57.Name = "label57";
            this.label57.Size = new System.Drawing.Size(63, 13);
            this.label57.TabIndex = 36;
            this.label57.Text = "Data Início:";
            // cboProcFilial
            this.cboProcFilial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboProcFilial.FormattingEnabled = true;
            this.cboProcFilial.Location = new System.Drawing.Point(249, 37);
            this.cboProcFilial.Name = "cboProcFilial";
            this.cboProcFilial.Size = new System.Drawing.Size(57, 21);
            this.cboProcFilial.TabIndex = 40;
            // lblFilial
            this.lblFilial.AutoSize = true;
            this.lblFilial.Location = new System.Drawing.Point(246, 21);
            this.lblFilial.Name = "lblFilial";
            this.lblFilial.Size = new System.Drawing.Size(30, 13);
            this.lblFilial.TabIndex = 41;
            this.lblFilial.Text = "Filial:";
            // btnProcExecutar
            this.btnProcExecutar.Location = new System.Drawing.Point(474, 74);
            this.btnProcExecutar.Name = "btnProcExecutar";
            this.btnProcExecutar.Size = new System.Drawing.Size(75, 23);
            this.btnProcExecutar.TabIndex = 39;
            this.btnProcExecutar.Text = "Executar";
            this.btnProcExecutar.UseVisualStyleBackColor = true;
            this.btnProcExecutar.Click += new System.EventHandler(this.btnProcExecutar_Click);
            // txtRetornoProc
            this.txtRetornoProc.Location = new System.Drawing.Point(6, 100);
            this.txtRetornoProc.Multiline = true;
            this.txtRetornoProc.Name = "txtRetornoProc";
            this.txtRetornoProc.Size = new System.Drawing.Size(543, 153);
            this.txtRetornoProc.TabIndex = 38;
            // label50
            this.label50.AutoSize = true;
            this.label50.Location = new System.Drawing.Point(3, 84);
            this.label50.Name = "label50";
            this.label50.Size = new System.Drawing.Size(48, 13);
            this.label50.TabIndex = 37;
            this.label50.Text = "Retorno:";
            // cboProcTipos
            this.cboProcTipos.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboProcTipos.FormattingEnabled = true;
            this.cboProcTipos.Location = new System.Drawing.Point(6, 37);
            this.cboProcTipos.Name = "cboProcTipos";
            this.cboProcTipos.Size = new System.Drawing.Size(237, 21);
            this.cboProcTipos.TabIndex = 33;
            this.cboProcTipos.SelectedIndexChanged += new System.EventHandler(this.cboProcTipos_SelectedIndexChanged);
            // label51
            this.label51.AutoSize = true;
            this.label51.Location = new System.Drawing.Point(6, 21);
            this.label51.Name = "label51";
            this.label51.Size = new System.Drawing.Size(142, 13);
            this.label51.TabIndex = 36;
            this.label51.Text = "Selecione o Processamento:";
            // tbImportacaoColetor
            this.tbImportacaoColetor.Controls.Add(this.panelDevolucaoRegistros);
            this.tbImportacaoColetor.Location = new System.Drawing.Point(4, 22);
            this.tbImportacaoColetor.Name = "tbImportacaoColetor";
            this.tbImportacaoColetor.Size = new System.Drawing.Size(1166, 644);
            this.tbImportacaoColetor.TabIndex = 6;
            this.tbImportacaoColetor.Text = "Importação Coletor";
            this.tbImportacaoColetor.UseVisualStyleBackColor = true;
            // panelDevolucaoRegistros
            this.panelDevolucaoRegistros.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.panelDevolucaoRegistros.Controls.Add(this.btnDevolucaoNovo);
            this.panelDevolucaoRegistros.Controls.Add(this.chkDevolucaoTodos);
            this.panelDevolucaoRegistros.Controls.Add(this.chkDevolucaoAtu);
            this.panelDevolucaoRegistros.Controls.Add(this.dgImportacaoColetor);
            this.panelDevolucaoRegistros.Controls.Add(this.gbDevolucaoFiltros);
            this.panelDevolucaoRegistros.Location = new System.Drawing.Point(4, 4);
            this.panelDevolucaoRegistros.Name = "panelDevolucaoRegistros";
            this.panelDevolucaoRegistros.Size = new System.Drawing.Size(1159, 637);
            this.panelDevolucaoRegistros.TabIndex = 0;
            // btnDevolucaoNovo
            this.btnDevolucaoNovo.Enabled = false;
            this.btnDevolucaoNovo.Location = new System.Drawing.Point(155, 130);
            this.btnDevolucaoNovo.Name = "btnDevolucaoNovo";
            this.btnDevolucaoNovo.Size = new System.Drawing.Size(130, 23);
            this.btnDevolucaoNovo.TabIndex = 69;
            this.btnDevolucaoNovo.Text = "Novo Processamento";
            this.btnDevolucaoNovo.UseVisualStyleBackColor = true;
            this.btnDevolucaoNovo.Click += new System.EventHandler(this.btnDevolucaoNovo_Click);
            // chkDevolucaoTodos
            this.chkDevolucaoTodos.AutoSize = true;
            this.chkDevolucaoTodos.Location = new System.Drawing.Point(3, 134);
            this.chkDevolucaoTodos.Name = "chkDevolucaoTodos";
            this.chkDevolucaoTodos.Size = new System.Drawing.Size(105, 17);
            this.chkDevolucaoTodos.TabIndex = 67;
            this.chkDevolucaoTodos.Text = "Selecionar todos";
            this.chkDevolucaoTodos.UseVisualStyleBackColor = true;
            this.chkDevolucaoTodos.CheckedChanged += new System.EventHandler(this.chkDevolucaoTodos_CheckedChanged);
            // chkDevolucaoAtu
            this.chkDevolucaoAtu.AutoSize = true;
            this.chkDevolucaoAtu.Enabled = false;
            this.chkDevolucaoAtu.Location = new System.Drawing.Point(339, 134);
            this.chkDevolucaoAtu.Name = "chkDevolucaoAtu";
            this.chkDevolucaoAtu.Size = new System.Drawing.Size(251, 17);
            this.chkDevolucaoAtu.TabIndex = 53;
            this.chkDevolucaoAtu.Text = "Atualizar GRID Automaticamente (30 segundos)";
            this.chkDevolucaoAtu.UseVisualStyleBackColor = true;
            // dgImportacaoColetor
            this.dgImportacaoColetor.AllowUserToAddRows = false;
            this.dgImportacaoColetor.AllowUserToDeleteRows = false;
            this.dgImportacaoColetor.AllowUserToOrderColumns = true;
            this.dgImportacaoColetor.AllowUserToResizeColumns = false;
            this.dgImportacaoColetor.AllowUserToResizeRows = false;
            this.dgImportacaoColetor.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.dgImportacaoColetor.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgImportacaoColetor.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.devolucaoSelecionado,
            this.devolucaoFilial,
            this.devolucaoData,
            this.devolucaoCaixa,
            this.devolucaoRV,
            this.devolucaoValorTotal,
            this.devolucaoCodigoColeta,
            this.devolucaoSituacao});
            dataGridViewCellStyle37.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle37.BackColor = System.Drawing.Color.LightGray;
            dataGridViewCellStyle37.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle37.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle37.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            dataGridViewCellStyle37.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle37.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgImportacaoColetor.DefaultCellStyle = dataGridViewCellStyle37;
            this.dgImportacaoColetor.Location = new System.Drawing.Point(2, 157);
            this.dgImportacaoColetor.Name = "dgImportacaoColetor";
            this.dgImportacaoColetor.RowHeadersVisible = false;
            dataGridViewCellStyle38.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.dgImportacaoColetor.RowsDefaultCellStyle = dataGridViewCellStyle38;
            this.dgImportacaoColetor.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgImportacaoColetor.Size = new System.Drawing.Size(1154, 477);
            this.dgImportacaoColetor.TabIndex = 34;
            this.dgImportacaoColetor.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgDevolucaoRegistros_CellContentClick);
            this.dgImportacaoColetor.MouseClick += new System.Windows.Forms.MouseEventHandler(this.dgDevolucaoRegistros_MouseClick);
            // devolucaoSelecionado
            this.devolucaoSelecionado.HeaderText = "";
            this.devolucaoSelecionado.Name = "devolucaoSelecionado";
            this.devolucaoSelecionado.ReadOnly = true;
            this.devolucaoSelecionado.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.devolucaoSelecionado.Width = 45;
            // devolucaoFilial
            this.devolucaoFilial.HeaderText = "Filial";
            this.devolucaoFilial.Name = "devolucaoFilial";
            this.devolucaoFilial.Width = 40;
            // devolucaoData
            this.devolucaoData.HeaderText = "Data Registro";
            this.devolucaoData.Name = "devolucaoData";
            this.devolucaoData.Width = 80;
            // devolucaoCaixa
            this.devolucaoCaixa.HeaderText = "Caixa";
            this.devolucaoCaixa.Name = "devolucaoCaixa";
            this.devolucaoCaixa.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.devolucaoCaixa.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.devolucaoCaixa.Width = 40;
            // devolucaoRV
            this.devolucaoRV.HeaderText = "RV";
            this.devolucaoRV.Name = "devolucaoRV";
            this.devolucaoRV.Width = 50;
            // devolucaoValorTotal
            this.devolucaoValorTotal.HeaderText = "Valor Total";
            this.devolucaoValorTotal.Name = "devolucaoValorTotal";
            // devolucaoCodigoColeta
            this.devolucaoCodigoColeta.HeaderText = "Código Coleta";
            this.devolucaoCodigoColeta.Name = "devolucaoCodigoColeta";
            // devolucaoSituacao
            this.devolucaoSituacao.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.devolucaoSituacao.HeaderText = "Situação";
            this.devolucaoSituacao.Name = "devolucaoSituacao";
            // gbDevolucaoFiltros
            this.gbDevolucaoFiltros.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.gbDevolucaoFiltros.Controls.Add(this.cboDevolucaoCaixa);
            this.gbDevolucaoFiltros.Controls.Add(this.btnDevolucaoExcluir);
            this.gbDevolucaoFiltros.Controls.Add(this.btnDevolucaoSelecionar);
            this.gbDevolucaoFiltros.Controls.Add(this.cmdDevolucaoIncluir);
            this.gbDevolucaoFiltros.Controls.Add(this.lblDevolucaoData);
            this.gbDevolucaoFiltros.Controls.Add(this.btnDevolucaoExecutar);
            this.gbDevolucaoFiltros.Controls.Add(this.lblDevolucaoCaixa);
            this.gbDevolucaoFiltros.Controls.Add(this.dtDevolucaoData);
            this.gbDevolucaoFiltros.Controls.Add(this.label74);
            this.gbDevolucaoFiltros.Controls.Add(this.cboDevolucaoFilial);
            this.gbDevolucaoFiltros.Controls.Add(this.txtDevolucaoRV);
            this.gbDevolucaoFiltros.Controls.Add(this.lblDevolucaoRV);
            this.gbDevolucaoFiltros.Location = new System.Drawing.Point(4, 3);
            this.gbDevolucaoFiltros.Name = "gbDevolucaoFiltros";
            this.gbDevolucaoFiltros.Size = new System.Drawing.Size(1152, 125);
            this.gbDevolucaoFiltros.TabIndex = 0;
            this.gbDevolucaoFiltros.TabStop = false;
            this.gbDevolucaoFiltros.Text = "Filtros dos Dados da Venda";
            this.gbDevolucaoFiltros.Enter += new System.EventHandler(this.groupBox11_Enter);
            // cboDevolucaoCaixa
            this.cboDevolucaoCaixa.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDevolucaoCaixa.FormattingEnabled = true;
            this.cboDevolucaoCaixa.Location = new System.Drawing.Point(181, 42);
            this.cboDevolucaoCaixa.Name = "cboDevolucaoCaixa";
            this.cboDevolucaoCaixa.Size = new System.Drawing.Size(72, 21);
            this.cboDevolucaoCaixa.TabIndex = 36;
            // btnDevolucaoExcluir
            this.btnDevolucaoExcluir.Location = new System.Drawing.Point(421, 41);
            this.btnDevolucaoExcluir.Name = "btnDevolucaoExcluir";
            this.btnDevolucaoExcluir.Size = new System.Drawing.Size(75, 23);
            this.btnDevolucaoExcluir.TabIndex = 19;
            this.btnDevolucaoExcluir.Text = "Excluir";
            this.btnDevolucaoExcluir.UseVisualStyleBackColor = true;
            this.btnDevolucaoExcluir.Click += new System.EventHandler(this.btnDevolucaoExcluir_Click);
            // btnDevolucaoSelecionar
            this.btnDevolucaoSelecionar.Location = new System.Drawing.Point(9, 85);
            this.btnDevolucaoSelecionar.Name = "btnDevolucaoSelecionar";
            this.btnDevolucaoSelecionar.Size = new System.Drawing.Size(172, 23);
            this.btnDevolucaoSelecionar.TabIndex = 20;
            this.btnDevolucaoSelecionar.Text = "Selecionar Vendas por Período";
            this.btnDevolucaoSelecionar.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnDevolucaoSelecionar.UseVisualStyleBackColor = true;
            this.btnDevolucaoSelecionar.Click += new System.EventHandler(this.btnDevolucaoSelecionar_Click);
            // cmdDevolucaoIncluir
            this.cmdDevolucaoIncluir.Location = new System.Drawing.Point(340, 41);
            this.cmdDevolucaoIncluir.Name = "cmdDevolucaoIncluir";
            this.cmdDevolucaoIncluir.Size = new System.Drawing.Size(75, 23);
            this.cmdDevolucaoIncluir.TabIndex = 18;
            this.cmdDevolucaoIncluir.Text = "Incluir";
            this.cmdDevolucaoIncluir.UseVisualStyleBackColor = true;
            this.cmdDevolucaoIncluir.Click += new System.EventHandler(this.cmdDevolucaoIncluir_Click);
            // lblDevolucaoData
            this.lblDevolucaoData.AutoSize = true;
            this.lblDevolucaoData.Location = new System.Drawing.Point(6, 25);
            this.lblDevolucaoData.Name = "lblDevolucaoData";
            this.lblDevolucaoData.Size = new System.Drawing.Size(33, 13);
            this.lblDevolucaoData.TabIndex = 17;
            this.lblDevolucaoData.Text = "Data:";
            this.lblDevolucaoData.Click += new System.EventHandler(this.lblDevolucaoData_Click);
            // btnDevolucaoExecutar
            this.btnDevolucaoExecutar.Enabled = false;
            this.btnDevolucaoExecutar.Location = new System.Drawing.Point(340, 85);
            this.btnDevolucaoExecutar.Name = "btnDevolucaoExecutar";
            this.btnDevolucaoExecutar.Size = new System.Drawing.Size(156, 23);
            this.btnDevolucaoExecutar.TabIndex = 35;
            this.btnDevolucaoExecutar.Text = "Executar Processamento";
            this.btnDevolucaoExecutar.UseVisualStyleBackColor = true;
            this.btnDevolucaoExecutar.Click += new System.EventHandler(this.btnDevolucaoExecutar_Click);
            // lblDevolucaoCaixa
            this.lblDevolucaoCaixa.AutoSize = true;
            this.lblDevolucaoCaixa.Location = new System.Drawing.Point(178, 26);
            this.lblDevolucaoCaixa.Name = "lblDevolucaoCaixa";
            this.lblDevolucaoCaixa.Size = new System.Drawing.Size(36, 13);
            this.lblDevolucaoCaixa.TabIndex = 16;
            this.lblDevolucaoCaixa.Text = "Caixa:";
            // dtDevolucaoData
            this.dtDevolucaoData.CustomFormat = "dd/MM/yyyy";
            this.dtDevolucaoData.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dtDevolucaoData.Location = new System.Drawing.Point(9, 42);
            this.dtDevolucaoData.Name = "dtDevolucaoData";
            this.dtDevolucaoData.Size = new System.Drawing.Size(101, 20);
            this.dtDevolucaoData.TabIndex = 10;
            this.dtDevolucaoData.ValueChanged += new System.EventHandler(this.dtDevolucaoData_ValueChanged);
            // label74
            this.label74.AutoSize = true;
            this.label74.Location = new System.Drawing.Point(113, 25);
            this.label74.Name = "label74";
            this.label74.Size = new System.Drawing.Size(27, 13);
            this.label74.TabIndex = 14;
            this.label74.Text = "Filial";
            // cboDevolucaoFilial
            this.cboDevolucaoFilial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDevolucaoFilial.FormattingEnabled = true;
            this.cboDevolucaoFilial.Location = new System.Drawing.Point(116, 42);
            this.cboDevolucaoFilial.Name = "cboDevolucaoFilial";
            this.cboDevolucaoFilial.Size = new System.Drawing.Size(59, 21);
            this.cboDevolucaoFilial.TabIndex = 11;
            this.cboDevolucaoFilial.SelectedIndexChanged += new System.EventHandler(this.cboDevolucaoFilial_SelectedIndexChanged);
            // txtDevolucaoRV
            this.txtDevolucaoRV.Location = new System.Drawing.Point(259, 43);
            this.txtDevolucaoRV.Name = "txtDevolucaoRV";
            this.txtDevolucaoRV.Size = new System.Drawing.Size(75, 20);
            this.txtDevolucaoRV.TabIndex = 15;
            this.txtDevolucaoRV.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtDevolucaoRV_KeyPress);
            // lblDevolucaoRV
            this.lblDevolucaoRV.AutoSize = true;
            this.lblDevolucaoRV.Location = new System.Drawing.Point(256, 27);
            this.lblDevolucaoRV.Name = "lblDevolucaoRV";
            this.lblDevolucaoRV.Size = new System.Drawing.Size(25, 13);
            this.lblDevolucaoRV.TabIndex = 12;
            this.lblDevolucaoRV.Text = "RV:";
            this.lblDevolucaoRV.Click += new System.EventHandler(this.label76_Click);
            // tabConfig
            this.tabConfig.Controls.Add(this.grpLegendas);
            this.tabConfig.Controls.Add(this.grdFiliais);
            this.tabConfig.Controls.Add(this.grpCertificados);
            this.tabConfig.Controls.Add(this.groupBox5);
            this.tabConfig.Controls.Add(this.groupBox2);
            this.tabConfig.Location = new System.Drawing.Point(4, 22);
            this.tabConfig.Name = "tabConfig";
            this.tabConfig.Size = new System.Drawing.Size(1180, 676);
            this.tabConfig.TabIndex = 2;
            this.tabConfig.Text = "Configurações";
            this.tabConfig.UseVisualStyleBackColor = true;
            // grpLegendas
            this.grpLegendas.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.grpLegendas.Controls.Add(this.grpValidade);
            this.grpLegendas.Controls.Add(this.grpCSC);
            this.grpLegendas.Location = new System.Drawing.Point(965, 522);
            this.grpLegendas.Name = "grpLegendas";
            this.grpLegendas.Size = new System.Drawing.Size(207, 151);
            this.grpLegendas.TabIndex = 7;
            this.grpLegendas.TabStop = false;
            this.grpLegendas.Text = "Legenda";
            // grpValidade
            this.grpValidade.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grpValidade.Controls.Add(this.label68);
            this.grpValidade.Controls.Add(this.label67);
            this.grpValidade.Controls.Add(this.label66);
            this.grpValidade.Location = new System.Drawing.Point(6, 76);
            this.grpValidade.Name = "grpValidade";
            this.grpValidade.Size = new System.Drawing.Size(195, 69);
            this.grpValidade.TabIndex = 1;
            this.grpValidade.TabStop = false;
            this.grpValidade.Text = "Validade Certificado";
            // label68
            this.label68.BackColor = System.Drawing.Color.Red;
            this.label68.Location = new System.Drawing.Point(6, 53);
            this.label68.Name = "label68";
            this.label68.Size = new System.Drawing.Size(176, 13);
            this.label68.TabIndex = 3;
            this.label68.Text = "Certificado Expirado";
            // label67
            this.label67.BackColor = System.Drawing.Color.Orange;
            this.label67.Location = new System.Drawing.Point(6, 33);
            this.label67.Name = "label67";
            this.label67.Size = new System.Drawing.Size(176, 13);
            this.label67.TabIndex = 2;
            this.label67.Text = "Data Vencimento 20 dias ou menos";
            // label66
            this.label66.BackColor = System.Drawing.Color.LightGreen;
            this.label66.Location = new System.Drawing.Point(6, 17);
            this.label66.Name = "label66";
            this.label66.Size = new System.Drawing.Size(176, 13);
            this.label66.TabIndex = 1;
            this.label66.Text = "Certificado Válido";
            // grpCSC
            this.grpCSC.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grpCSC.Controls.Add(this.label65);
            this.grpCSC.Controls.Add(this.label52);
            this.grpCSC.Location = new System.Drawing.Point(6, 17);
            this.grpCSC.Name = "grpCSC";
            this.grpCSC.Size = new System.Drawing.Size(190, 53);
            this.grpCSC.TabIndex = 0;
            this.grpCSC.TabStop = false;
            this.grpCSC.Text = "CSC";
            // label65
            this.label65.BackColor = System.Drawing.Color.Red;
            this.label65.Location = new System.Drawing.Point(6, 32);
            this.label65.Name = "label65";
            this.label65.Size = new System.Drawing.Size(176, 13);
            this.label65.TabIndex = 1;
            this.label65.Text = "Não Preenchido";
            // label52
            this.label52.BackColor = System.Drawing.Color.LightGreen;
            this.label52.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label52.ForeColor = System.Drawing.SystemColors.ControlText;
            this.label52.Location = new System.Drawing.Point(6, 16);
            this.label52.Name = "label52";
            this.label52.Size = new System.Drawing.Size(176, 13);
            this.label52.TabIndex = 0;
            this.label52.Text = "Preenchido";
            // grdFiliais
            this.grdFiliais.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.grdFiliais.AutoSize = true;
            this.grdFiliais.Controls.Add(this.label44);
            this.grdFiliais.Controls.Add(this.chklstFiliais);
            this.grdFiliais.Controls.Add(this.btnContPendpLoja);
            this.grdFiliais.Controls.Add(this.lstFiliais);
            this.grdFiliais.Location = new System.Drawing.Point(6, 522);
            this.grdFiliais.Name = "grdFiliais";
            this.grdFiliais.Size = new System.Drawing.Size(953, 160);
            this.grdFiliais.TabIndex = 6;
            this.grdFiliais.TabStop = false;
            this.grdFiliais.Text = "Processamento de Contingências e Pendentes";
            // label44
            this.label44.AutoSize = true;
            this.label44.Location = new System.Drawing.Point(28, 18);
            this.label44.Name = "label44";
            this.label44.Size = new System.Drawing.Size(129, 13);
            this.label44.TabIndex = 41;
            this.label44.Text = "Marcar/Desmarcar Todos";
            this.label44.Click += new System.EventHandler(this.label44_Click);
            // chklstFiliais
            this.chklstFiliais.AutoSize = true;
            this.chklstFiliais.Checked = true;
            this.chklstFiliais.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chklstFiliais.Location = new System.Drawing.Point(9, 19);
            this.chklstFiliais.Name = "chklstFiliais";
            this.chklstFiliais.Size = new System.Drawing.Size(15, 14);
            this.chklstFiliais.TabIndex = 42;
            this.chklstFiliais.UseVisualStyleBackColor = true;
            this.chklstFiliais.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged);
            // btnContPendpLoja
            this.btnContPendpLoja.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.btnContPendpLoja.Location = new System.Drawing.Point(854, 31);
            this.btnContPendpLoja.Name = "btnContPendpLoja";
            this.btnContPendpLoja.Size = new System.Drawing.Size(93, 43);
            this.btnContPendpLoja.TabIndex = 2;
            this.btnContPendpLoja.Text = "Contingências e Pendências";
            this.btnContPendpLoja.UseVisualStyleBackColor = true;
            this.btnContPendpLoja.Click += new System.EventHandler(this.btnContPend_Click_1);
            // lstFiliais
            this.lstFiliais.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.lstFiliais.FormattingEnabled = true;
            this.lstFiliais.Location = new System.Drawing.Point(6, 32);
            this.lstFiliais.Name = "lstFiliais";
            this.lstFiliais.Size = new System.Drawing.Size(842, 109);
            this.lstFiliais.TabIndex = 1;
            // grpCertificados
            this.grpCertificados.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grpCertificados.Controls.Add(this.grdCerts);
            this.grpCertificados.Location = new System.Drawing.Point(6, 281);
            this.grpCertificados.Name = "grpCertificados";
            this.grpCertificados.Size = new System.Drawing.Size(1166, 235);
            this.grpCertificados.TabIndex = 5;
            this.grpCertificados.TabStop = false;
            this.grpCertificados.Text = "Dados Empresa";
            // grdCerts
            this.grdCerts.AllowUserToAddRows = false;
            this.grdCerts.AllowUserToDeleteRows = false;
            this.grdCerts.AllowUserToResizeRows = false;
            this.grdCerts.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grdCerts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.grdCerts.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.g_filial,
            this.g_razao,
            this.g_nomeFantasia,
            this.g_cnpj,
            this.g_UF,
            this.g_csc,
            this.g_idtoken,
            this.g_validade,
            this.g_status,
            this.g_SGRConfig});
            this.grdCerts.Location = new System.Drawing.Point(9, 14);
            this.grdCerts.Name = "grdCerts";
            this.grdCerts.ReadOnly = true;
            this.grdCerts.RowHeadersVisible = false;
            this.grdCerts.Size = new System.Drawing.Size(1151, 213);
            this.grdCerts.TabIndex = 1;
            this.grdCerts.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.grdCerts_CellContentClick);
            this.grdCerts.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.grdCerts_CellFormatting);
            // g_filial
            dataGridViewCellStyle39.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.g_filial.DefaultCellStyle = dataGridViewCellStyle39;
            this.g_filial.HeaderText = "Filial";
            this.g_filial.Name = "g_filial";
            this.g_filial.ReadOnly = true;
            this.g_filial.Width = 30;
            // g_razao
            this.g_razao.HeaderText = "Razão Social";
            this.g_razao.Name = "g_razao";
            this.g_razao.ReadOnly = true;
            this.g_razao.Width = 280;
            // g_nomeFantasia
            this.g_nomeFantasia.HeaderText = "Nome Fantasia";
            this.g_nomeFantasia.Name = "g_nomeFantasia";
            this.g_nomeFantasia.ReadOnly = true;
            this.g_nomeFantasia.Width = 280;
            // g_cnpj
            this.g_cnpj.HeaderText = "CNPJ";
            this.g_cnpj.Name = "g_cnpj";
            this.g_cnpj.ReadOnly = true;
            // g_UF
            dataGridViewCellStyle40.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.g_UF.DefaultCellStyle = dataGridViewCellStyle40;
            this.g_UF.HeaderText = "UF";
            this.g_UF.Name = "g_UF";
            this.g_UF.ReadOnly = true;
            this.g_UF.Width = 30;
            // g_csc
            this.g_csc.HeaderText = "CSC";
            this.g_csc.Name = "g_csc";
            this.g_csc.ReadOnly = true;
            this.g_csc.Width = 220;
            // g_idtoken
            dataGridViewCellStyle41.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.g_idtoken.DefaultCellStyle = dataGridViewCellStyle41;
            this.g_idtoken.HeaderText = "Token";
            this.g_idtoken.Name = "g_idtoken";
            this.g_idtoken.ReadOnly = true;
            this.g_idtoken.Width = 40;
            // g_validade
            this.g_validade.HeaderText = "Validade Certificado";
            this.g_validade.Name = "g_validade";
            this.g_validade.ReadOnly = true;
            this.g_validade.Width = 115;
            // g_status
            this.g_status.HeaderText = "Status Sefaz";
            this.g_status.Name = "g_status";
            this.g_status.ReadOnly = true;
            this.g_status.Width = 50;
            // g_SGRConfig
            this.g_SGRConfig.HeaderText = "SGR Config.";
            this.g_SGRConfig.Name = "g_SGRConfig";
            this.g_SGRConfig.ReadOnly = true;
            this.g_SGRConfig.Text = "Config";
            // groupBox5
            this.groupBox5.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.groupBox5.Controls.Add(this.btnProc526);
            this.groupBox5.Controls.Add(this.btnProcProtGed);
            this.groupBox5.Controls.Add(this.btnProcPendMysql);
            this.groupBox5.Controls.Add(this.btnAbrirPastaAPI);
            this.groupBox5.Controls.Add(this.btnAbrirPastaLogsAPI);
            this.groupBox5.Controls.Add(this.button12);
            this.groupBox5.Controls.Add(this.btnAbrirPastaPainel);
            this.groupBox5.Controls.Add(this.btnEndPublicado);
            this.groupBox5.Controls.Add(this.btnAbrirPastaLogsPainel);
            this.groupBox5.Controls.Add(this.txtResult);
            this.groupBox5.Controls.Add(this.button5);
            this.groupBox5.Controls.Add(this.button4);
            this.groupBox5.Controls.Add(this.button3);
            this.groupBox5.Controls.Add(this.button2);
            this.groupBox5.Location = new System.Drawing.Point(515, 3);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(657, 275);
            this.groupBox5.TabIndex = 4;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "CydeRo";
            // btnProc526
            this.btnProc526.Location = new System.Drawing.Point(6, 223);
            this.btnProc526.Name = "btnProc526";
            this.btnProc526.Size = new System.Drawing.Size(96, 35);
            this.btnProc526.TabIndex = 15;
            this.btnProc526.Text = "Processamento Rej 526";
            this.btnProc526.UseVisualStyleBackColor = true;
            this.btnProc526.Click += new System.EventHandler(this.btnProc526_Click);
            // btnProcProtGed
            this.btnProcProtGed.Location = new System.Drawing.Point(6, 153);
            this.btnProcProtGed.Name = "btnProcProtGed";
            this.btnProcProtGed.Size = new System.Drawing.Size(96, 35);
            this.btnProcProtGed.TabIndex = 14;
            this.btnProcProtGed.Text = "Processar Protocolos GED";
            this.btnProcProtGed.UseVisualStyleBackColor = true;
            this.btnProcProtGed.Click += new System.EventHandler(this.button14_Click);
            // btnProcPendMysql
            this.btnProcPendMysql.Location = new System.Drawing.Point(6, 188);
            this.btnProcPendMysql.Name = "btnProcPendMysql";
            this.btnProcPendMysql.Size = new System.Drawing.Size(96, 35);
            this.btnProcPendMysql.TabIndex = 13;
            this.btnProcPendMysql.Text = "Pendente de Processamento";
            this.btnProcPendMysql.UseVisualStyleBackColor = true;
            this.btnProcPendMysql.Click += new System.EventHandler(this.btnProcPendMysql_Click);
            // btnAbrirPastaAPI
            this.btnAbrirPastaAPI.Location = new System.Drawing.Point(108, 186);
            this.btnAbrirPastaAPI.Name = "btnAbrirPastaAPI";
            this.btnAbrirPastaAPI.Size = new System.Drawing.Size(96, 41);
            this.btnAbrirPastaAPI.TabIndex = 12;
            this.btnAbrirPastaAPI.Text = "Abrir Pasta API";
            this.btnAbrirPastaAPI.UseVisualStyleBackColor = true;
            this.btnAbrirPastaAPI.Click += new System.EventHandler(this.button13_Click);
            // btnAbrirPastaLogsAPI
            this.btnAbrirPastaLogsAPI.Location = new System.Drawing.Point(108, 225);
            this.btnAbrirPastaLogsAPI.Name = "btnAbrirPastaLogsAPI";
            this.btnAbrirPastaLogsAPI.Size = new System.Drawing.Size(96, 41);
            this.btnAbrirPastaLogsAPI.TabIndex = 11;
            this.btnAbrirPastaLogsAPI.Text = "Abrir Pasta LOGs API";
            this.btnAbrirPastaLogsAPI.UseVisualStyleBackColor = true;
            this.btnAbrirPastaLogsAPI.Click += new System.EventHandler(this.btnAbrirPastaLogsAPI_Click);
            // button12
            this.button12.Location = new System.Drawing.Point(6, 118);
            this.button12.Name = "button12";
            this.button12.Size = new System.Drawing.Size(96, 35);
            this.button12.TabIndex = 10;
            this.button12.Text = "Processar Pendente GED";
            this.button12.UseVisualStyleBackColor = true;
            this.button12.Click += new System.EventHandler(this.button12_Click);
            // btnAbrirPastaPainel
            this.btnAbrirPastaPainel.Location = new System.Drawing.Point(210, 186);
            this.btnAbrirPastaPainel.Name = "btnAbrirPastaPainel";
            this.btnAbrirPastaPainel.Size = new System.Drawing.Size(96, 41);
            this.btnAbrirPastaPainel.TabIndex = 9;
            this.btnAbrirPastaPainel.Text = "Abrir Pasta PAINEL";
            this.btnAbrirPastaPainel.UseVisualStyleBackColor = true;
            this.btnAbrirPastaPainel.Click += new System.EventHandler(this.button11_Click);
            // btnEndPublicado
            this.btnEndPublicado.Location = new System.Drawing.Point(312, 186);
            this.btnEndPublicado.Name = "btnEndPublicado";
            this.btnEndPublicado.Size = new System.Drawing.Size(96, 41);
            this.btnEndPublicado.TabIndex = 8;
            this.btnEndPublicado.Text = "Endereço Publicado";
            this.btnEndPublicado.UseVisualStyleBackColor = true;
            this.btnEndPublicado.Visible = false;
            this.btnEndPublicado.Click += new System.EventHandler(this.button7_Click);
            // btnAbrirPastaLogsPainel
            this.btnAbrirPastaLogsPainel.Location = new System.Drawing.Point(210, 225);
            this.btnAbrirPastaLogsPainel.Name = "btnAbrirPastaLogsPainel";
            this.btnAbrirPastaLogsPainel.Size = new System.Drawing.Size(96, 41);
            this.btnAbrirPastaLogsPainel.TabIndex = 7;
            this.btnAbrirPastaLogsPainel.Text = "Abrir Pasta LOGs PAINEL";
            this.btnAbrirPastaLogsPainel.UseVisualStyleBackColor = true;
            this.btnAbrirPastaLogsPainel.Click += new System.EventHandler(this.button6_Click);
            // txtResult
            this.txtResult.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.txtResult.Location = new System.Drawing.Point(108, 15);
            this.txtResult.Multiline = true;
            this.txtResult.Name = "txtResult";
            this.txtResult.Size = new System.Drawing.Size(543, 165);
            this.txtResult.TabIndex = 6;
            // button5
            this.button5.Location = new System.Drawing.Point(312, 225);
            this.button5.Name = "button5";
            this.button5.Size = new System.Drawing.Size(96, 41);
            this.button5.TabIndex = 5;
            this.button5.Text = "Encerrar Painel";
            this.button5.UseVisualStyleBackColor = true;
            this.button5.Click += new System.EventHandler(this.button5_Click);
            // button4
            this.button4.Location = new System.Drawing.Point(6, 83);
            this.button4.Name = "button4";
            this.button4.Size = new System.Drawing.Size(96, 35);
            this.button4.TabIndex = 4;
            this.button4.Text = "Contingências e Pendentes";
            this.button4.UseVisualStyleBackColor = true;
            this.button4.Click += new System.EventHandler(this.btnContPend_Click_1);
            // button3
            this.button3.Location = new System.Drawing.Point(6, 49);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(96, 35);
            this.button3.TabIndex = 3;
            this.button3.Text = "Status Sefaz";
            this.button3.UseVisualStyleBackColor = true;
            this.button3.Click += new System.EventHandler(this.button3_Click);
            // button2
            this.button2.Location = new System.Drawing.Point(6, 14);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(96, 35);
            this.button2.TabIndex = 2;
            this.button2.Text = "Status CydeRo";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // groupBox2
            this.groupBox2.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.groupBox2.Controls.Add(this.tabConfiguracao);
            this.groupBox2.Location = new System.Drawing.Point(5, 3);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(504, 275);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Parâmetros";
            // tabConfiguracao
            this.tabConfiguracao.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.tabConfiguracao.Controls.Add(this.tabConfigGeral);
            this.tabConfiguracao.Controls.Add(this.tabConfigEmpresa);
            this.tabConfiguracao.Controls.Add(this.pagLinearTransportador);
            this.tabConfiguracao.Location = new System.Drawing.Point(7, 14);
            this.tabConfiguracao.Name = "tabConfiguracao";
            this.tabConfiguracao.SelectedIndex = 0;
            this.tabConfiguracao.Size = new System.Drawing.Size(491, 255);
            this.tabConfiguracao.TabIndex = 1;
            // tabConfigGeral
            this.tabConfigGeral.Controls.Add(this.label69);
            this.tabConfigGeral.Controls.Add(this.DtgInfo);
            this.tabConfigGeral.Location = new System.Drawing.Point(4, 22);
            this.tabConfigGeral.Name = "tabConfigGeral";
            this.tabConfigGeral.Padding = new System.Windows.Forms.Padding(3);
            this.tabConfigGeral.Size = new System.Drawing.Size(483, 229);
            this.tabConfigGeral.TabIndex = 0;
            this.tabConfigGeral.Text = "Geral";
            this.tabConfigGeral.UseVisualStyleBackColor = true;
            // label69
            this.label69.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label69.ForeColor = System.Drawing.Color.MediumBlue;
            this.label69.Location = new System.Drawing.Point(3, 193);
            this.label69.Name = "label69";
            this.label69.Size = new System.Drawing.Size(471, 33);
            this.label69.TabIndex = 4;
            this.label69.Text = "Apenas alguns parâmetros permitem a alteração pelo GRID, e somente quando execut" +
    "ado o Painel no Servidor.";
            // DtgInfo
            this.DtgInfo.AllowUserToAddRows = false;
            this.DtgInfo.AllowUserToDeleteRows = false;
            this.DtgInfo.AllowUserToResizeRows = false;
            this.DtgInfo.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.DtgInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DtgInfo.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Label,
            this.Valor});
            this.DtgInfo.Location = new System.Drawing.Point(6, 6);
            this.DtgInfo.MultiSelect = false;
            this.DtgInfo.Name = "DtgInfo";
            this.DtgInfo.RowHeadersVisible = false;
            this.DtgInfo.Size = new System.Drawing.Size(471, 185);
            this.DtgInfo.TabIndex = 0;
            this.DtgInfo.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.DtgInfo_CellClick);
            this.DtgInfo.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.DtgInfo_CellValueChanged);
            // Label
            this.Label.HeaderText = "Descrição";
            this.Label.Name = "Label";
            this.Label.ReadOnly = true;
            this.Label.Width = 200;
            // Valor
            this.Valor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.Valor.HeaderText = "Valor";
            this.Valor.Name = "Valor";
            this.Valor.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // tabConfigEmpresa
            this.tabConfigEmpresa.Controls.Add(this.label70);
            this.tabConfigEmpresa.Controls.Add(this.grdConfigEmpresa);
            this.tabConfigEmpresa.Location = new System.Drawing.Point(4, 22);
            this.tabConfigEmpresa.Name = "tabConfigEmpresa";
            this.tabConfigEmpresa.Padding = new System.Windows.Forms.Padding(3);
            this.tabConfigEmpresa.Size = new System.Drawing.Size(483, 229);
            this.tabConfigEmpresa.TabIndex = 1;
            this.tabConfigEmpresa.Text = "Empresa";
            this.tabConfigEmpresa.UseVisualStyleBackColor = true;
            // label70
            this.label70.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label70.ForeColor = System.Drawing.Color.MediumBlue;
            this.label70.Location = new System.Drawing.Point(3, 193);
            this.label70.Name = "label70";
            this.label70.Size = new System.Drawing.Size(471, 33);
            this.label70.TabIndex = 5;
            this.label70.Text = "Apenas alguns parâmetros permitem a alteração pelo GRID, e somente quando execut" +
    "ado o Painel no Servidor.";
            // grdConfigEmpresa
            this.grdConfigEmpresa.AllowUserToAddRows = false;
            this.grdConfigEmpresa.AllowUserToDeleteRows = false;
            this.grdConfigEmpresa.AllowUserToResizeRows = false;
            this.grdConfigEmpresa.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.grdConfigEmpresa.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.grdConfigEmpresa.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.empID,
            this.dataGridViewTextBoxColumn1,
            this.dataGridViewTextBoxColumn2});
            this.grdConfigEmpresa.Location = new System.Drawing.Point(6, 6);
            this.grdConfigEmpresa.MultiSelect = false;
            this.grdConfigEmpresa.Name = "grdConfigEmpresa";
            this.grdConfigEmpresa.RowHeadersVisible = false;
            this.grdConfigEmpresa.Size = new System.Drawing.Size(471, 185);
        }
    }
}
