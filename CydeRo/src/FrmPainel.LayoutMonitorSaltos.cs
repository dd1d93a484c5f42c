namespace CydeRo
{
    partial class FrmPainel
    {
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Abas principais (tbPages, tabGerente), filtros do monitor NFC-e, menus de ações,
        /// Inutilização e Exportação.
        /// </summary>
        private void InitializeMonitorAndGapTabs()
        {
            // 
            // tbPages
            // 
            this.tbPages.Controls.Add(this.tabDadosNFCe);
            this.tbPages.Controls.Add(this.tbGraphs);
            this.tbPages.Controls.Add(this.tabSG);
            this.tbPages.Controls.Add(this.tabADM);
            this.tbPages.Controls.Add(this.tabConfig);
            this.tbPages.Controls.Add(this.tbTestes);
            this.tbPages.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbPages.Name = "tbPages";
            this.tbPages.Size = new System.Drawing.Size(1184, 700);
            // 
            // tabDadosNFCe
            // 
            this.tabDadosNFCe.Controls.Add(this.tabGerente);
            this.tabDadosNFCe.UseVisualStyleBackColor = true;
            this.tabDadosNFCe.Location = new System.Drawing.Point(4, 22);
            this.tabDadosNFCe.Name = "tabDadosNFCe";
            this.tabDadosNFCe.Size = new System.Drawing.Size(1176, 674);
            this.tabDadosNFCe.Text = "Painel NFCe";
            // 
            // tabGerente
            // 
            this.tabGerente.Controls.Add(this.tabNFCe);
            this.tabGerente.Controls.Add(this.tabCaixas);
            this.tabGerente.Controls.Add(this.tbInutilizacao);
            this.tabGerente.Controls.Add(this.tbExportacao);
            this.tabGerente.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabGerente.Name = "tabGerente";
            this.tabGerente.Size = new System.Drawing.Size(1176, 674);
            this.tabGerente.SelectedIndexChanged += new System.EventHandler(this.tabControl1_SelectedIndexChanged);
            // 
            // tabNFCe
            // 
            this.tabNFCe.Controls.Add(this.grpFiltros);
            this.tabNFCe.Controls.Add(this.groupBox1);
            this.tabNFCe.UseVisualStyleBackColor = true;
            this.tabNFCe.Location = new System.Drawing.Point(4, 22);
            this.tabNFCe.Name = "tabNFCe";
            this.tabNFCe.Size = new System.Drawing.Size(1168, 648);
            this.tabNFCe.Text = "NFC-e";
            // 
            // tbInutilizacao
            // 
            this.tbInutilizacao.Controls.Add(this.grpSaltos);
            this.tbInutilizacao.Controls.Add(this.gbExpXMLInutilizacao);
            this.tbInutilizacao.UseVisualStyleBackColor = true;
            this.tbInutilizacao.Location = new System.Drawing.Point(4, 22);
            this.tbInutilizacao.Name = "tbInutilizacao";
            this.tbInutilizacao.Size = new System.Drawing.Size(1168, 648);
            this.tbInutilizacao.Text = "Inutilização";
            // 
            // tbExportacao
            // 
            this.tbExportacao.Controls.Add(this.gpExportacaoXML);
            this.tbExportacao.UseVisualStyleBackColor = true;
            this.tbExportacao.Location = new System.Drawing.Point(4, 22);
            this.tbExportacao.Name = "tbExportacao";
            this.tbExportacao.Size = new System.Drawing.Size(1168, 648);
            this.tbExportacao.Text = "Exportação";
            // 
            // grpFiltros
            // 
            this.grpFiltros.Controls.Add(this.panel1);
            this.grpFiltros.Controls.Add(this.label1);
            this.grpFiltros.Controls.Add(this.cboData);
            this.grpFiltros.Controls.Add(this.label8);
            this.grpFiltros.Controls.Add(this.cboDataFim);
            this.grpFiltros.Controls.Add(this.chkPeriodo);
            this.grpFiltros.Controls.Add(this.label3);
            this.grpFiltros.Controls.Add(this.cboFilial);
            this.grpFiltros.Controls.Add(this.label2);
            this.grpFiltros.Controls.Add(this.cboCaixa);
            this.grpFiltros.Controls.Add(this.label9);
            this.grpFiltros.Controls.Add(this.txtRegistros);
            this.grpFiltros.Controls.Add(this.chkAllSt);
            this.grpFiltros.Controls.Add(this.chkStatusArq);
            this.grpFiltros.Controls.Add(this.chkAllTp);
            this.grpFiltros.Controls.Add(this.chkTipoArq);
            this.grpFiltros.Controls.Add(this.chkStatusCFe);
            this.grpFiltros.Controls.Add(this.chkLogCFe);
            this.grpFiltros.Controls.Add(this.label4);
            this.grpFiltros.Controls.Add(this.txtRV);
            this.grpFiltros.Controls.Add(this.label5);
            this.grpFiltros.Controls.Add(this.txtNFCe);
            this.grpFiltros.Controls.Add(this.label6);
            this.grpFiltros.Controls.Add(this.txtNFCeF);
            this.grpFiltros.Controls.Add(this.label7);
            this.grpFiltros.Controls.Add(this.txtcStat);
            this.grpFiltros.Controls.Add(this.label16);
            this.grpFiltros.Controls.Add(this.txtCPFCNPJ);
            this.grpFiltros.Controls.Add(this.label17);
            this.grpFiltros.Controls.Add(this.txtChave);
            this.grpFiltros.Controls.Add(this.chkPendGED);
            this.grpFiltros.Controls.Add(this.chkRolagem);
            this.grpFiltros.Controls.Add(this.chkAtuAuto);
            this.grpFiltros.Controls.Add(this.label10);
            this.grpFiltros.Controls.Add(this.label19);
            this.grpFiltros.Controls.Add(this.btnPesquisar);
            this.grpFiltros.Controls.Add(this.btnLimpar);
            this.grpFiltros.Controls.Add(this.btnStatusSefazMonitoramento);
            this.grpFiltros.Controls.Add(this.button1);
            this.grpFiltros.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.grpFiltros.Location = new System.Drawing.Point(7, 0);
            this.grpFiltros.Name = "grpFiltros";
            this.grpFiltros.Size = new System.Drawing.Size(1153, 112);
            this.grpFiltros.Text = "Filtros";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.chkFilial);
            this.panel1.Controls.Add(this.chkFilialList);
            this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel1.Location = new System.Drawing.Point(6, 14);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(118, 94);
            // 
            // chkFilial
            // 
            this.chkFilial.AutoSize = true;
            this.chkFilial.Location = new System.Drawing.Point(3, 2);
            this.chkFilial.Name = "chkFilial";
            this.chkFilial.Size = new System.Drawing.Size(100, 17);
            this.chkFilial.Text = "Todas Filiais";
            this.chkFilial.CheckedChanged += new System.EventHandler(this.chkFilial_CheckedChanged);
            // 
            // chkFilialList
            // 
            this.chkFilialList.CheckOnClick = true;
            this.chkFilialList.FormattingEnabled = true;
            this.chkFilialList.Location = new System.Drawing.Point(3, 20);
            this.chkFilialList.Name = "chkFilialList";
            this.chkFilialList.Size = new System.Drawing.Size(110, 64);
            this.chkFilialList.SelectedIndexChanged += new System.EventHandler(this.chkFilialList_SelectedIndexChanged_1);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(130, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(63, 13);
            this.label1.Text = "Data Inicial:";
            // 
            // cboData
            // 
            this.cboData.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.cboData.Location = new System.Drawing.Point(198, 12);
            this.cboData.Name = "cboData";
            this.cboData.Size = new System.Drawing.Size(95, 20);
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(130, 40);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(58, 13);
            this.label8.Text = "Data Final:";
            // 
            // cboDataFim
            // 
            this.cboDataFim.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.cboDataFim.Enabled = false;
            this.cboDataFim.Location = new System.Drawing.Point(198, 36);
            this.cboDataFim.Name = "cboDataFim";
            this.cboDataFim.Size = new System.Drawing.Size(95, 20);
            // 
            // chkPeriodo
            // 
            this.chkPeriodo.AutoSize = true;
            this.chkPeriodo.Location = new System.Drawing.Point(198, 60);
            this.chkPeriodo.Name = "chkPeriodo";
            this.chkPeriodo.Size = new System.Drawing.Size(70, 17);
            this.chkPeriodo.Text = "Período";
            this.chkPeriodo.CheckedChanged += new System.EventHandler(this.chkPeriodo_CheckedChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(300, 16);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(32, 13);
            this.label3.Text = "Filial:";
            // 
            // cboFilial
            // 
            this.cboFilial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFilial.FormattingEnabled = true;
            this.cboFilial.Location = new System.Drawing.Point(340, 12);
            this.cboFilial.Name = "cboFilial";
            this.cboFilial.Size = new System.Drawing.Size(60, 21);
            this.cboFilial.SelectedIndexChanged += new System.EventHandler(this.cboFilial_SelectedIndexChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(300, 40);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(36, 13);
            this.label2.Text = "Caixa:";
            // 
            // cboCaixa
            // 
            this.cboCaixa.FormattingEnabled = true;
            this.cboCaixa.Location = new System.Drawing.Point(340, 36);
            this.cboCaixa.Name = "cboCaixa";
            this.cboCaixa.Size = new System.Drawing.Size(60, 21);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(300, 64);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(36, 13);
            this.label9.Text = "Regs.:";
            // 
            // txtRegistros
            // 
            this.txtRegistros.Location = new System.Drawing.Point(340, 60);
            this.txtRegistros.Name = "txtRegistros";
            this.txtRegistros.Size = new System.Drawing.Size(60, 20);
            this.txtRegistros.Text = "25";
            this.txtRegistros.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtRegistros_KeyPress);
            // 
            // chkAllSt
            // 
            this.chkAllSt.AutoSize = true;
            this.chkAllSt.Location = new System.Drawing.Point(408, 2);
            this.chkAllSt.Name = "chkAllSt";
            this.chkAllSt.Size = new System.Drawing.Size(120, 17);
            this.chkAllSt.Text = "Status Arquivo";
            this.chkAllSt.CheckedChanged += new System.EventHandler(this.chkAllSt_CheckedChanged);
            // 
            // chkStatusArq
            // 
            this.chkStatusArq.CheckOnClick = true;
            this.chkStatusArq.FormattingEnabled = true;
            this.chkStatusArq.Location = new System.Drawing.Point(408, 20);
            this.chkStatusArq.Name = "chkStatusArq";
            this.chkStatusArq.Size = new System.Drawing.Size(150, 64);
            this.chkStatusArq.SelectedIndexChanged += new System.EventHandler(this.chkStatusArq_SelectedIndexChanged);
            // 
            // chkAllTp
            // 
            this.chkAllTp.AutoSize = true;
            this.chkAllTp.Location = new System.Drawing.Point(564, 2);
            this.chkAllTp.Name = "chkAllTp";
            this.chkAllTp.Size = new System.Drawing.Size(110, 17);
            this.chkAllTp.Text = "Tipo Arquivo";
            this.chkAllTp.CheckedChanged += new System.EventHandler(this.chkAllTp_CheckedChanged);
            // 
            // chkTipoArq
            // 
            this.chkTipoArq.CheckOnClick = true;
            this.chkTipoArq.FormattingEnabled = true;
            this.chkTipoArq.Location = new System.Drawing.Point(564, 20);
            this.chkTipoArq.Name = "chkTipoArq";
            this.chkTipoArq.Size = new System.Drawing.Size(120, 64);
            // 
            // chkStatusCFe
            // 
            this.chkStatusCFe.AutoSize = true;
            this.chkStatusCFe.Location = new System.Drawing.Point(690, 2);
            this.chkStatusCFe.Name = "chkStatusCFe";
            this.chkStatusCFe.Size = new System.Drawing.Size(120, 17);
            this.chkStatusCFe.Text = "Status LogCFe";
            this.chkStatusCFe.CheckedChanged += new System.EventHandler(this.chkStatusCFe_CheckedChanged);
            // 
            // chkLogCFe
            // 
            this.chkLogCFe.CheckOnClick = true;
            this.chkLogCFe.Enabled = false;
            this.chkLogCFe.FormattingEnabled = true;
            this.chkLogCFe.Location = new System.Drawing.Point(690, 20);
            this.chkLogCFe.Name = "chkLogCFe";
            this.chkLogCFe.Size = new System.Drawing.Size(130, 64);
            this.chkLogCFe.SelectedIndexChanged += new System.EventHandler(this.chkLogCFe_SelectedIndexChanged);
            this.chkLogCFe.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.chkLogCFe_MouseDoubleClick);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(826, 16);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(25, 13);
            this.label4.Text = "RV:";
            // 
            // txtRV
            // 
            this.txtRV.Location = new System.Drawing.Point(868, 12);
            this.txtRV.Name = "txtRV";
            this.txtRV.Size = new System.Drawing.Size(80, 20);
            this.txtRV.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtRV_KeyPress);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(826, 40);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(38, 13);
            this.label5.Text = "NFC-e:";
            // 
            // txtNFCe
            // 
            this.txtNFCe.Location = new System.Drawing.Point(868, 36);
            this.txtNFCe.Name = "txtNFCe";
            this.txtNFCe.Size = new System.Drawing.Size(80, 20);
            this.txtNFCe.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtNFCe_KeyPress);
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(952, 40);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(13, 13);
            this.label6.Text = "a";
            // 
            // txtNFCeF
            // 
            this.txtNFCeF.Location = new System.Drawing.Point(968, 36);
            this.txtNFCeF.Name = "txtNFCeF";
            this.txtNFCeF.Size = new System.Drawing.Size(80, 20);
            this.txtNFCeF.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtNFCeF_KeyPress);
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(952, 16);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(37, 13);
            this.label7.Text = "cStat:";
            // 
            // txtcStat
            // 
            this.txtcStat.Location = new System.Drawing.Point(992, 12);
            this.txtcStat.Name = "txtcStat";
            this.txtcStat.Size = new System.Drawing.Size(56, 20);
            this.txtcStat.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtcStat_KeyPress);
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Location = new System.Drawing.Point(826, 64);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(62, 13);
            this.label16.Text = "CPF/CNPJ:";
            // 
            // txtCPFCNPJ
            // 
            this.txtCPFCNPJ.Location = new System.Drawing.Point(890, 60);
            this.txtCPFCNPJ.Name = "txtCPFCNPJ";
            this.txtCPFCNPJ.Size = new System.Drawing.Size(158, 20);
            this.txtCPFCNPJ.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtCPFCNPJ_KeyPress);
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(826, 88);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(41, 13);
            this.label17.Text = "Chave:";
            // 
            // txtChave
            // 
            this.txtChave.Location = new System.Drawing.Point(868, 84);
            this.txtChave.Name = "txtChave";
            this.txtChave.Size = new System.Drawing.Size(280, 20);
            this.txtChave.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtChave_KeyPress);
            // 
            // chkPendGED
            // 
            this.chkPendGED.AutoSize = true;
            this.chkPendGED.Location = new System.Drawing.Point(130, 84);
            this.chkPendGED.Name = "chkPendGED";
            this.chkPendGED.Size = new System.Drawing.Size(100, 17);
            this.chkPendGED.Text = "Pendente GED";
            // 
            // chkRolagem
            // 
            this.chkRolagem.AutoSize = true;
            this.chkRolagem.Location = new System.Drawing.Point(240, 84);
            this.chkRolagem.Name = "chkRolagem";
            this.chkRolagem.Size = new System.Drawing.Size(70, 17);
            this.chkRolagem.Text = "Rolagem";
            // 
            // chkAtuAuto
            // 
            this.chkAtuAuto.AutoSize = true;
            this.chkAtuAuto.Location = new System.Drawing.Point(310, 84);
            this.chkAtuAuto.Name = "chkAtuAuto";
            this.chkAtuAuto.Size = new System.Drawing.Size(130, 17);
            this.chkAtuAuto.Text = "Atualização Automática";
            this.chkAtuAuto.CheckedChanged += new System.EventHandler(this.chkAtuAuto_CheckedChanged);
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(564, 88);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(0, 13);
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(690, 88);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(0, 13);
            // 
            // btnPesquisar
            // 
            this.btnPesquisar.UseVisualStyleBackColor = true;
            this.btnPesquisar.Location = new System.Drawing.Point(1056, 10);
            this.btnPesquisar.Name = "btnPesquisar";
            this.btnPesquisar.Size = new System.Drawing.Size(90, 25);
            this.btnPesquisar.Text = "Pesquisar";
            this.btnPesquisar.Click += new System.EventHandler(this.btnPesquisar_Click);
            // 
            // btnLimpar
            // 
            this.btnLimpar.UseVisualStyleBackColor = true;
            this.btnLimpar.Location = new System.Drawing.Point(1056, 36);
            this.btnLimpar.Name = "btnLimpar";
            this.btnLimpar.Size = new System.Drawing.Size(90, 25);
            this.btnLimpar.Text = "Limpar";
            this.btnLimpar.Click += new System.EventHandler(this.btnLimpar_Click);
            // 
            // btnStatusSefazMonitoramento
            // 
            this.btnStatusSefazMonitoramento.UseVisualStyleBackColor = true;
            this.btnStatusSefazMonitoramento.Location = new System.Drawing.Point(1056, 62);
            this.btnStatusSefazMonitoramento.Name = "btnStatusSefazMonitoramento";
            this.btnStatusSefazMonitoramento.Size = new System.Drawing.Size(90, 21);
            this.btnStatusSefazMonitoramento.Text = "Status Sefaz";
            this.btnStatusSefazMonitoramento.Click += new System.EventHandler(this.btnStatusSefazMonitoramento_Click);
            // 
            // button1
            // 
            this.button1.Visible = false;
            this.button1.Location = new System.Drawing.Point(0, 0);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(0, 0);
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // lblRegistros
            // 
            this.lblRegistros.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lblRegistros.AutoSize = true;
            this.lblRegistros.Location = new System.Drawing.Point(880, 12);
            this.lblRegistros.Name = "lblRegistros";
            this.lblRegistros.Size = new System.Drawing.Size(190, 13);
            this.lblRegistros.Text = "Registros encontrados: 000000000";
            // 
            // pctAlerta
            // 
            this.pctAlerta.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pctAlerta.Visible = false;
            this.pctAlerta.Location = new System.Drawing.Point(1080, 12);
            this.pctAlerta.Name = "pctAlerta";
            this.pctAlerta.Size = new System.Drawing.Size(24, 24);
            // 
            // tsMenu
            // 
            this.tsMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripDropDownButton1});
            this.tsMenu.Dock = System.Windows.Forms.DockStyle.None;
            this.tsMenu.Visible = false;
            this.tsMenu.Location = new System.Drawing.Point(3, 16);
            this.tsMenu.Name = "tsMenu";
            this.tsMenu.Size = new System.Drawing.Size(200, 25);
            // 
            // toolStripDropDownButton1
            // 
            this.toolStripDropDownButton1.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.consultarStatusNFCeToolStripMenuItem,
            this.cancelarToolStripMenuItem,
            this.recriarXMLToolStripMenuItem,
            this.ResolverPendnete,
            this.reprocessamentoXMLToolStripMenuItem,
            this.processarContingênciasNFCeToolStripMenuItem,
            this.reprocessarRVToolStripMenuItem1,
            this.recriarRVPDVToolStripMenuItem1,
            this.recriarXMLPDVToolStripMenuItem});
            this.toolStripDropDownButton1.Name = "toolStripDropDownButton1";
            this.toolStripDropDownButton1.Size = new System.Drawing.Size(150, 22);
            this.toolStripDropDownButton1.Text = "Ações Selecionados";
            // 
            // consultarStatusNFCeToolStripMenuItem
            // 
            this.consultarStatusNFCeToolStripMenuItem.Name = "consultarStatusNFCeToolStripMenuItem";
            this.consultarStatusNFCeToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.consultarStatusNFCeToolStripMenuItem.Text = "Consultar Status";
            this.consultarStatusNFCeToolStripMenuItem.Click += new System.EventHandler(this.consultarStatusNFCeToolStripMenuItem_Click);
            // 
            // cancelarToolStripMenuItem
            // 
            this.cancelarToolStripMenuItem.Name = "cancelarToolStripMenuItem";
            this.cancelarToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.cancelarToolStripMenuItem.Text = "Cancelar";
            this.cancelarToolStripMenuItem.Click += new System.EventHandler(this.cancelarToolStripMenuItem_Click);
            // 
            // recriarXMLToolStripMenuItem
            // 
            this.recriarXMLToolStripMenuItem.Name = "recriarXMLToolStripMenuItem";
            this.recriarXMLToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.recriarXMLToolStripMenuItem.Text = "Recriar XML";
            this.recriarXMLToolStripMenuItem.Click += new System.EventHandler(this.recriarXMLToolStripMenuItem_Click);
            // 
            // ResolverPendnete
            // 
            this.ResolverPendnete.Name = "ResolverPendnete";
            this.ResolverPendnete.Size = new System.Drawing.Size(224, 22);
            this.ResolverPendnete.Text = "Resolver Pendente";
            this.ResolverPendnete.Click += new System.EventHandler(this.ResolverPendnete_Click);
            // 
            // reprocessamentoXMLToolStripMenuItem
            // 
            this.reprocessamentoXMLToolStripMenuItem.Name = "reprocessamentoXMLToolStripMenuItem";
            this.reprocessamentoXMLToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.reprocessamentoXMLToolStripMenuItem.Text = "Reprocessar XML";
            this.reprocessamentoXMLToolStripMenuItem.Click += new System.EventHandler(this.reprocessamentoXMLToolStripMenuItem_Click);
            // 
            // processarContingênciasNFCeToolStripMenuItem
            // 
            this.processarContingênciasNFCeToolStripMenuItem.Name = "processarContingênciasNFCeToolStripMenuItem";
            this.processarContingênciasNFCeToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.processarContingênciasNFCeToolStripMenuItem.Text = "Processar Contingências NFCe";
            this.processarContingênciasNFCeToolStripMenuItem.Click += new System.EventHandler(this.processarContingênciasNFCeToolStripMenuItem_Click);
            // 
            // reprocessarRVToolStripMenuItem1
            // 
            this.reprocessarRVToolStripMenuItem1.Name = "reprocessarRVToolStripMenuItem1";
            this.reprocessarRVToolStripMenuItem1.Size = new System.Drawing.Size(224, 22);
            this.reprocessarRVToolStripMenuItem1.Text = "Reprocessar RV";
            this.reprocessarRVToolStripMenuItem1.Click += new System.EventHandler(this.reprocessarRVToolStripMenuItem1_Click);
            // 
            // recriarRVPDVToolStripMenuItem1
            // 
            this.recriarRVPDVToolStripMenuItem1.Name = "recriarRVPDVToolStripMenuItem1";
            this.recriarRVPDVToolStripMenuItem1.Size = new System.Drawing.Size(224, 22);
            this.recriarRVPDVToolStripMenuItem1.Text = "Recriar RV PDV";
            this.recriarRVPDVToolStripMenuItem1.Click += new System.EventHandler(this.recriarRVPDVToolStripMenuItem_Click);
            // 
            // recriarXMLPDVToolStripMenuItem
            // 
            this.recriarXMLPDVToolStripMenuItem.Name = "recriarXMLPDVToolStripMenuItem";
            this.recriarXMLPDVToolStripMenuItem.Size = new System.Drawing.Size(224, 22);
            this.recriarXMLPDVToolStripMenuItem.Text = "Recriar XML PDV";
            this.recriarXMLPDVToolStripMenuItem.Click += new System.EventHandler(this.recriarXMLPDVToolStripMenuItem1_Click);
            // 
            // mnuRecriarXML
            // 
            this.mnuRecriarXML.Name = "mnuRecriarXML";
            this.mnuRecriarXML.Size = new System.Drawing.Size(224, 38);
            this.mnuRecriarXML.Text = "Exportar XML";
            this.mnuRecriarXML.Click += new System.EventHandler(this.mnuRecriarXML_Click);
            // 
            // mnuPendentes
            // 
            this.mnuPendentes.Name = "mnuPendentes";
            this.mnuPendentes.Size = new System.Drawing.Size(224, 38);
            this.mnuPendentes.Text = "Resolver Pendente";
            this.mnuPendentes.Click += new System.EventHandler(this.mnuPendentes_Click);
            // 
            // inutilizarNumeraçãoToolStripMenuItem
            // 
            this.inutilizarNumeraçãoToolStripMenuItem.Name = "inutilizarNumeraçãoToolStripMenuItem";
            this.inutilizarNumeraçãoToolStripMenuItem.Size = new System.Drawing.Size(224, 38);
            this.inutilizarNumeraçãoToolStripMenuItem.Text = "Inutilizar Numeração";
            this.inutilizarNumeraçãoToolStripMenuItem.Click += new System.EventHandler(this.inutilizarNumeraçãoToolStripMenuItem_Click);
            // 
            // visualizarXMLToolStripMenuItem
            // 
            this.visualizarXMLToolStripMenuItem.Name = "visualizarXMLToolStripMenuItem";
            this.visualizarXMLToolStripMenuItem.Size = new System.Drawing.Size(224, 38);
            this.visualizarXMLToolStripMenuItem.Text = "Visualizar XML";
            this.visualizarXMLToolStripMenuItem.Click += new System.EventHandler(this.visualizarXMLToolStripMenuItem_Click);
            // 
            // processarCont
            // 
            this.processarCont.Name = "processarCont";
            this.processarCont.Size = new System.Drawing.Size(224, 38);
            this.processarCont.Text = "Processar Contingência";
            this.processarCont.Click += new System.EventHandler(this.processarCont_Click);
            // 
            // validarNFCeEmRejeiçãoToolStripMenuItem
            // 
            this.validarNFCeEmRejeiçãoToolStripMenuItem.Name = "validarNFCeEmRejeiçãoToolStripMenuItem";
            this.validarNFCeEmRejeiçãoToolStripMenuItem.Size = new System.Drawing.Size(224, 38);
            this.validarNFCeEmRejeiçãoToolStripMenuItem.Text = "Validar NFCe em Rejeição";
            this.validarNFCeEmRejeiçãoToolStripMenuItem.Click += new System.EventHandler(this.validarNFCeEmRejeiçãoToolStripMenuItem_Click);
            // 
            // reprocessarRVToolStripMenuItem
            // 
            this.reprocessarRVToolStripMenuItem.Name = "reprocessarRVToolStripMenuItem";
            this.reprocessarRVToolStripMenuItem.Size = new System.Drawing.Size(224, 38);
            this.reprocessarRVToolStripMenuItem.Text = "Reprocessar RV";
            this.reprocessarRVToolStripMenuItem.Click += new System.EventHandler(this.reprocessarRVToolStripMenuItem_Click_1);
            // 
            // recriarRVPDVToolStripMenuItem
            // 
            this.recriarRVPDVToolStripMenuItem.Name = "recriarRVPDVToolStripMenuItem";
            this.recriarRVPDVToolStripMenuItem.Size = new System.Drawing.Size(224, 38);
            this.recriarRVPDVToolStripMenuItem.Text = "Recriar RV PDV";
            this.recriarRVPDVToolStripMenuItem.Click += new System.EventHandler(this.recriarRVPDVToolStripMenuItem_Click);
            // 
            // recriarXMLPDVToolStripMenuItem1
            // 
            this.recriarXMLPDVToolStripMenuItem1.Name = "recriarXMLPDVToolStripMenuItem1";
            this.recriarXMLPDVToolStripMenuItem1.Size = new System.Drawing.Size(224, 38);
            this.recriarXMLPDVToolStripMenuItem1.Text = "Recriar XML PDV";
            this.recriarXMLPDVToolStripMenuItem1.Click += new System.EventHandler(this.recriarXMLPDVToolStripMenuItem1_Click);
            // 
            // grpSaltos
            // 
            this.grpSaltos.Controls.Add(this.label26);
            this.grpSaltos.Controls.Add(this.cboFilialLacunas);
            this.grpSaltos.Controls.Add(this.dtMes);
            this.grpSaltos.Controls.Add(this.button9);
            this.grpSaltos.Controls.Add(this.chkSelTodos);
            this.grpSaltos.Controls.Add(this.btnInutTodos);
            this.grpSaltos.Controls.Add(this.btnRecriarSelecionados);
            this.grpSaltos.Controls.Add(this.label46);
            this.grpSaltos.Controls.Add(this.lblSaltosTotal);
            this.grpSaltos.Controls.Add(this.dtgSaltos);
            this.grpSaltos.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.grpSaltos.Location = new System.Drawing.Point(6, 6);
            this.grpSaltos.Name = "grpSaltos";
            this.grpSaltos.Size = new System.Drawing.Size(1154, 300);
            this.grpSaltos.Text = "Saltos de Numeração";
            // 
            // label26
            // 
            this.label26.AutoSize = true;
            this.label26.Location = new System.Drawing.Point(8, 22);
            this.label26.Name = "label26";
            this.label26.Size = new System.Drawing.Size(32, 13);
            this.label26.Text = "Filial:";
            // 
            // cboFilialLacunas
            // 
            this.cboFilialLacunas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFilialLacunas.FormattingEnabled = true;
            this.cboFilialLacunas.Location = new System.Drawing.Point(46, 18);
            this.cboFilialLacunas.Name = "cboFilialLacunas";
            this.cboFilialLacunas.Size = new System.Drawing.Size(60, 21);
            // 
            // dtMes
            // 
            this.dtMes.CustomFormat = "MM/yyyy";
            this.dtMes.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dtMes.Location = new System.Drawing.Point(114, 18);
            this.dtMes.Name = "dtMes";
            this.dtMes.Size = new System.Drawing.Size(80, 20);
            // 
            // button9
            // 
            this.button9.UseVisualStyleBackColor = true;
            this.button9.Location = new System.Drawing.Point(200, 16);
            this.button9.Name = "button9";
            this.button9.Size = new System.Drawing.Size(90, 25);
            this.button9.Text = "Pesquisar";
            this.button9.Click += new System.EventHandler(this.button9_Click);
            // 
            // chkSelTodos
            // 
            this.chkSelTodos.AutoSize = true;
            this.chkSelTodos.Location = new System.Drawing.Point(300, 20);
            this.chkSelTodos.Name = "chkSelTodos";
            this.chkSelTodos.Size = new System.Drawing.Size(110, 17);
            this.chkSelTodos.Text = "Selecionar Todos";
            this.chkSelTodos.CheckedChanged += new System.EventHandler(this.chkSelTodos_CheckedChanged);
            // 
            // btnInutTodos
            // 
            this.btnInutTodos.UseVisualStyleBackColor = true;
            this.btnInutTodos.Location = new System.Drawing.Point(420, 16);
            this.btnInutTodos.Name = "btnInutTodos";
            this.btnInutTodos.Size = new System.Drawing.Size(140, 25);
            this.btnInutTodos.Text = "Inutilizar Selecionados";
            this.btnInutTodos.Click += new System.EventHandler(this.btnInutTodos_Click);
            // 
            // btnRecriarSelecionados
            // 
            this.btnRecriarSelecionados.UseVisualStyleBackColor = true;
            this.btnRecriarSelecionados.Location = new System.Drawing.Point(566, 16);
            this.btnRecriarSelecionados.Name = "btnRecriarSelecionados";
            this.btnRecriarSelecionados.Size = new System.Drawing.Size(140, 25);
            this.btnRecriarSelecionados.Text = "Recriar Selecionados";
            this.btnRecriarSelecionados.Click += new System.EventHandler(this.btnRecriarSelecionados_Click);
            // 
            // label46
            // 
            this.label46.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label46.AutoSize = true;
            this.label46.Location = new System.Drawing.Point(1000, 22);
            this.label46.Name = "label46";
            this.label46.Size = new System.Drawing.Size(80, 13);
            this.label46.Text = "Total de Saltos:";
            // 
            // lblSaltosTotal
            // 
            this.lblSaltosTotal.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lblSaltosTotal.AutoSize = true;
            this.lblSaltosTotal.Location = new System.Drawing.Point(1090, 22);
            this.lblSaltosTotal.Name = "lblSaltosTotal";
            this.lblSaltosTotal.Size = new System.Drawing.Size(13, 13);
            this.lblSaltosTotal.Text = "0";
            // 
            // dtgSaltos
            // 
            this.dtgSaltos.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.chkSel,
            this.filiallacuna,
            this.caixalacuna,
            this.serielacuna,
            this.iniciolacuna,
            this.finallacuna,
            this.btnInutFaixa,
            this.nprot});
            this.dtgSaltos.AllowUserToAddRows = false;
            this.dtgSaltos.AllowUserToDeleteRows = false;
            this.dtgSaltos.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.dtgSaltos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dtgSaltos.Location = new System.Drawing.Point(8, 46);
            this.dtgSaltos.Name = "dtgSaltos";
            this.dtgSaltos.Size = new System.Drawing.Size(1138, 246);
            this.dtgSaltos.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dtgSaltos_CellContentClick);
            // 
            // gbExpXMLInutilizacao
            // 
            this.gbExpXMLInutilizacao.Controls.Add(this.label76);
            this.gbExpXMLInutilizacao.Controls.Add(this.cboExportInutFilial);
            this.gbExpXMLInutilizacao.Controls.Add(this.lblDataInicioExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.dtExportInutDataInicial);
            this.gbExpXMLInutilizacao.Controls.Add(this.lblDataFimExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.dtExportInutDataFim);
            this.gbExpXMLInutilizacao.Controls.Add(this.chkMesSalto);
            this.gbExpXMLInutilizacao.Controls.Add(this.label79);
            this.gbExpXMLInutilizacao.Controls.Add(this.txtExportInutSerie);
            this.gbExpXMLInutilizacao.Controls.Add(this.label81);
            this.gbExpXMLInutilizacao.Controls.Add(this.txtExportInutNumIni);
            this.gbExpXMLInutilizacao.Controls.Add(this.label82);
            this.gbExpXMLInutilizacao.Controls.Add(this.txtExportInutNumFIn);
            this.gbExpXMLInutilizacao.Controls.Add(this.btnExportInutPesquisar);
            this.gbExpXMLInutilizacao.Controls.Add(this.btnExportInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.chkTodosExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.lblRegistrosExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.pgbExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.lblProgressExpInut);
            this.gbExpXMLInutilizacao.Controls.Add(this.dgExportInut);
            this.gbExpXMLInutilizacao.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.gbExpXMLInutilizacao.Location = new System.Drawing.Point(6, 310);
            this.gbExpXMLInutilizacao.Name = "gbExpXMLInutilizacao";
            this.gbExpXMLInutilizacao.Size = new System.Drawing.Size(1154, 332);
            this.gbExpXMLInutilizacao.Text = "Exportação XML Inutilizados";
            // 
            // label76
            // 
            this.label76.AutoSize = true;
            this.label76.Location = new System.Drawing.Point(8, 22);
            this.label76.Name = "label76";
            this.label76.Size = new System.Drawing.Size(32, 13);
            this.label76.Text = "Filial:";
            // 
            // cboExportInutFilial
            // 
            this.cboExportInutFilial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboExportInutFilial.FormattingEnabled = true;
            this.cboExportInutFilial.Location = new System.Drawing.Point(46, 18);
            this.cboExportInutFilial.Name = "cboExportInutFilial";
            this.cboExportInutFilial.Size = new System.Drawing.Size(60, 21);
            // 
            // lblDataInicioExpInut
            // 
            this.lblDataInicioExpInut.AutoSize = true;
            this.lblDataInicioExpInut.Location = new System.Drawing.Point(112, 22);
            this.lblDataInicioExpInut.Name = "lblDataInicioExpInut";
            this.lblDataInicioExpInut.Size = new System.Drawing.Size(63, 13);
            this.lblDataInicioExpInut.Text = "Data Inicial:";
            // 
            // dtExportInutDataInicial
            // 
            this.dtExportInutDataInicial.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtExportInutDataInicial.Location = new System.Drawing.Point(178, 18);
            this.dtExportInutDataInicial.Name = "dtExportInutDataInicial";
            this.dtExportInutDataInicial.Size = new System.Drawing.Size(95, 20);
            // 
            // lblDataFimExpInut
            // 
            this.lblDataFimExpInut.AutoSize = true;
            this.lblDataFimExpInut.Location = new System.Drawing.Point(280, 22);
            this.lblDataFimExpInut.Name = "lblDataFimExpInut";
            this.lblDataFimExpInut.Size = new System.Drawing.Size(58, 13);
            this.lblDataFimExpInut.Text = "Data Final:";
            // 
            // dtExportInutDataFim
            // 
            this.dtExportInutDataFim.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtExportInutDataFim.Location = new System.Drawing.Point(342, 18);
            this.dtExportInutDataFim.Name = "dtExportInutDataFim";
            this.dtExportInutDataFim.Size = new System.Drawing.Size(95, 20);
            // 
            // chkMesSalto
            // 
            this.chkMesSalto.AutoSize = true;
            this.chkMesSalto.Location = new System.Drawing.Point(444, 20);
            this.chkMesSalto.Name = "chkMesSalto";
            this.chkMesSalto.Size = new System.Drawing.Size(100, 17);
            this.chkMesSalto.Text = "Mês do Salto";
            this.chkMesSalto.CheckedChanged += new System.EventHandler(this.chkMesSalto_CheckedChanged);
            // 
            // label79
            // 
            this.label79.AutoSize = true;
            this.label79.Location = new System.Drawing.Point(550, 22);
            this.label79.Name = "label79";
            this.label79.Size = new System.Drawing.Size(34, 13);
            this.label79.Text = "Série:";
            // 
            // txtExportInutSerie
            // 
            this.txtExportInutSerie.Location = new System.Drawing.Point(586, 18);
            this.txtExportInutSerie.Name = "txtExportInutSerie";
            this.txtExportInutSerie.Size = new System.Drawing.Size(50, 20);
            this.txtExportInutSerie.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtExportInutSerie_KeyPress);
            // 
            // label81
            // 
            this.label81.AutoSize = true;
            this.label81.Location = new System.Drawing.Point(642, 22);
            this.label81.Name = "label81";
            this.label81.Size = new System.Drawing.Size(49, 13);
            this.label81.Text = "Nº Inicial:";
            // 
            // txtExportInutNumIni
            // 
            this.txtExportInutNumIni.Location = new System.Drawing.Point(694, 18);
            this.txtExportInutNumIni.Name = "txtExportInutNumIni";
            this.txtExportInutNumIni.Size = new System.Drawing.Size(70, 20);
            this.txtExportInutNumIni.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtExportInutNumIni_KeyPress);
            // 
            // label82
            // 
            this.label82.AutoSize = true;
            this.label82.Location = new System.Drawing.Point(770, 22);
            this.label82.Name = "label82";
            this.label82.Size = new System.Drawing.Size(44, 13);
            this.label82.Text = "Nº Final:";
            // 
            // txtExportInutNumFIn
            // 
            this.txtExportInutNumFIn.Location = new System.Drawing.Point(818, 18);
            this.txtExportInutNumFIn.Name = "txtExportInutNumFIn";
            this.txtExportInutNumFIn.Size = new System.Drawing.Size(70, 20);
            this.txtExportInutNumFIn.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtExportInutNumFIn_KeyPress);
            // 
            // btnExportInutPesquisar
            // 
            this.btnExportInutPesquisar.UseVisualStyleBackColor = true;
            this.btnExportInutPesquisar.Location = new System.Drawing.Point(896, 16);
            this.btnExportInutPesquisar.Name = "btnExportInutPesquisar";
            this.btnExportInutPesquisar.Size = new System.Drawing.Size(80, 25);
            this.btnExportInutPesquisar.Text = "Pesquisar";
            this.btnExportInutPesquisar.Click += new System.EventHandler(this.btnExportInutPesquisar_Click);
            // 
            // btnExportInut
            // 
            this.btnExportInut.UseVisualStyleBackColor = true;
            this.btnExportInut.Location = new System.Drawing.Point(982, 16);
            this.btnExportInut.Name = "btnExportInut";
            this.btnExportInut.Size = new System.Drawing.Size(100, 25);
            this.btnExportInut.Text = "Exportar XML";
            this.btnExportInut.Click += new System.EventHandler(this.btnExportInut_Click);
            // 
            // chkTodosExpInut
            // 
            this.chkTodosExpInut.AutoSize = true;
            this.chkTodosExpInut.Location = new System.Drawing.Point(8, 48);
            this.chkTodosExpInut.Name = "chkTodosExpInut";
            this.chkTodosExpInut.Size = new System.Drawing.Size(110, 17);
            this.chkTodosExpInut.Text = "Selecionar Todos";
            this.chkTodosExpInut.CheckedChanged += new System.EventHandler(this.chkTodosExpInut_CheckedChanged);
            // 
            // lblRegistrosExpInut
            // 
            this.lblRegistrosExpInut.AutoSize = true;
            this.lblRegistrosExpInut.Location = new System.Drawing.Point(130, 50);
            this.lblRegistrosExpInut.Name = "lblRegistrosExpInut";
            this.lblRegistrosExpInut.Size = new System.Drawing.Size(120, 13);
            this.lblRegistrosExpInut.Text = "Total de Registros: 0";
            // 
            // pgbExpInut
            // 
            this.pgbExpInut.Visible = false;
            this.pgbExpInut.Location = new System.Drawing.Point(600, 46);
            this.pgbExpInut.Name = "pgbExpInut";
            this.pgbExpInut.Size = new System.Drawing.Size(400, 18);
            // 
            // lblProgressExpInut
            // 
            this.lblProgressExpInut.AutoSize = true;
            this.lblProgressExpInut.Visible = false;
            this.lblProgressExpInut.Location = new System.Drawing.Point(1006, 50);
            this.lblProgressExpInut.Name = "lblProgressExpInut";
            this.lblProgressExpInut.Size = new System.Drawing.Size(30, 13);
            // 
            // dgExportInut
            // 
            this.dgExportInut.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ExpSelecaoInut,
            this.ExpDataInut,
            this.ExpFilialInut,
            this.ExpSerieInut,
            this.ExpCaixaInut,
            this.ExpNRVInut,
            this.ExpStatusInut,
            this.ExpNFCeInicialInut,
            this.ExpNFCeFinalInut,
            this.ExpModeloInut,
            this.ExpProtocoloInut,
            this.ExpChaveInut,
            this.ExpExportado,
            this.ExpTipoInut,
            this.ExpTipoDadosInut,
            this.ExpTipoArqInut,
            this.ExpCstatInut,
            this.ExpIdInut,
            this.ExpProtocoloAutInut,
            this.ExpStatusGEDInut});
            this.dgExportInut.AllowUserToAddRows = false;
            this.dgExportInut.AllowUserToDeleteRows = false;
            this.dgExportInut.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.dgExportInut.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgExportInut.Location = new System.Drawing.Point(8, 70);
            this.dgExportInut.Name = "dgExportInut";
            this.dgExportInut.Size = new System.Drawing.Size(1138, 254);
            this.dgExportInut.Paint += new System.Windows.Forms.PaintEventHandler(this.dgExportInut_Paint);
            // 
            // gpExportacaoXML
            // 
            this.gpExportacaoXML.Controls.Add(this.gbFiltroExportacaoXML);
            this.gpExportacaoXML.Controls.Add(this.panelExportXML);
            this.gpExportacaoXML.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.gpExportacaoXML.Location = new System.Drawing.Point(6, 6);
            this.gpExportacaoXML.Name = "gpExportacaoXML";
            this.gpExportacaoXML.Size = new System.Drawing.Size(1154, 636);
            this.gpExportacaoXML.Text = "Exportação XML";
            // 
            // gbFiltroExportacaoXML
            // 
            this.gbFiltroExportacaoXML.Controls.Add(this.label71);
            this.gbFiltroExportacaoXML.Controls.Add(this.label72);
            this.gbFiltroExportacaoXML.Controls.Add(this.label75);
            this.gbFiltroExportacaoXML.Controls.Add(this.dtInicialExp);
            this.gbFiltroExportacaoXML.Controls.Add(this.dtFinalExp);
            this.gbFiltroExportacaoXML.Controls.Add(this.cboFilialExp);
            this.gbFiltroExportacaoXML.Controls.Add(this.btnPesquisarExp);
            this.gbFiltroExportacaoXML.Controls.Add(this.btnExportarXML2);
            this.gbFiltroExportacaoXML.Controls.Add(this.gbFiltrosExtrasExp);
            this.gbFiltroExportacaoXML.Controls.Add(this.chkFiltrosExtrasExp);
            this.gbFiltroExportacaoXML.Location = new System.Drawing.Point(6, 16);
            this.gbFiltroExportacaoXML.Name = "gbFiltroExportacaoXML";
            this.gbFiltroExportacaoXML.Size = new System.Drawing.Size(420, 128);
            this.gbFiltroExportacaoXML.Text = "Filtros";
            // 
            // chkFiltrosExtrasExp
            // 
            this.chkFiltrosExtrasExp.AutoSize = true;
            this.chkFiltrosExtrasExp.Location = new System.Drawing.Point(280, 70);
            this.chkFiltrosExtrasExp.Name = "chkFiltrosExtrasExp";
            this.chkFiltrosExtrasExp.Size = new System.Drawing.Size(110, 17);
            this.chkFiltrosExtrasExp.Text = "Filtros Extras";
            this.chkFiltrosExtrasExp.CheckedChanged += new System.EventHandler(this.chkFiltrosExtrasExp_CheckedChanged);
            // 
            // chkSel
            // 
            this.chkSel.HeaderText = "";
            this.chkSel.Name = "chkSel";
            // 
            // filiallacuna
            // 
            this.filiallacuna.HeaderText = "Filial";
            this.filiallacuna.Name = "filiallacuna";
            this.filiallacuna.ReadOnly = true;
            // 
            // caixalacuna
            // 
            this.caixalacuna.HeaderText = "Caixa";
            this.caixalacuna.Name = "caixalacuna";
            this.caixalacuna.ReadOnly = true;
            // 
            // serielacuna
            // 
            this.serielacuna.HeaderText = "Série";
            this.serielacuna.Name = "serielacuna";
            this.serielacuna.ReadOnly = true;
            // 
            // iniciolacuna
            // 
            this.iniciolacuna.HeaderText = "Início";
            this.iniciolacuna.Name = "iniciolacuna";
            this.iniciolacuna.ReadOnly = true;
            // 
            // finallacuna
            // 
            this.finallacuna.HeaderText = "Final";
            this.finallacuna.Name = "finallacuna";
            this.finallacuna.ReadOnly = true;
            // 
            // btnInutFaixa
            // 
            this.btnInutFaixa.HeaderText = "Inutilizar";
            this.btnInutFaixa.Name = "btnInutFaixa";
            this.btnInutFaixa.ReadOnly = true;
            // 
            // nprot
            // 
            this.nprot.HeaderText = "Protocolo";
            this.nprot.Name = "nprot";
            this.nprot.ReadOnly = true;
            // 
            // ExpSelecaoInut
            // 
            this.ExpSelecaoInut.HeaderText = "";
            this.ExpSelecaoInut.Name = "ExpSelecaoInut";
            // 
            // ExpDataInut
            // 
            this.ExpDataInut.HeaderText = "Data";
            this.ExpDataInut.Name = "ExpDataInut";
            this.ExpDataInut.ReadOnly = true;
            // 
            // ExpFilialInut
            // 
            this.ExpFilialInut.HeaderText = "Filial";
            this.ExpFilialInut.Name = "ExpFilialInut";
            this.ExpFilialInut.ReadOnly = true;
            // 
            // ExpSerieInut
            // 
            this.ExpSerieInut.HeaderText = "Série";
            this.ExpSerieInut.Name = "ExpSerieInut";
            this.ExpSerieInut.ReadOnly = true;
            // 
            // ExpCaixaInut
            // 
            this.ExpCaixaInut.HeaderText = "Caixa";
            this.ExpCaixaInut.Name = "ExpCaixaInut";
            this.ExpCaixaInut.ReadOnly = true;
            // 
            // ExpNRVInut
            // 
            this.ExpNRVInut.HeaderText = "RV";
            this.ExpNRVInut.Name = "ExpNRVInut";
            this.ExpNRVInut.ReadOnly = true;
            // 
            // ExpStatusInut
            // 
            this.ExpStatusInut.HeaderText = "Status";
            this.ExpStatusInut.Name = "ExpStatusInut";
            this.ExpStatusInut.ReadOnly = true;
            // 
            // ExpNFCeInicialInut
            // 
            this.ExpNFCeInicialInut.HeaderText = "NFCe Inicial";
            this.ExpNFCeInicialInut.Name = "ExpNFCeInicialInut";
            this.ExpNFCeInicialInut.ReadOnly = true;
            // 
            // ExpNFCeFinalInut
            // 
            this.ExpNFCeFinalInut.HeaderText = "NFCe Final";
            this.ExpNFCeFinalInut.Name = "ExpNFCeFinalInut";
            this.ExpNFCeFinalInut.ReadOnly = true;
            // 
            // ExpModeloInut
            // 
            this.ExpModeloInut.HeaderText = "Modelo";
            this.ExpModeloInut.Name = "ExpModeloInut";
            this.ExpModeloInut.ReadOnly = true;
            // 
            // ExpProtocoloInut
            // 
            this.ExpProtocoloInut.HeaderText = "Protocolo";
            this.ExpProtocoloInut.Name = "ExpProtocoloInut";
            this.ExpProtocoloInut.ReadOnly = true;
            // 
            // ExpChaveInut
            // 
            this.ExpChaveInut.HeaderText = "Chave";
            this.ExpChaveInut.Name = "ExpChaveInut";
            this.ExpChaveInut.ReadOnly = true;
            // 
            // ExpExportado
            // 
            this.ExpExportado.HeaderText = "Exportado";
            this.ExpExportado.Name = "ExpExportado";
            this.ExpExportado.ReadOnly = true;
            // 
            // ExpTipoInut
            // 
            this.ExpTipoInut.HeaderText = "Tipo";
            this.ExpTipoInut.Name = "ExpTipoInut";
            this.ExpTipoInut.Visible = false;
            this.ExpTipoInut.ReadOnly = true;
            // 
            // ExpTipoDadosInut
            // 
            this.ExpTipoDadosInut.HeaderText = "Tipo Dados";
            this.ExpTipoDadosInut.Name = "ExpTipoDadosInut";
            this.ExpTipoDadosInut.Visible = false;
            this.ExpTipoDadosInut.ReadOnly = true;
            // 
            // ExpTipoArqInut
            // 
            this.ExpTipoArqInut.HeaderText = "Tipo Arq";
            this.ExpTipoArqInut.Name = "ExpTipoArqInut";
            this.ExpTipoArqInut.Visible = false;
            this.ExpTipoArqInut.ReadOnly = true;
            // 
            // ExpCstatInut
            // 
            this.ExpCstatInut.HeaderText = "cStat";
            this.ExpCstatInut.Name = "ExpCstatInut";
            this.ExpCstatInut.ReadOnly = true;
            // 
            // ExpIdInut
            // 
            this.ExpIdInut.HeaderText = "Id";
            this.ExpIdInut.Name = "ExpIdInut";
            this.ExpIdInut.Visible = false;
            this.ExpIdInut.ReadOnly = true;
            // 
            // ExpProtocoloAutInut
            // 
            this.ExpProtocoloAutInut.HeaderText = "Protocolo Aut.";
            this.ExpProtocoloAutInut.Name = "ExpProtocoloAutInut";
            this.ExpProtocoloAutInut.Visible = false;
            this.ExpProtocoloAutInut.ReadOnly = true;
            // 
            // ExpStatusGEDInut
            // 
            this.ExpStatusGEDInut.HeaderText = "GED";
            this.ExpStatusGEDInut.Name = "ExpStatusGEDInut";
            this.ExpStatusGEDInut.ReadOnly = true;
            this.mnuCancelNFCe.Click += new System.EventHandler(this.mnuCancelNFCe_Click);
        }
    }
}
