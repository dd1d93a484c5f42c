namespace CydeRo
{
    partial class FrmPainel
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmPainel));
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea1 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend1 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series1 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea2 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend2 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series2 = new System.Windows.Forms.DataVisualization.Charting.Series();
            this.dlgSave = new System.Windows.Forms.SaveFileDialog();
            this.ficJson = new System.Windows.Forms.SaveFileDialog();
            this.timer = new System.Windows.Forms.Timer(this.components);
            this.ofdArquivos = new System.Windows.Forms.OpenFileDialog();
            this.imgLstExportXMLInut = new System.Windows.Forms.ImageList(this.components);
            this.chartAcompanhamentoEmissao = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.chtNFCeRejeicao = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.chtEmissao = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.chtVendas = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.chartVolume = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.sfdDanfe = new System.Windows.Forms.SaveFileDialog();
            this.imgLstCorStatus = new System.Windows.Forms.ImageList(this.components);
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.cmsSvcExtras = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.llstStatusArq = new System.Windows.Forms.ImageList(this.components);
            this.lblTotalReg = new System.Windows.Forms.Label();
            this.pctRecarregarMonitor = new System.Windows.Forms.PictureBox();
            this.imgListCorMonitor = new System.Windows.Forms.ImageList(this.components);
            this.dgCodigoStatusSefaz = new System.Windows.Forms.DataGridView();
            this.llblAlteraStatusProcessando = new System.Windows.Forms.LinkLabel();
            this.lblCorProcessando = new System.Windows.Forms.Label();
            this.monthCalendarFeriados = new System.Windows.Forms.MonthCalendar();
            this.iamgensTreeview = new System.Windows.Forms.ImageList(this.components);
            this.imagensTabs = new System.Windows.Forms.ImageList(this.components);
            this.digitalDataGridView1 = new CydeRo.DigitalDataGridView();
            this.lst = new System.Windows.Forms.ImageList(this.components);
            this.llstTipos = new System.Windows.Forms.ImageList(this.components);
            this.ssStatusMonitor = new System.Windows.Forms.StatusStrip();
            this.tsTotalRegistrosMonitor = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
            this.tsRefreshMonitor = new System.Windows.Forms.ToolStripStatusLabel();
            this.llstQtdRegistros = new System.Windows.Forms.ImageList(this.components);
            this.llstProcessamentoTipo = new System.Windows.Forms.ImageList(this.components);
            this.cmstvProcessamentos = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.llsIconesListaArquivos = new System.Windows.Forms.ImageList(this.components);
            this.ssUltimaSinc = new System.Windows.Forms.StatusStrip();
            this.toolStripStatusLabel3 = new System.Windows.Forms.ToolStripStatusLabel();
            this.tslabelUltSinc = new System.Windows.Forms.ToolStripStatusLabel();
            this.imglist16 = new System.Windows.Forms.ImageList(this.components);
            this.llstLacunas = new System.Windows.Forms.ImageList(this.components);
            this.imgList = new System.Windows.Forms.ImageList(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.chartAcompanhamentoEmissao)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtNFCeRejeicao)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtEmissao)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtVendas)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.chartVolume)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctRecarregarMonitor)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgCodigoStatusSefaz)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.digitalDataGridView1)).BeginInit();
            this.ssStatusMonitor.SuspendLayout();
            this.ssUltimaSinc.SuspendLayout();
            this.SuspendLayout();
            // 
            // dlgSave
            // 
            this.dlgSave.FileName = "dlgSaveGeraArq";
            // 
            // ficJson
            // 
            this.ficJson.FileName = "BI-PDV";
            this.ficJson.Filter = "Arquivo JSON|*.json";
            // 
            // timer
            // 
            this.timer.Interval = 30000;
            // 
            // ofdArquivos
            // 
            this.ofdArquivos.FileName = "openFileDialog1";
            this.ofdArquivos.Filter = "Arquivos XML|*.xml";
            this.ofdArquivos.FileOk += new System.ComponentModel.CancelEventHandler(this.ofdArquivos_FileOk);
            // 
            // imgLstExportXMLInut
            // 
            this.imgLstExportXMLInut.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgLstExportXMLInut.ImageStream")));
            this.imgLstExportXMLInut.TransparentColor = System.Drawing.Color.Transparent;
            this.imgLstExportXMLInut.Images.SetKeyName(0, "cog.png");
            this.imgLstExportXMLInut.Images.SetKeyName(1, "cog_error.png");
            // 
            // chartAcompanhamentoEmissao
            // 
            chartArea1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(64)))), ((int)(((byte)(64)))), ((int)(((byte)(64)))));
            chartArea1.Name = "ChartArea1";
            this.chartAcompanhamentoEmissao.ChartAreas.Add(chartArea1);
            legend1.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Left;
            legend1.ForeColor = System.Drawing.Color.White;
            legend1.Name = "Legend1";
            this.chartAcompanhamentoEmissao.Legends.Add(legend1);
            this.chartAcompanhamentoEmissao.Location = new System.Drawing.Point(3, 3);
            this.chartAcompanhamentoEmissao.Name = "chartAcompanhamentoEmissao";
            series1.ChartArea = "ChartArea1";
            series1.Legend = "Legend1";
            series1.Name = "Series1";
            this.chartAcompanhamentoEmissao.Series.Add(series1);
            this.chartAcompanhamentoEmissao.Size = new System.Drawing.Size(1080, 505);
            this.chartAcompanhamentoEmissao.TabIndex = 38;
            this.chartAcompanhamentoEmissao.Text = "chart1";
            // 
            // chtNFCeRejeicao
            // 
            this.chtNFCeRejeicao.Dock = System.Windows.Forms.DockStyle.Fill;
            legend2.Alignment = System.Drawing.StringAlignment.Center;
            legend2.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Bottom;
            legend2.MaximumAutoSize = 15F;
            legend2.Name = "Rejeicoes";
            this.chtNFCeRejeicao.Legends.Add(legend2);
            this.chtNFCeRejeicao.Location = new System.Drawing.Point(3, 3);
            this.chtNFCeRejeicao.Name = "chtNFCeRejeicao";
            series2.ChartArea = "ChartArea1";
            series2.Legend = "Rejeicoes";
            series2.Name = "Rejeicoes";
            this.chtNFCeRejeicao.Series.Add(series2);
            this.chtNFCeRejeicao.Size = new System.Drawing.Size(538, 214);
            this.chtNFCeRejeicao.TabIndex = 39;
            this.chtNFCeRejeicao.Text = "chtNFCeRejeicao";
            // 
            // chtEmissao
            // 
            chartArea2.Name = "ChartArea1";
            this.chtEmissao.ChartAreas.Add(chartArea2);
            this.chtEmissao.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chtEmissao.Location = new System.Drawing.Point(3, 223);
            this.chtEmissao.Name = "chtEmissao";
            this.chtEmissao.Size = new System.Drawing.Size(538, 219);
            this.chtEmissao.TabIndex = 40;
            this.chtEmissao.Text = "chart1";
            // 
            // chtVendas
            // 
            this.chtVendas.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chtVendas.Location = new System.Drawing.Point(547, 223);
            this.chtVendas.Name = "chtVendas";
            this.chtVendas.Size = new System.Drawing.Size(538, 219);
            this.chtVendas.TabIndex = 41;
            this.chtVendas.Text = "chart1";
            // 
            // chartVolume
            // 
            this.chartVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chartVolume.Location = new System.Drawing.Point(547, 3);
            this.chartVolume.Name = "chartVolume";
            this.chartVolume.Size = new System.Drawing.Size(538, 214);
            this.chartVolume.TabIndex = 42;
            this.chartVolume.Text = "chart1";
            // 
            // sfdDanfe
            // 
            this.sfdDanfe.Filter = "Arquivos PDF | *.pdf";
            // 
            // imgLstCorStatus
            // 
            this.imgLstCorStatus.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imgLstCorStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgLstCorStatus.ImageStream")));
            this.imgLstCorStatus.TransparentColor = System.Drawing.Color.Transparent;
            this.imgLstCorStatus.Images.SetKeyName(0, "NotImplemented_16x16.png");
            this.imgLstCorStatus.Images.SetKeyName(1, "16x16.png");
            this.imgLstCorStatus.Images.SetKeyName(2, "Assets_16x16.png");
            this.imgLstCorStatus.Images.SetKeyName(3, "AddNote_16x16.png");
            this.imgLstCorStatus.Images.SetKeyName(4, "NotImplemented_16x161.png");
            // 
            // cmsSvcExtras
            // 
            this.cmsSvcExtras.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.cmsSvcExtras.Name = "cmsSvcExtras";
            this.cmsSvcExtras.Size = new System.Drawing.Size(61, 4);
            this.cmsSvcExtras.ItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.cmsSvcExtras_ItemClicked);
            // 
            // llstStatusArq
            // 
            this.llstStatusArq.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llstStatusArq.ImageStream")));
            this.llstStatusArq.TransparentColor = System.Drawing.Color.Transparent;
            this.llstStatusArq.Images.SetKeyName(0, "ok.png");
            this.llstStatusArq.Images.SetKeyName(1, "error.png");
            this.llstStatusArq.Images.SetKeyName(2, "pending.png");
            this.llstStatusArq.Images.SetKeyName(3, "refresh.png");
            // 
            // lblTotalReg
            // 
            this.lblTotalReg.AutoSize = true;
            this.lblTotalReg.Location = new System.Drawing.Point(808, 586);
            this.lblTotalReg.Name = "lblTotalReg";
            this.lblTotalReg.Size = new System.Drawing.Size(0, 15);
            this.lblTotalReg.TabIndex = 69;
            // 
            // pctRecarregarMonitor
            // 
            this.pctRecarregarMonitor.Image = global::CydeRo.Properties.Resources.refresh;
            this.pctRecarregarMonitor.Location = new System.Drawing.Point(698, 583);
            this.pctRecarregarMonitor.Name = "pctRecarregarMonitor";
            this.pctRecarregarMonitor.Size = new System.Drawing.Size(20, 20);
            this.pctRecarregarMonitor.TabIndex = 84;
            this.pctRecarregarMonitor.TabStop = false;
            this.pctRecarregarMonitor.Visible = false;
            this.pctRecarregarMonitor.Click += new System.EventHandler(this.pctRecarregarMonitor_Click);
            // 
            // imgListCorMonitor
            // 
            this.imgListCorMonitor.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgListCorMonitor.ImageStream")));
            this.imgListCorMonitor.TransparentColor = System.Drawing.Color.Transparent;
            this.imgListCorMonitor.Images.SetKeyName(0, "mti-server-ok.png");
            this.imgListCorMonitor.Images.SetKeyName(1, "mti-server-err-64.png");
            // 
            // dgCodigoStatusSefaz
            // 
            this.dgCodigoStatusSefaz.AllowUserToAddRows = false;
            this.dgCodigoStatusSefaz.AllowUserToDeleteRows = false;
            this.dgCodigoStatusSefaz.AllowUserToOrderColumns = true;
            this.dgCodigoStatusSefaz.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgCodigoStatusSefaz.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.dgCodigoStatusSefaz.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgCodigoStatusSefaz.Location = new System.Drawing.Point(0, 0);
            this.dgCodigoStatusSefaz.MultiSelect = false;
            this.dgCodigoStatusSefaz.Name = "dgCodigoStatusSefaz";
            this.dgCodigoStatusSefaz.ReadOnly = true;
            this.dgCodigoStatusSefaz.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToDisplayedHeaders;
            this.dgCodigoStatusSefaz.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgCodigoStatusSefaz.Size = new System.Drawing.Size(150, 150);
            this.dgCodigoStatusSefaz.TabIndex = 70;
            // 
            // llblAlteraStatusProcessando
            // 
            this.llblAlteraStatusProcessando.ActiveLinkColor = System.Drawing.Color.Yellow;
            this.llblAlteraStatusProcessando.AutoSize = true;
            this.llblAlteraStatusProcessando.BackColor = System.Drawing.Color.Transparent;
            this.llblAlteraStatusProcessando.ForeColor = System.Drawing.Color.White;
            this.llblAlteraStatusProcessando.Location = new System.Drawing.Point(268, 585);
            this.llblAlteraStatusProcessando.Margin = new System.Windows.Forms.Padding(0);
            this.llblAlteraStatusProcessando.Name = "llblAlteraStatusProcessando";
            this.llblAlteraStatusProcessando.Size = new System.Drawing.Size(140, 15);
            this.llblAlteraStatusProcessando.TabIndex = 76;
            this.llblAlteraStatusProcessando.TabStop = true;
            this.llblAlteraStatusProcessando.Text = "PROCESSAMENTO ATIVO";
            this.llblAlteraStatusProcessando.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.llblAlteraStatusProcessando.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llblAlteraStatusProcessando_LinkClicked);
            // 
            // lblCorProcessando
            // 
            this.lblCorProcessando.Location = new System.Drawing.Point(249, 567);
            this.lblCorProcessando.Name = "lblCorProcessando";
            this.lblCorProcessando.Size = new System.Drawing.Size(13, 12);
            this.lblCorProcessando.TabIndex = 77;
            this.lblCorProcessando.Text = "label7";
            this.lblCorProcessando.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblCorProcessando.Visible = false;
            this.lblCorProcessando.Click += new System.EventHandler(this.lblCorProcessando_Click);
            // 
            // monthCalendarFeriados
            // 
            this.monthCalendarFeriados.AnnuallyBoldedDates = new System.DateTime[0];
            this.monthCalendarFeriados.BoldedDates = new System.DateTime[0];
            this.monthCalendarFeriados.FirstDayOfWeek = System.Windows.Forms.Day.Sunday;
            this.monthCalendarFeriados.Location = new System.Drawing.Point(1116, -90);
            this.monthCalendarFeriados.MaxSelectionCount = 100;
            this.monthCalendarFeriados.MinDate = new System.DateTime(2018, 1, 1, 0, 0, 0, 0);
            this.monthCalendarFeriados.MonthlyBoldedDates = new System.DateTime[0];
            this.monthCalendarFeriados.Name = "monthCalendarFeriados";
            this.monthCalendarFeriados.SelectionEnd = new System.DateTime(2018, 11, 14, 0, 0, 0, 0);
            this.monthCalendarFeriados.SelectionStart = new System.DateTime(2018, 11, 14, 0, 0, 0, 0);
            this.monthCalendarFeriados.ShowToday = false;
            this.monthCalendarFeriados.ShowTodayCircle = false;
            this.monthCalendarFeriados.ShowWeekNumbers = true;
            this.monthCalendarFeriados.TabIndex = 78;
            this.monthCalendarFeriados.TabStop = false;
            // 
            // iamgensTreeview
            // 
            this.iamgensTreeview.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("iamgensTreeview.ImageStream")));
            this.iamgensTreeview.TransparentColor = System.Drawing.Color.Transparent;
            this.iamgensTreeview.Images.SetKeyName(0, "Client_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(1, "Depts16x16.png");
            this.iamgensTreeview.Images.SetKeyName(2, "add_server.png");
            this.iamgensTreeview.Images.SetKeyName(3, "Fontpreview_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(4, "Export_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(5, "Admin16x16.png");
            this.iamgensTreeview.Images.SetKeyName(6, "delete_server.png");
            this.iamgensTreeview.Images.SetKeyName(7, "lightning.png");
            this.iamgensTreeview.Images.SetKeyName(8, "add.png");
            this.iamgensTreeview.Images.SetKeyName(9, "tools.png");
            this.iamgensTreeview.Images.SetKeyName(10, "Client_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(11, "next_16.png");
            this.iamgensTreeview.Images.SetKeyName(12, "cart_16.png");
            this.iamgensTreeview.Images.SetKeyName(13, "binocular.png");
            this.iamgensTreeview.Images.SetKeyName(14, "box_in.png");
            this.iamgensTreeview.Images.SetKeyName(15, "arrow_undo.png");
            this.iamgensTreeview.Images.SetKeyName(16, "Export_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(17, "money_dollar16x16.png");
            this.iamgensTreeview.Images.SetKeyName(18, "settings.png");
            this.iamgensTreeview.Images.SetKeyName(19, "cog_error.png");
            this.iamgensTreeview.Images.SetKeyName(20, "folder_cog.png");
            this.iamgensTreeview.Images.SetKeyName(21, "cog.png");
            this.iamgensTreeview.Images.SetKeyName(22, "export.png");
            this.iamgensTreeview.Images.SetKeyName(23, "contrato16x16.png");
            this.iamgensTreeview.Images.SetKeyName(24, "SalesReport_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(25, "CheckList16x16.png");
            this.iamgensTreeview.Images.SetKeyName(26, "trash_24.png");
            this.iamgensTreeview.Images.SetKeyName(27, "report_user.png");
            this.iamgensTreeview.Images.SetKeyName(28, "vcard.png");
            this.iamgensTreeview.Images.SetKeyName(29, "report_magnify.png");
            this.iamgensTreeview.Images.SetKeyName(30, "mti-computer-network-16.png");
            this.iamgensTreeview.Images.SetKeyName(31, "server_error_24.png");
            this.iamgensTreeview.Images.SetKeyName(32, "server_info.png");
            this.iamgensTreeview.Images.SetKeyName(33, "server_error.png");
            this.iamgensTreeview.Images.SetKeyName(34, "server_cog.png");
            this.iamgensTreeview.Images.SetKeyName(35, "server_cog32.png");
            this.iamgensTreeview.Images.SetKeyName(36, "Document_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(37, "page_refresh.png");
            this.iamgensTreeview.Images.SetKeyName(38, "xmlfile_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(39, "computer_explorer.png");
            this.iamgensTreeview.Images.SetKeyName(40, "basecomputer_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(41, "configuration-icons.png");
            this.iamgensTreeview.Images.SetKeyName(42, "config.png");
            this.iamgensTreeview.Images.SetKeyName(43, "Assets_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(44, "BingMaps_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(45, "DataCategory_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(46, "icon-44.png");
            this.iamgensTreeview.Images.SetKeyName(47, "icon-readme.png");
            this.iamgensTreeview.Images.SetKeyName(48, "icon-Import.png");
            this.iamgensTreeview.Images.SetKeyName(49, "process-cgf-16.png");
            this.iamgensTreeview.Images.SetKeyName(50, "icon-config.png");
            this.iamgensTreeview.Images.SetKeyName(51, "Importar_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(52, "import_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(53, "Reset_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(54, "icon-delete.png");
            this.iamgensTreeview.Images.SetKeyName(55, "config_16x161.png");
            this.iamgensTreeview.Images.SetKeyName(56, "Export_16x16.png");
            this.iamgensTreeview.Images.SetKeyName(57, "progress.png");
            this.iamgensTreeview.Images.SetKeyName(58, "sefaz.ico");
            // 
            // imagensTabs
            // 
            this.imagensTabs.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imagensTabs.ImageStream")));
            this.imagensTabs.TransparentColor = System.Drawing.Color.Transparent;
            this.imagensTabs.Images.SetKeyName(0, "BIIcon.ico");
            this.imagensTabs.Images.SetKeyName(1, "itemsfaq_16x16.png");
            this.imagensTabs.Images.SetKeyName(2, "FreeResponse_16x16.png");
            this.imagensTabs.Images.SetKeyName(3, "ContentTools_16x16.png");
            // 
            // digitalDataGridView1
            // 
            this.digitalDataGridView1.Location = new System.Drawing.Point(453, 53);
            this.digitalDataGridView1.Name = "digitalDataGridView1";
            this.digitalDataGridView1.Size = new System.Drawing.Size(150, 150);
            this.digitalDataGridView1.TabIndex = 73;
            this.digitalDataGridView1.Visible = false;
            // 
            // lst
            // 
            this.lst.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("lst.ImageStream")));
            this.lst.TransparentColor = System.Drawing.Color.Transparent;
            this.lst.Images.SetKeyName(0, "0.bmp");
            this.lst.Images.SetKeyName(1, "1.bmp");
            this.lst.Images.SetKeyName(2, "2.bmp");
            this.lst.Images.SetKeyName(3, "3.bmp");
            this.lst.Images.SetKeyName(4, "4.bmp");
            this.lst.Images.SetKeyName(5, "5.bmp");
            this.lst.Images.SetKeyName(6, "6.bmp");
            this.lst.Images.SetKeyName(7, "7.bmp");
            this.lst.Images.SetKeyName(8, "8.bmp");
            // 
            // llstTipos
            // 
            this.llstTipos.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.llstTipos.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llstTipos.ImageStream")));
            this.llstTipos.TransparentColor = System.Drawing.Color.Transparent;
            this.llstTipos.Images.SetKeyName(0, "notas.png");
            this.llstTipos.Images.SetKeyName(1, "inut.png");
            this.llstTipos.Images.SetKeyName(2, "Notepad-edit-64.png");
            // 
            // ssStatusMonitor
            // 
            this.ssStatusMonitor.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.ssStatusMonitor.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsTotalRegistrosMonitor,
            this.toolStripStatusLabel2,
            this.tsRefreshMonitor});
            this.ssStatusMonitor.Location = new System.Drawing.Point(131, 613);
            this.ssStatusMonitor.Name = "ssStatusMonitor";
            this.ssStatusMonitor.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional;
            this.ssStatusMonitor.Size = new System.Drawing.Size(1134, 22);
            this.ssStatusMonitor.SizingGrip = false;
            this.ssStatusMonitor.TabIndex = 80;
            this.ssStatusMonitor.Text = "statusStrip1";
            // 
            // tsTotalRegistrosMonitor
            // 
            this.tsTotalRegistrosMonitor.ForeColor = System.Drawing.SystemColors.Control;
            this.tsTotalRegistrosMonitor.Name = "tsTotalRegistrosMonitor";
            this.tsTotalRegistrosMonitor.Size = new System.Drawing.Size(0, 17);
            // 
            // toolStripStatusLabel2
            // 
            this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
            this.toolStripStatusLabel2.Size = new System.Drawing.Size(1043, 17);
            this.toolStripStatusLabel2.Spring = true;
            // 
            // tsRefreshMonitor
            // 
            this.tsRefreshMonitor.Name = "tsRefreshMonitor";
            this.tsRefreshMonitor.Size = new System.Drawing.Size(76, 17);
            this.tsRefreshMonitor.Text = "Refreshing...";
            this.tsRefreshMonitor.Visible = false;
            // 
            // llstQtdRegistros
            // 
            this.llstQtdRegistros.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.llstQtdRegistros.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llstQtdRegistros.ImageStream")));
            this.llstQtdRegistros.TransparentColor = System.Drawing.Color.Transparent;
            this.llstQtdRegistros.Images.SetKeyName(0, "WPF_16x16.png");
            this.llstQtdRegistros.Images.SetKeyName(1, "VS2010_16x16.png");
            this.llstQtdRegistros.Images.SetKeyName(2, "DataProcessingUpdate_16x16.png");
            this.llstQtdRegistros.Images.SetKeyName(3, "NotImplemented_16x16.png");
            this.llstQtdRegistros.Images.SetKeyName(4, "XML_16x16.png");
            this.llstQtdRegistros.Images.SetKeyName(5, "bullet_delete.png");
            this.llstQtdRegistros.Images.SetKeyName(6, "errorlog.png");
            // 
            // llstProcessamentoTipo
            // 
            this.llstProcessamentoTipo.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.llstProcessamentoTipo.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llstProcessamentoTipo.ImageStream")));
            this.llstProcessamentoTipo.TransparentColor = System.Drawing.Color.Transparent;
            this.llstProcessamentoTipo.Images.SetKeyName(0, "server_error.png");
            this.llstProcessamentoTipo.Images.SetKeyName(1, "XML_16x16.png");
            this.llstProcessamentoTipo.Images.SetKeyName(2, "Chart_16x16.png");
            this.llstProcessamentoTipo.Images.SetKeyName(3, "arrow_cycle.png");
            this.llstProcessamentoTipo.Images.SetKeyName(4, "folder_cog.png");
            this.llstProcessamentoTipo.Images.SetKeyName(5, "switch_client_24.png");
            this.llstProcessamentoTipo.Images.SetKeyName(6, "assigntask_16x16.png");
            // 
            // cmstvProcessamentos
            // 
            this.cmstvProcessamentos.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.cmstvProcessamentos.Name = "cmstvProcessamentos";
            this.cmstvProcessamentos.Size = new System.Drawing.Size(61, 4);
            // 
            // llsIconesListaArquivos
            // 
            this.llsIconesListaArquivos.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llsIconesListaArquivos.ImageStream")));
            this.llsIconesListaArquivos.TransparentColor = System.Drawing.Color.Transparent;
            this.llsIconesListaArquivos.Images.SetKeyName(0, "folder-account.png");
            this.llsIconesListaArquivos.Images.SetKeyName(1, "servertransport_24.png");
            this.llsIconesListaArquivos.Images.SetKeyName(2, "blocked_task-16.png");
            // 
            // ssUltimaSinc
            // 
            this.ssUltimaSinc.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(30)))), ((int)(((byte)(30)))), ((int)(((byte)(30)))));
            this.ssUltimaSinc.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible;
            this.ssUltimaSinc.ImageScalingSize = new System.Drawing.Size(24, 24);
            this.ssUltimaSinc.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabel3,
            this.tslabelUltSinc});
            this.ssUltimaSinc.Location = new System.Drawing.Point(0, 622);
            this.ssUltimaSinc.Name = "ssUltimaSinc";
            this.ssUltimaSinc.Size = new System.Drawing.Size(1264, 27);
            this.ssUltimaSinc.SizingGrip = false;
            this.ssUltimaSinc.TabIndex = 90;
            this.ssUltimaSinc.Text = "statusStrip2";
            this.ssUltimaSinc.MouseEnter += new System.EventHandler(this.FrmPainel_MouseEnter);
            this.ssUltimaSinc.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmPainel_MouseMove);
            // 
            // toolStripStatusLabel3
            // 
            this.toolStripStatusLabel3.ForeColor = System.Drawing.Color.White;
            this.toolStripStatusLabel3.Image = ((System.Drawing.Image)(resources.GetObject("toolStripStatusLabel3.Image")));
            this.toolStripStatusLabel3.Name = "toolStripStatusLabel3";
            this.toolStripStatusLabel3.Size = new System.Drawing.Size(81, 22);
            this.toolStripStatusLabel3.Text = "Sinc. Dados";
            this.toolStripStatusLabel3.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage;
            // 
            // tslabelUltSinc
            // 
            this.tslabelUltSinc.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.tslabelUltSinc.Name = "tslabelUltSinc";
            this.tslabelUltSinc.Size = new System.Drawing.Size(110, 22);
            this.tslabelUltSinc.Text = "Última Sincronização:";
            // 
            // imglist16
            // 
            this.imglist16.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imglist16.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imglist16.ImageStream")));
            this.imglist16.TransparentColor = System.Drawing.Color.Transparent;
            this.imglist16.Images.SetKeyName(0, "icon_ning.png");
            this.imglist16.Images.SetKeyName(1, "NotePad_16x16.png");
            this.imglist16.Images.SetKeyName(2, "process-cgf-16.png");
            this.imglist16.Images.SetKeyName(3, "DeleteTag_16x16.png");
            this.imglist16.Images.SetKeyName(4, "ok.png");
            this.imglist16.Images.SetKeyName(5, "error.png");
            this.imglist16.Images.SetKeyName(6, "refresh.png");
            this.imglist16.Images.SetKeyName(7, "ProcessingOptions_16x16.png");
            this.imglist16.Images.SetKeyName(8, "export_16x16.png");
            this.imglist16.Images.SetKeyName(9, "delete.png");
            this.imglist16.Images.SetKeyName(10, "Notepad-edit.png");
            // 
            // llstLacunas
            // 
            this.llstLacunas.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.llstLacunas.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("llstLacunas.ImageStream")));
            this.llstLacunas.TransparentColor = System.Drawing.Color.Transparent;
            this.llstLacunas.Images.SetKeyName(0, "confirm_24.png");
            this.llstLacunas.Images.SetKeyName(1, "error.png");
            this.llstLacunas.Images.SetKeyName(2, "Assets_16x16.png");
            this.llstLacunas.Images.SetKeyName(3, "edit.png");
            // 
            // imgList
            // 
            this.imgList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imgList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgList.ImageStream")));
            this.imgList.TransparentColor = System.Drawing.Color.Transparent;
            this.imgList.Images.SetKeyName(0, "about-window.gif");
            this.imgList.Images.SetKeyName(1, "cog.png");
            this.imgList.Images.SetKeyName(2, "Animation_16x16.gif");
            this.imgList.Images.SetKeyName(3, "Notice_16x16.png");
            this.imgList.Images.SetKeyName(4, "SetupComplete_16x16.png");
            // 
            // FrmPainel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.WhiteSmoke;
            this.ClientSize = new System.Drawing.Size(1264, 649);
            this.ContextMenuStrip = this.cmsSvcExtras;
            this.Controls.Add(this.lblTotalReg);
            this.Controls.Add(this.ssUltimaSinc);
            this.Controls.Add(this.ssStatusMonitor);
            this.Controls.Add(this.lblCorProcessando);
            this.Controls.Add(this.llblAlteraStatusProcessando);
            this.Controls.Add(this.pctRecarregarMonitor);
            this.DoubleBuffered = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(1200, 450);
            this.Name = "FrmPainel";
            this.Text = "Painel Monitor WS";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmPainel_FormClosing);
            this.Load += new System.EventHandler(this.FrmPainel_Load);
            this.Shown += new System.EventHandler(this.FrmPainel_Shown);
            this.SizeChanged += new System.EventHandler(this.FrmPainel_SizeChanged);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmPainel_FormClosed);
            this.MouseClick += new System.Windows.Forms.MouseEventHandler(this.FrmPainel_MouseClick);
            this.MouseEnter += new System.EventHandler(this.FrmPainel_MouseEnter);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmPainel_MouseMove);
            ((System.ComponentModel.ISupportInitialize)(this.chartAcompanhamentoEmissao)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtNFCeRejeicao)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtEmissao)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.chtVendas)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.chartVolume)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctRecarregarMonitor)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgCodigoStatusSefaz)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.digitalDataGridView1)).EndInit();
            this.ssStatusMonitor.ResumeLayout(false);
            this.ssStatusMonitor.PerformLayout();
            this.ssUltimaSinc.ResumeLayout(false);
            this.ssUltimaSinc.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        private System.Windows.Forms.SaveFileDialog dlgSave;
        private System.Windows.Forms.SaveFileDialog ficJson;
        private System.Windows.Forms.Timer timer;
        private System.Windows.Forms.OpenFileDialog ofdArquivos;
        private System.Windows.Forms.ImageList imgLstExportXMLInut;
        private System.Windows.Forms.DataVisualization.Charting.Chart chartAcompanhamentoEmissao;
        private System.Windows.Forms.DataVisualization.Charting.Chart chtNFCeRejeicao;
        private System.Windows.Forms.DataVisualization.Charting.Chart chtEmissao;
        private System.Windows.Forms.DataVisualization.Charting.Chart chtVendas;
        private System.Windows.Forms.DataVisualization.Charting.Chart chartVolume;
        private System.Windows.Forms.SaveFileDialog sfdDanfe;
        private System.Windows.Forms.ImageList imgLstCorStatus;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.ContextMenuStrip cmsSvcExtras;
        private System.Windows.Forms.ImageList llstStatusArq;
        private System.Windows.Forms.Label lblTotalReg;
        private System.Windows.Forms.PictureBox pctRecarregarMonitor;
        private System.Windows.Forms.ImageList imgListCorMonitor;
        private System.Windows.Forms.DataGridView dgCodigoStatusSefaz;
        private System.Windows.Forms.LinkLabel llblAlteraStatusProcessando;
        private System.Windows.Forms.Label lblCorProcessando;
        private System.Windows.Forms.MonthCalendar monthCalendarFeriados;
        private System.Windows.Forms.ImageList iamgensTreeview;
        private System.Windows.Forms.ImageList imagensTabs;
        private DigitalDataGridView digitalDataGridView1;
        private System.Windows.Forms.ImageList lst;
        private System.Windows.Forms.ImageList llstTipos;
        private System.Windows.Forms.StatusStrip ssStatusMonitor;
        private System.Windows.Forms.ToolStripStatusLabel tsTotalRegistrosMonitor;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel2;
        private System.Windows.Forms.ToolStripStatusLabel tsRefreshMonitor;
        private System.Windows.Forms.ImageList llstQtdRegistros;
        private System.Windows.Forms.ImageList llstProcessamentoTipo;
        private System.Windows.Forms.ContextMenuStrip cmstvProcessamentos;
        private System.Windows.Forms.ImageList llsIconesListaArquivos;
        private System.Windows.Forms.StatusStrip ssUltimaSinc;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel3;
        private System.Windows.Forms.ToolStripStatusLabel tslabelUltSinc;
        private System.Windows.Forms.ImageList imglist16;
        private System.Windows.Forms.ImageList llstLacunas;
        private System.Windows.Forms.ImageList imgList;
    }
}
