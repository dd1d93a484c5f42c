/*
 * Configures and wires the controls of several FrmPainel tab pages: XML export filters with a
 * paged results grid, a list of active cash registers with status icons, the analytical charts,
 * the integrations monitor, and the start of the utilities tab. One method does all of this. It
 * creates only local cell styles and chart parts, then sets properties on control fields, nests
 * controls through Controls.Add, and subscribes event handlers. The image list is the only thing
 * read from the form's resources. Every control field it touches must already exist when it runs,
 * because it dereferences them without constructing them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;



namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Works in one pass and never branches: it builds local helper objects first, then
        /// configures each control and attaches it to its parent. It subscribes handlers with +=,
        /// so calling it a second time would attach every handler again, and one click or key press
        /// would then run its handler twice. A null control field makes the first access to it
        /// throw NullReferenceException.
        /// </summary>
        void InitializeExportChartAndIntegrationTabs()
        {
            // ComponentResourceManager bound to typeof(FrmPainel) looks up resources by name among
            // those embedded for this form. Here it is used only to load the image list stream for
            // the cash-register list further down.
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmPainel));
            // Seventeen separate style objects are created, and each is assigned to exactly one
            // slot below. Styles 1 to 14 go to dtgExportacaoXML: 1 for alternating rows, 2 for
            // column headers, 3 for row headers, and 4 to 14 for the aligned data columns. Styles
            // 15 to 17 go to dtgIntegracao.
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle4 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle5 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle6 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle7 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle8 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle9 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle10 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle11 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle12 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle13 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle14 = new DataGridViewCellStyle();
            // Five matching sets of chart area, legend, series and title follow, one set per
            // chart, numbered in the order the charts are configured: 1 grafWSStatus, 2
            // grafWSTipos, 3 grafWSRejeicao, 4 grafWSFaixaHora, 5 grafVendasFilial.
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea1 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend1 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series1 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Title title1 = new System.Windows.Forms.DataVisualization.Charting.Title();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea2 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend2 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series2 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Title title2 = new System.Windows.Forms.DataVisualization.Charting.Title();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea3 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend3 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series3 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Title title3 = new System.Windows.Forms.DataVisualization.Charting.Title();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea4 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend4 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series4 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Title title4 = new System.Windows.Forms.DataVisualization.Charting.Title();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea5 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend5 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series5 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.Title title5 = new System.Windows.Forms.DataVisualization.Charting.Title();
            // These three styles belong only to dtgIntegracao: 15 for alternating rows, 16 for
            // column headers and 17 for the grid's default cells.
            DataGridViewCellStyle dataGridViewCellStyle15 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle16 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle17 = new DataGridViewCellStyle();

            // === Controles Filtros Extras Exportação XML ===

            gbFiltrosExtrasExp.Controls.Add(txtNumFinExp);
            // Controls.Add order sets z-order, with the first control added in front, and has
            // nothing to do with where the controls appear. The labels pair with the boxes by
            // position: label85 "Série:" at x=6 sits above txtSerieExp at x=9, label84 at x=93
            // above txtNumIniExp at x=96, and label83 at x=174 above txtNumFinExp at x=173.
            gbFiltrosExtrasExp.Controls.Add(label85);
            gbFiltrosExtrasExp.Controls.Add(txtNumIniExp);
            gbFiltrosExtrasExp.Controls.Add(label84);
            gbFiltrosExtrasExp.Controls.Add(txtSerieExp);
            gbFiltrosExtrasExp.Controls.Add(label83);
            // A disabled group box disables all six children with it. Series and number range
            // cannot be typed until code sets Enabled to true on the group, whatever the
            // children's own Enabled values are.
            gbFiltrosExtrasExp.Enabled = false;
            // Coordinates are in the client area of whatever container holds the group. The group
            // spans x 6 to 272 and y 66 to 125, which leaves room to its right for btnExportarXML2
            // at x=300.
            gbFiltrosExtrasExp.Location = new Point(6, 66);
            gbFiltrosExtrasExp.Name = "gbFiltrosExtrasExp";
            gbFiltrosExtrasExp.Size = new Size(266, 59);
            // Tab order runs within the group. The boxes carry 62, 63 and 64, so Tab moves left to
            // right from series to start number to end number. Labels never take focus, so their
            // indices 59 to 61 do not matter.
            gbFiltrosExtrasExp.TabIndex = 65;
            gbFiltrosExtrasExp.TabStop = false;

            txtNumFinExp.Location = new Point(173, 31);
            txtNumFinExp.Name = "txtNumFinExp";
            txtNumFinExp.Size = new Size(80, 20);
            txtNumFinExp.TabIndex = 64;
            // KeyPress is raised for character keys before the character enters the box, so a
            // handler that sets e.Handled to true drops that key. The method-group form used here
            // is equivalent to the explicit new KeyPressEventHandler form.
            txtNumFinExp.KeyPress += txtNumFinExp_KeyPress;

            label85.AutoSize = true;
            label85.Location = new Point(6, 15);
            label85.Name = "label85";
            label85.Size = new Size(34, 13);
            label85.TabIndex = 59;
            label85.Text = "Série:";

            txtNumIniExp.Location = new Point(96, 31);
            txtNumIniExp.Name = "txtNumIniExp";
            txtNumIniExp.Size = new Size(71, 20);
            txtNumIniExp.TabIndex = 63;
            // txtNumIniExp and txtSerieExp each get their own KeyPress subscription. Changing what
            // one box accepts does not affect the others.
            txtNumIniExp.KeyPress += txtNumIniExp_KeyPress;

            label84.AutoSize = true;
            label84.Location = new Point(93, 15);
            label84.Name = "label84";
            label84.Size = new Size(77, 13);
            label84.TabIndex = 60;
            label84.Text = "Número Inicial:";

            txtSerieExp.Location = new Point(9, 31);
            txtSerieExp.Name = "txtSerieExp";
            txtSerieExp.Size = new Size(63, 20);
            txtSerieExp.TabIndex = 62;
            txtSerieExp.KeyPress += txtSerieExp_KeyPress;

            label83.AutoSize = true;
            label83.Location = new Point(174, 15);
            label83.Name = "label83";
            label83.Size = new Size(72, 13);
            label83.TabIndex = 61;
            label83.Text = "Número Final:";
            // Short format shows only the date, but Value still carries a time of day. A picker
            // given a value at 14:30 keeps 14:30 in Value. Code that uses Value as the end of a
            // range gets that time unless it takes Value.Date.
            dtFinalExp.Format = DateTimePickerFormat.Short;
            dtFinalExp.Location = new Point(106, 31);
            dtFinalExp.Name = "dtFinalExp";
            dtFinalExp.Size = new Size(95, 20);
            dtFinalExp.TabIndex = 47;
            // At (300,93) and 26 px tall, the button spans y 93 to 119. That is inside the
            // vertical band of the extra-filter group and just to its right.
            btnExportarXML2.Location = new Point(300, 93);
            btnExportarXML2.Name = "btnExportarXML2";
            btnExportarXML2.Size = new Size(100, 26);
            btnExportarXML2.TabIndex = 46;
            btnExportarXML2.Text = "Exportar XML";
            btnExportarXML2.UseVisualStyleBackColor = true;
            // This button carries the Click subscription for the XML export action in this block
            // of filters.
            btnExportarXML2.Click += btnExportarXML2_Click;
            // Anchoring all four sides keeps the panel's distance to each edge of its parent, so
            // the panel stretches with the form in both directions. It starts hidden, so the grid,
            // paging bar, counter and select-all box inside it stay invisible until code sets
            // Visible to true.
            panelExportXML.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // The five children share one row above the grid, in the y band 10 to 52. Their Add
            // order decides which one is drawn on top where rectangles meet.
            panelExportXML.Controls.Add(this.btnExecutarExp);
            panelExportXML.Controls.Add(this.chkTodosExp);
            panelExportXML.Controls.Add(this.dtgExportacaoXML);
            panelExportXML.Controls.Add(this.lblRegistrosExp);
            panelExportXML.Controls.Add(this.grbNavegacaoExp);
            panelExportXML.Location = new System.Drawing.Point(5, 148);
            panelExportXML.Name = "panelExportXML";
            panelExportXML.Size = new System.Drawing.Size(1137, 755);
            panelExportXML.TabIndex = 43;
            panelExportXML.Visible = false;
            // 
            // btnExecutarExp
            // 
            this.btnExecutarExp.Location = new System.Drawing.Point(264, 26);
            this.btnExecutarExp.Name = "btnExecutarExp";
            this.btnExecutarExp.Size = new System.Drawing.Size(100, 26);
            this.btnExecutarExp.TabIndex = 50;
            this.btnExecutarExp.Text = "Exportar XML";
            this.btnExecutarExp.UseVisualStyleBackColor = true;
            // 
            // chkTodosExp
            // 
            this.chkTodosExp.AutoSize = true;
            // The box starts disabled. CheckedChanged is raised on every change of Checked,
            // including changes made by code, so setting Checked programmatically also runs
            // chkTodosExp_CheckedChanged.
            this.chkTodosExp.Enabled = false;
            this.chkTodosExp.Location = new System.Drawing.Point(2, 35);
            this.chkTodosExp.Name = "chkTodosExp";
            this.chkTodosExp.Size = new System.Drawing.Size(105, 17);
            this.chkTodosExp.TabIndex = 49;
            this.chkTodosExp.Text = "Selecionar todos";
            this.chkTodosExp.UseVisualStyleBackColor = true;
            this.chkTodosExp.CheckedChanged += new System.EventHandler(this.chkTodosExp_CheckedChanged);
            // 
            // dtgExportacaoXML
            // 
            this.dtgExportacaoXML.AllowUserToAddRows = false;
            this.dtgExportacaoXML.AllowUserToDeleteRows = false;
            this.dtgExportacaoXML.AllowUserToResizeColumns = false;
            this.dtgExportacaoXML.AllowUserToResizeRows = false;
            // The alternating style applies to odd-indexed rows (1, 3, 5 and so on). Row 0 uses
            // the normal row style and row 1 gets the Gainsboro background, with CornflowerBlue
            // when selected.
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.CornflowerBlue;
            this.dtgExportacaoXML.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            // Anchored Top, Left and Right but not Bottom, the grid widens with the panel while
            // its height stays at 384 px, however tall the panel grows.
            this.dtgExportacaoXML.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.dtgExportacaoXML.CellBorderStyle = DataGridViewCellBorderStyle.Raised;
            // WrapMode True on the header style, together with the AutoSize header height set
            // below, makes a caption wider than its column wrap onto more lines, and the header
            // row grows to fit.
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = Color.SteelBlue;
            dataGridViewCellStyle2.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.True;
            this.dtgExportacaoXML.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dtgExportacaoXML.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            // AddRange fixes each column's Index, from ExpSelecao at 0 through ExpProtocoloAut at
            // 17. Code that reads cells by number depends on this order, while reading by column
            // Name does not. The last six (indices 12 to 17) are hidden, so 12 columns are
            // visible.
            this.dtgExportacaoXML.Columns.AddRange(new DataGridViewColumn[] {
            this.ExpSelecao,
            this.ExpData,
            this.ExpFilial,
            this.ExpSerie,
            this.ExpCaixa,
            this.ExpNRV,
            this.ExpStatus,
            this.ExpNFCeInicial,
            this.ExpNFCeFinal,
            this.ExpModelo,
            this.ExpProtocolo,
            this.ExpChave,
            this.ExpTipo,
            this.ExpTipoDados,
            this.ExpTipoArq,
            this.ExpCstat,
            this.ExpId,
            this.ExpProtocoloAut});
            // Placed at y=58, just below the top strip of button, checkbox, counter and paging
            // group that ends at y=52.
            this.dtgExportacaoXML.Location = new System.Drawing.Point(3, 58);
            this.dtgExportacaoXML.Name = "dtgExportacaoXML";
            dataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle3.BackColor = SystemColors.Control;
            dataGridViewCellStyle3.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = DataGridViewTriState.True;
            this.dtgExportacaoXML.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            // With row headers hidden, no selector column sits at the left edge, and ExpSelecao
            // becomes the first thing drawn in each row.
            this.dtgExportacaoXML.RowHeadersVisible = false;
            // The width of 978 px determines how much space is left for the fill column ExpChave,
            // which is worked out at that column.
            this.dtgExportacaoXML.Size = new System.Drawing.Size(978, 384);
            this.dtgExportacaoXML.TabIndex = 46;
            // 
            // ExpSelecao
            // 
            this.ExpSelecao.HeaderText = "Sel";
            this.ExpSelecao.Name = "ExpSelecao";
            this.ExpSelecao.Width = 30;
            // 
            // ExpData
            // 
            dataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpData.DefaultCellStyle = dataGridViewCellStyle4;
            this.ExpData.HeaderText = "Data";
            this.ExpData.Name = "ExpData";
            this.ExpData.ReadOnly = true;
            this.ExpData.Width = 80;
            // 
            // ExpFilial
            // 
            dataGridViewCellStyle5.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpFilial.DefaultCellStyle = dataGridViewCellStyle5;
            this.ExpFilial.HeaderText = "Filial";
            this.ExpFilial.Name = "ExpFilial";
            this.ExpFilial.ReadOnly = true;
            this.ExpFilial.Width = 35;
            // 
            // ExpSerie
            // 
            dataGridViewCellStyle6.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpSerie.DefaultCellStyle = dataGridViewCellStyle6;
            this.ExpSerie.HeaderText = "Série";
            this.ExpSerie.Name = "ExpSerie";
            this.ExpSerie.ReadOnly = true;
            this.ExpSerie.Width = 35;
            // 
            // ExpCaixa
            // 
            dataGridViewCellStyle7.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpCaixa.DefaultCellStyle = dataGridViewCellStyle7;
            this.ExpCaixa.HeaderText = "Caixa";
            this.ExpCaixa.Name = "ExpCaixa";
            this.ExpCaixa.ReadOnly = true;
            this.ExpCaixa.Width = 60;
            // 
            // ExpNRV
            // 
            dataGridViewCellStyle8.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpNRV.DefaultCellStyle = dataGridViewCellStyle8;
            this.ExpNRV.HeaderText = "RV";
            this.ExpNRV.Name = "ExpNRV";
            this.ExpNRV.ReadOnly = true;
            this.ExpNRV.Width = 60;
            // 
            // ExpStatus
            // 
            dataGridViewCellStyle9.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpStatus.DefaultCellStyle = dataGridViewCellStyle9;
            this.ExpStatus.HeaderText = "Status";
            this.ExpStatus.Name = "ExpStatus";
            // No Width is set, so Status keeps the DataGridViewColumn default width of 100 px.
            this.ExpStatus.ReadOnly = true;
            // 
            // ExpNFCeInicial
            // 
            dataGridViewCellStyle10.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpNFCeInicial.DefaultCellStyle = dataGridViewCellStyle10;
            this.ExpNFCeInicial.HeaderText = "NFCe Inicial";
            this.ExpNFCeInicial.Name = "ExpNFCeInicial";
            this.ExpNFCeInicial.ReadOnly = true;
            this.ExpNFCeInicial.Width = 90;
            // 
            // ExpNFCeFinal
            // 
            dataGridViewCellStyle11.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpNFCeFinal.DefaultCellStyle = dataGridViewCellStyle11;
            this.ExpNFCeFinal.HeaderText = "NFCe Final";
            this.ExpNFCeFinal.Name = "ExpNFCeFinal";
            this.ExpNFCeFinal.ReadOnly = true;
            this.ExpNFCeFinal.Width = 90;
            // 
            // ExpModelo
            // 
            this.ExpModelo.HeaderText = "Modelo";
            this.ExpModelo.Name = "ExpModelo";
            this.ExpModelo.Width = 45;
            // 
            // ExpProtocolo
            // 
            dataGridViewCellStyle12.Alignment = DataGridViewContentAlignment.MiddleLeft;
            this.ExpProtocolo.DefaultCellStyle = dataGridViewCellStyle12;
            this.ExpProtocolo.HeaderText = "Protocolo";
            this.ExpProtocolo.Name = "ExpProtocolo";
            this.ExpProtocolo.ReadOnly = true;
            this.ExpProtocolo.Resizable = DataGridViewTriState.True;
            // NotSortable means clicking the Protocolo header never reorders the rows by this
            // column.
            this.ExpProtocolo.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.ExpProtocolo.Width = 150;
            // 
            // ExpChave
            // 
            this.ExpChave.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            dataGridViewCellStyle13.Alignment = DataGridViewContentAlignment.MiddleLeft;
            this.ExpChave.DefaultCellStyle = dataGridViewCellStyle13;
            this.ExpChave.HeaderText = "Chave";
            this.ExpChave.Name = "ExpChave";
            this.ExpChave.ReadOnly = true;
            // 
            // ExpTipo
            // 
            dataGridViewCellStyle14.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ExpTipo.DefaultCellStyle = dataGridViewCellStyle14;
            this.ExpTipo.HeaderText = "Tipo";
            this.ExpTipo.Name = "ExpTipo";
            this.ExpTipo.ReadOnly = true;
            // Hidden columns still keep a value in every row. Tipo (index 12) stays readable and
            // writable by code, and its Width of 35 applies only if it is shown again.
            this.ExpTipo.Visible = false;
            this.ExpTipo.Width = 35;
            // 
            // ExpTipoDados
            // 
            this.ExpTipoDados.HeaderText = "ExpTipoDados";
            this.ExpTipoDados.Name = "ExpTipoDados";
            this.ExpTipoDados.ReadOnly = true;
            this.ExpTipoDados.Visible = false;
            // 
            // ExpTipoArq
            // 
            this.ExpTipoArq.HeaderText = "ExpTipoArq";
            this.ExpTipoArq.Name = "ExpTipoArq";
            this.ExpTipoArq.ReadOnly = true;
            this.ExpTipoArq.Visible = false;
            // 
            // ExpCstat
            // 
            this.ExpCstat.HeaderText = "ExpCstat";
            this.ExpCstat.Name = "ExpCstat";
            this.ExpCstat.ReadOnly = true;
            this.ExpCstat.Visible = false;
            // 
            // ExpId
            // 
            this.ExpId.HeaderText = "ExpId";
            this.ExpId.Name = "ExpId";
            this.ExpId.ReadOnly = true;
            this.ExpId.Visible = false;
            // 
            // ExpProtocoloAut
            // 
            this.ExpProtocoloAut.HeaderText = "ExpProtocoloAut";
            this.ExpProtocoloAut.Name = "ExpProtocoloAut";
            this.ExpProtocoloAut.ReadOnly = true;
            this.ExpProtocoloAut.Visible = false;
            // 
            // lblRegistrosExp
            // 
            this.lblRegistrosExp.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.lblRegistrosExp.Location = new System.Drawing.Point(112, 32);
            this.lblRegistrosExp.Name = "lblRegistrosExp";
            this.lblRegistrosExp.Size = new System.Drawing.Size(283, 20);
            this.lblRegistrosExp.TabIndex = 48;
            this.lblRegistrosExp.Text = "...";
            this.lblRegistrosExp.TextAlign = ContentAlignment.MiddleRight;
            // 
            // grbNavegacaoExp
            // 
            this.grbNavegacaoExp.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            // From left to right the controls sit as "<" at x=5, "<<" at 56, the page label from
            // 108 to 180, ">>" at 181 and ">" at 232 to 283, all inside the 289-px group. Tab
            // order follows TabIndex, not position: previous (2), next (3), first (4), last (5).
            this.grbNavegacaoExp.Controls.Add(this.lblPagesExp);
            this.grbNavegacaoExp.Controls.Add(this.btnUltimoExp);
            this.grbNavegacaoExp.Controls.Add(this.btnPrimeiroExp);
            this.grbNavegacaoExp.Controls.Add(this.btnAnteriorExp);
            this.grbNavegacaoExp.Controls.Add(this.btnProximoExp);
            this.grbNavegacaoExp.Enabled = false;
            this.grbNavegacaoExp.Location = new System.Drawing.Point(395, 10);
            this.grbNavegacaoExp.Name = "grbNavegacaoExp";
            this.grbNavegacaoExp.Size = new System.Drawing.Size(289, 42);
            this.grbNavegacaoExp.TabIndex = 47;
            this.grbNavegacaoExp.TabStop = false;
            // 
            // lblPagesExp
            // 
            this.lblPagesExp.BorderStyle = BorderStyle.FixedSingle;
            this.lblPagesExp.Location = new System.Drawing.Point(108, 11);
            this.lblPagesExp.Name = "lblPagesExp";
            this.lblPagesExp.Size = new System.Drawing.Size(72, 23);
            this.lblPagesExp.TabIndex = 6;
            // "0/0" is only the initial caption. The FixedSingle border and centered alignment
            // keep it framed between the first-page and last-page buttons.
            this.lblPagesExp.Text = "0/0";
            this.lblPagesExp.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // btnUltimoExp
            // 
            this.btnUltimoExp.Location = new System.Drawing.Point(181, 10);
            this.btnUltimoExp.Name = "btnUltimoExp";
            this.btnUltimoExp.Size = new System.Drawing.Size(51, 25);
            this.btnUltimoExp.TabIndex = 5;
            this.btnUltimoExp.Text = ">>";
            this.btnUltimoExp.UseVisualStyleBackColor = true;
            // Each of the four paging buttons gets exactly one Click subscription in this method:
            // last, first, previous and next.
            this.btnUltimoExp.Click += new System.EventHandler(this.btnUltimoExp_Click);
            // 
            // btnPrimeiroExp
            // 
            this.btnPrimeiroExp.Location = new System.Drawing.Point(56, 10);
            this.btnPrimeiroExp.Name = "btnPrimeiroExp";
            this.btnPrimeiroExp.Size = new System.Drawing.Size(51, 25);
            this.btnPrimeiroExp.TabIndex = 4;
            this.btnPrimeiroExp.Text = "<<";
            this.btnPrimeiroExp.UseVisualStyleBackColor = true;
            this.btnPrimeiroExp.Click += new System.EventHandler(this.btnPrimeiroExp_Click);
            // 
            // btnAnteriorExp
            // 
            this.btnAnteriorExp.Location = new System.Drawing.Point(5, 10);
            this.btnAnteriorExp.Name = "btnAnteriorExp";
            this.btnAnteriorExp.Size = new System.Drawing.Size(51, 25);
            this.btnAnteriorExp.TabIndex = 2;
            this.btnAnteriorExp.Text = "<";
            this.btnAnteriorExp.UseVisualStyleBackColor = true;
            this.btnAnteriorExp.Click += new System.EventHandler(this.btnAnteriorExp_Click);
            // 
            // btnProximoExp
            // 
            this.btnProximoExp.Location = new System.Drawing.Point(232, 10);
            this.btnProximoExp.Name = "btnProximoExp";
            this.btnProximoExp.Size = new System.Drawing.Size(51, 25);
            this.btnProximoExp.TabIndex = 3;
            this.btnProximoExp.Text = ">";
            this.btnProximoExp.UseVisualStyleBackColor = true;
            this.btnProximoExp.Click += new System.EventHandler(this.btnProximoExp_Click);
            // 
            // btnPesquisarExp
            // 
            this.btnPesquisarExp.Location = new System.Drawing.Point(590, 28);
            this.btnPesquisarExp.Name = "btnPesquisarExp";
            this.btnPesquisarExp.Size = new System.Drawing.Size(100, 26);
            this.btnPesquisarExp.TabIndex = 43;
            this.btnPesquisarExp.Text = "Pesquisar";
            this.btnPesquisarExp.UseVisualStyleBackColor = true;
            this.btnPesquisarExp.Visible = false;
            this.btnPesquisarExp.Click += new System.EventHandler(this.btnPesquisarExp_Click);
            // 
            // cboFilialExp
            // 
            this.cboFilialExp.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboFilialExp.FormattingEnabled = true;
            this.cboFilialExp.Items.AddRange(new object[] {
            ""});
            this.cboFilialExp.Location = new System.Drawing.Point(205, 30);
            this.cboFilialExp.Name = "cboFilialExp";
            this.cboFilialExp.Size = new System.Drawing.Size(59, 21);
            this.cboFilialExp.TabIndex = 42;
            // 
            // dtInicialExp
            // 
            this.dtInicialExp.Format = DateTimePickerFormat.Short;
            this.dtInicialExp.Location = new System.Drawing.Point(6, 31);
            this.dtInicialExp.Name = "dtInicialExp";
            this.dtInicialExp.Size = new System.Drawing.Size(95, 20);
            this.dtInicialExp.TabIndex = 40;
            // 
            // label71
            // 
            this.label71.AutoSize = true;
            this.label71.Location = new System.Drawing.Point(5, 15);
            this.label71.Name = "label71";
            this.label71.Size = new System.Drawing.Size(63, 13);
            this.label71.TabIndex = 42;
            this.label71.Text = "Data Início:";
            // 
            // label72
            // 
            this.label72.AutoSize = true;
            this.label72.Location = new System.Drawing.Point(202, 15);
            this.label72.Name = "label72";
            this.label72.Size = new System.Drawing.Size(30, 13);
            this.label72.TabIndex = 43;
            this.label72.Text = "Filial:";
            // 
            // label75
            // 
            this.label75.AutoSize = true;
            this.label75.Location = new System.Drawing.Point(107, 15);
            this.label75.Name = "label75";
            this.label75.Size = new System.Drawing.Size(52, 13);
            this.label75.TabIndex = 45;
            this.label75.Text = "Data Fim:";
            // 
            // tabCaixas
            // 
            this.tabCaixas.Controls.Add(this.label64);
            this.tabCaixas.Controls.Add(this.cboFilialCaixaAtivos);
            this.tabCaixas.Controls.Add(this.LstCaixas);
            this.tabCaixas.Location = new System.Drawing.Point(4, 22);
            this.tabCaixas.Name = "tabCaixas";
            this.tabCaixas.Size = new System.Drawing.Size(1166, 644);
            this.tabCaixas.TabIndex = 2;
            this.tabCaixas.Text = "Caixas Ativos";
            this.tabCaixas.UseVisualStyleBackColor = true;
            // 
            // label64
            // 
            this.label64.AutoSize = true;
            this.label64.Location = new System.Drawing.Point(15, 6);
            this.label64.Name = "label64";
            this.label64.Size = new System.Drawing.Size(30, 13);
            this.label64.TabIndex = 10;
            this.label64.Text = "Filial:";
            // 
            // cboFilialCaixaAtivos
            // 
            this.cboFilialCaixaAtivos.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboFilialCaixaAtivos.FormattingEnabled = true;
            // The branch combo starts with the single item "Todas" and no selection.
            // SelectedIndexChanged is also raised when code sets SelectedIndex, so selecting index
            // 0 at startup runs cboFilialCaixaAtivos_SelectedIndexChanged.
            this.cboFilialCaixaAtivos.Items.AddRange(new object[] {
            "Todas"});
            this.cboFilialCaixaAtivos.Location = new System.Drawing.Point(51, 3);
            this.cboFilialCaixaAtivos.Name = "cboFilialCaixaAtivos";
            this.cboFilialCaixaAtivos.Size = new System.Drawing.Size(78, 21);
            this.cboFilialCaixaAtivos.TabIndex = 9;
            this.cboFilialCaixaAtivos.SelectedIndexChanged += new System.EventHandler(this.cboFilialCaixaAtivos_SelectedIndexChanged);
            // 
            // LstCaixas
            // 
            this.LstCaixas.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // With HideSelection false, selected registers stay highlighted after focus moves
            // elsewhere, for example to the branch combo.
            this.LstCaixas.HideSelection = false;
            // The list keeps a reference to imgList itself, so images loaded into imgList further
            // down in this method still reach it. Large icons are used in the default LargeIcon
            // view, and items pick an image by ImageIndex or ImageKey.
            this.LstCaixas.LargeImageList = imgList;
            this.LstCaixas.Location = new System.Drawing.Point(3, 28);
            this.LstCaixas.Name = "LstCaixas";
            this.LstCaixas.Size = new System.Drawing.Size(1160, 610);
            this.LstCaixas.TabIndex = 8;
            this.LstCaixas.UseCompatibleStateImageBehavior = false;
            // A ListView raises SelectedIndexChanged for each change in selection, so moving from
            // one item to another can raise it twice: once for the deselect and once for the
            // select. Double-clicks go to a separate MouseDoubleClick handler.
            this.LstCaixas.SelectedIndexChanged += new System.EventHandler(this.LstCaixas_SelectedIndexChanged);
            this.LstCaixas.MouseDoubleClick += new MouseEventHandler(this.LstCaixas_MouseDoubleClick);
            // 
            // imgList
            // 
            this.imgList.ImageStream = ((ImageListStreamer)(resources.GetObject("imgList.ImageStream")));
            this.imgList.TransparentColor = Color.Transparent;
            this.imgList.Images.SetKeyName(0, "offline 2.png");
            this.imgList.Images.SetKeyName(1, "online.png");
            this.imgList.Images.SetKeyName(2, "clock-icon-512x512-gnp77sld.png");
            this.imgList.Images.SetKeyName(3, "uncheck-icon-17.png");
            this.imgList.Images.SetKeyName(4, "check-icone-1-scaled.png");
            // 
            // tbGraphs
            // 
            this.tbGraphs.AutoScroll = true;
            this.tbGraphs.Controls.Add(this.PanelAnalitico);
            this.tbGraphs.Controls.Add(this.groupBox11);
            this.tbGraphs.Location = new System.Drawing.Point(4, 22);
            this.tbGraphs.Name = "tbGraphs";
            this.tbGraphs.Padding = new Padding(3);
            this.tbGraphs.Size = new System.Drawing.Size(1166, 644);
            this.tbGraphs.TabIndex = 0;
            this.tbGraphs.Text = "Painel Analítico";
            this.tbGraphs.UseVisualStyleBackColor = true;
            // Click on the tab page fires only for clicks on the page's own surface, not for
            // clicks that land on its child controls.
            this.tbGraphs.Click += new System.EventHandler(this.tbGraphs_Click);
            // 
            // PanelAnalitico
            // 
            this.PanelAnalitico.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.PanelAnalitico.AutoScroll = true;
            this.PanelAnalitico.Controls.Add(this.tabPainelAnalitico);
            this.PanelAnalitico.Location = new System.Drawing.Point(6, 72);
            this.PanelAnalitico.Name = "PanelAnalitico";
            this.PanelAnalitico.Size = new System.Drawing.Size(1157, 569);
            this.PanelAnalitico.TabIndex = 11;
            // 
            // tabPainelAnalitico
            // 
            this.tabPainelAnalitico.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // Two pages of charts: "Vendas por Tipo" holds the status, type and rejection charts,
            // and "Vendas por Data e Hora" holds the date and hour charts.
            this.tabPainelAnalitico.Controls.Add(this.tabPage1);
            this.tabPainelAnalitico.Controls.Add(this.tabPage2);
            this.tabPainelAnalitico.Location = new System.Drawing.Point(3, 3);
            this.tabPainelAnalitico.Name = "tabPainelAnalitico";
            this.tabPainelAnalitico.SelectedIndex = 0;
            this.tabPainelAnalitico.Size = new System.Drawing.Size(1151, 563);
            this.tabPainelAnalitico.TabIndex = 12;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.tableLayoutPanel1);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(1143, 537);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "Vendas por Tipo";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.tableLayoutPanel1.AutoScroll = true;
            this.tableLayoutPanel1.AutoSize = true;
            // ColumnStyle with no arguments uses SizeType.AutoSize. Column 0 is therefore as wide
            // as its widest child plus margins, 466+3+3 = 472 px. Column 1 at 100 percent gets the
            // rest, 1131-472 = 659 px. That fits grafWSTipos at 653+6 and explains its x of 475
            // (472+3).
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            // Controls.Add with column and row places each chart in a cell: status at (0,0), types
            // at (1,0), rejections at (0,1). Cell (1,1) and the third row hold no control.
            this.tableLayoutPanel1.Controls.Add(this.grafWSStatus, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.grafWSTipos, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.grafWSRejeicao, 0, 1);
            this.tableLayoutPanel1.Location = new System.Drawing.Point(6, 6);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            // The 20-px absolute row is subtracted first, and the two 50-percent rows share what
            // remains: (525-20)/2 = 252.5 px each. Each 246-px chart plus its 3-px margins above
            // and below (252 px) fits.
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(1131, 525);
            this.tableLayoutPanel1.TabIndex = 9;
            // Both chart tables start hidden, so no chart on either page is drawn until code sets
            // Visible to true.
            this.tableLayoutPanel1.Visible = false;
            // 
            // grafWSStatus
            // 
            this.grafWSStatus.BackColor = Color.WhiteSmoke;
            this.grafWSStatus.BorderSkin.BackColor = Color.White;
            this.grafWSStatus.BorderSkin.SkinStyle = System.Windows.Forms.DataVisualization.Charting.BorderSkinStyle.Emboss;
            // Each chart has its own chart area named "ChartArea1" and its own legend named
            // "Legend1". These names need only be unique within one chart. Each series points to
            // its area and legend by these strings, so renaming one side means updating the series
            // too.
            chartArea1.Area3DStyle.Enable3D = true;
            chartArea1.Name = "ChartArea1";
            this.grafWSStatus.ChartAreas.Add(chartArea1);
            this.grafWSStatus.Dock = DockStyle.Fill;
            legend1.BackColor = Color.Transparent;
            legend1.BackImageTransparentColor = Color.Transparent;
            legend1.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            legend1.IsTextAutoFit = false;
            legend1.Name = "Legend1";
            legend1.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.grafWSStatus.Legends.Add(legend1);
            this.grafWSStatus.Location = new System.Drawing.Point(3, 3);
            this.grafWSStatus.Name = "grafWSStatus";
            series1.BackSecondaryColor = Color.Transparent;
            series1.BorderColor = Color.Transparent;
            series1.ChartArea = "ChartArea1";
            // Doughnut draws one ring segment per point. IsValueShownAsLabel writes each point's Y
            // value on its segment in the bold 8.25-pt series font.
            series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Doughnut;
            series1.Color = Color.Transparent;
            series1.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            series1.IsValueShownAsLabel = true;
            series1.IsVisibleInLegend = false;
            series1.LabelBackColor = Color.Transparent;
            series1.Legend = "Legend1";
            // "#VALX{G}" is a chart keyword that is replaced by each point's X value formatted
            // with the .NET "G" format. IsVisibleInLegend false keeps this series' entries out of
            // Legend1.
            series1.LegendText = "#VALX{G}";
            series1.Name = "Status NFCe";
            // When the chart is given a DataSource and DataBind runs, X values come from the field
            // "wsstatus" and Y values from "total_status". grafWSRejeicao and grafWSFaixaHora use
            // the same two names, so one result shape can feed all three charts.
            series1.XValueMember = "wsstatus";
            series1.YValueMembers = "total_status";
            series1.YValuesPerPoint = 4;
            this.grafWSStatus.Series.Add(series1);
            this.grafWSStatus.Size = new System.Drawing.Size(466, 246);
            this.grafWSStatus.TabIndex = 4;
            this.grafWSStatus.Text = "Emissão Por Status";
            title1.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            title1.Name = "Title1";
            // The title, in a 14.25-pt bold font, is the heading drawn at the top of the chart.
            title1.Text = "Emissão por Status";
            this.grafWSStatus.Titles.Add(title1);
            // 
            // grafWSTipos
            // 
            this.grafWSTipos.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.grafWSTipos.BackColor = Color.WhiteSmoke;
            this.grafWSTipos.BorderlineColor = Color.Black;
            this.grafWSTipos.BorderlineWidth = 2;
            this.grafWSTipos.BorderSkin.BackColor = Color.White;
            this.grafWSTipos.BorderSkin.SkinStyle = System.Windows.Forms.DataVisualization.Charting.BorderSkinStyle.Emboss;
            chartArea2.Area3DStyle.Enable3D = true;
            chartArea2.Name = "ChartArea1";
            this.grafWSTipos.ChartAreas.Add(chartArea2);
            legend2.BackColor = Color.Transparent;
            legend2.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            legend2.IsTextAutoFit = false;
            legend2.Name = "Legend1";
            legend2.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.grafWSTipos.Legends.Add(legend2);
            this.grafWSTipos.Location = new System.Drawing.Point(475, 3);
            this.grafWSTipos.Name = "grafWSTipos";
            // No ChartType is set, so the series keeps the default Column type. No X or Y member
            // names are set, so its points do not come from the field names the other series bind
            // to. IsVisibleInLegend false keeps it out of the legend.
            series2.ChartArea = "ChartArea1";
            series2.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            series2.IsValueShownAsLabel = true;
            series2.IsVisibleInLegend = false;
            series2.Legend = "Legend1";
            series2.Name = "Tipos";
            series2.YValuesPerPoint = 2;
            this.grafWSTipos.Series.Add(series2);
            this.grafWSTipos.Size = new System.Drawing.Size(653, 246);
            this.grafWSTipos.TabIndex = 5;
            this.grafWSTipos.Text = "Emissão Por Status";
            title2.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            title2.Name = "Title1";
            title2.Text = "Tipos de Arquivos Emitidos";
            this.grafWSTipos.Titles.Add(title2);
            // 
            // grafWSRejeicao
            // 
            this.grafWSRejeicao.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.grafWSRejeicao.BackColor = Color.WhiteSmoke;
            this.grafWSRejeicao.BorderlineColor = Color.Transparent;
            this.grafWSRejeicao.BorderSkin.BackColor = Color.White;
            this.grafWSRejeicao.BorderSkin.SkinStyle = System.Windows.Forms.DataVisualization.Charting.BorderSkinStyle.Emboss;
            // The rejection chart enables 3D and sets bold fonts for the titles of all four axes,
            // then holds a single pie series bound to the same two fields as the status chart.
            chartArea3.Area3DStyle.Enable3D = true;
            chartArea3.AxisX.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea3.AxisX2.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea3.AxisY.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea3.AxisY2.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea3.Name = "ChartArea1";
            this.grafWSRejeicao.ChartAreas.Add(chartArea3);
            legend3.BackColor = Color.Transparent;
            legend3.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            legend3.IsTextAutoFit = false;
            legend3.Name = "Legend1";
            legend3.TitleBackColor = Color.Transparent;
            legend3.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.grafWSRejeicao.Legends.Add(legend3);
            this.grafWSRejeicao.Location = new System.Drawing.Point(3, 255);
            this.grafWSRejeicao.Name = "grafWSRejeicao";
            series3.BackSecondaryColor = Color.White;
            series3.BorderColor = Color.Transparent;
            series3.ChartArea = "ChartArea1";
            // Pie draws one slice per point, labeled with its Y value. The X value appears through
            // the #VALX keyword set as LegendText.
            series3.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Pie;
            series3.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            series3.IsValueShownAsLabel = true;
            series3.IsVisibleInLegend = false;
            series3.Legend = "Legend1";
            series3.LegendText = "#VALX{G}";
            series3.Name = "NFCe Rejeições";
            series3.XValueMember = "wsstatus";
            series3.YValueMembers = "total_status";
            series3.YValuesPerPoint = 2;
            this.grafWSRejeicao.Series.Add(series3);
            this.grafWSRejeicao.Size = new System.Drawing.Size(466, 246);
            this.grafWSRejeicao.TabIndex = 6;
            this.grafWSRejeicao.Text = "Rejeições por Código";
            title3.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            title3.Name = "Title1";
            title3.Text = "Rejeições por Código";
            this.grafWSRejeicao.Titles.Add(title3);
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.tableLayoutPanel2);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(1143, 537);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "Vendas por Data e Hora";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.tableLayoutPanel2.AutoScroll = true;
            this.tableLayoutPanel2.ColumnCount = 2;
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 62.79651F));
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 37.20349F));
            // The hourly volume chart goes in row 1 and the date chart in row 0, both in column 0,
            // even though they are added in the opposite order.
            this.tableLayoutPanel2.Controls.Add(this.grafWSFaixaHora, 0, 1);
            this.tableLayoutPanel2.Controls.Add(this.grafVendasFilial, 0, 0);
            this.tableLayoutPanel2.Location = new System.Drawing.Point(6, 6);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 2;
            this.tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(1131, 528);
            this.tableLayoutPanel2.TabIndex = 10;
            this.tableLayoutPanel2.Visible = false;
            // 
            // grafWSFaixaHora
            // 
            this.grafWSFaixaHora.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.grafWSFaixaHora.BackColor = Color.WhiteSmoke;
            this.grafWSFaixaHora.BorderlineColor = Color.Transparent;
            this.grafWSFaixaHora.BorderSkin.BackColor = Color.White;
            this.grafWSFaixaHora.BorderSkin.SkinStyle = System.Windows.Forms.DataVisualization.Charting.BorderSkinStyle.Emboss;
            chartArea4.Area3DStyle.Enable3D = true;
            chartArea4.Name = "ChartArea1";
            this.grafWSFaixaHora.ChartAreas.Add(chartArea4);
            legend4.BackColor = Color.Transparent;
            legend4.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            legend4.IsTextAutoFit = false;
            legend4.Name = "Legend1";
            legend4.TitleBackColor = Color.Transparent;
            this.grafWSFaixaHora.Legends.Add(legend4);
            this.grafWSFaixaHora.Location = new System.Drawing.Point(3, 267);
            this.grafWSFaixaHora.Name = "grafWSFaixaHora";
            series4.BackSecondaryColor = Color.White;
            series4.BorderColor = Color.Transparent;
            series4.ChartArea = "ChartArea1";
            // Area fills the region under the line joining the points. Labels show each Y value,
            // and X comes from "wsstatus" when data-bound, as for the status chart.
            series4.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Area;
            series4.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            series4.IsValueShownAsLabel = true;
            series4.IsVisibleInLegend = false;
            series4.Legend = "Legend1";
            series4.Name = "Volume";
            series4.XValueMember = "wsstatus";
            series4.YValueMembers = "total_status";
            series4.YValuesPerPoint = 2;
            this.grafWSFaixaHora.Series.Add(series4);
            this.grafWSFaixaHora.Size = new System.Drawing.Size(704, 258);
            this.grafWSFaixaHora.TabIndex = 10;
            title4.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            title4.Name = "Title1";
            title4.Text = "Volume por Faixa Horária";
            this.grafWSFaixaHora.Titles.Add(title4);
            // 
            // grafVendasFilial
            // 
            this.grafVendasFilial.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.grafVendasFilial.BackColor = Color.WhiteSmoke;
            this.grafVendasFilial.BorderlineColor = Color.Black;
            this.grafVendasFilial.BorderlineWidth = 2;
            this.grafVendasFilial.BorderSkin.BackColor = Color.White;
            this.grafVendasFilial.BorderSkin.SkinStyle = System.Windows.Forms.DataVisualization.Charting.BorderSkinStyle.Emboss;
            chartArea5.Area3DStyle.Enable3D = true;
            chartArea5.AxisX.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea5.AxisX2.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea5.AxisY.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea5.AxisY2.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            chartArea5.Name = "ChartArea1";
            this.grafVendasFilial.ChartAreas.Add(chartArea5);
            legend5.BackColor = Color.Transparent;
            legend5.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            legend5.IsTextAutoFit = false;
            legend5.Name = "Legend1";
            legend5.TitleFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.grafVendasFilial.Legends.Add(legend5);
            this.grafVendasFilial.Location = new System.Drawing.Point(3, 3);
            this.grafVendasFilial.Name = "grafVendasFilial";
            series5.ChartArea = "ChartArea1";
            // Spline draws a smoothed curve. IsVisibleInLegend is left at its default, so "Vendas"
            // is the one series among the five charts that is listed in its legend.
            series5.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline;
            series5.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            series5.Legend = "Legend1";
            series5.Name = "Vendas";
            series5.YValuesPerPoint = 2;
            this.grafVendasFilial.Series.Add(series5);
            this.grafVendasFilial.Size = new System.Drawing.Size(704, 258);
            this.grafVendasFilial.TabIndex = 9;
            title5.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            title5.Name = "Title1";
            title5.Text = "Vendas Por Data";
            this.grafVendasFilial.Titles.Add(title5);
            // 
            // groupBox11
            // 
            this.groupBox11.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.groupBox11.Controls.Add(this.button15);
            this.groupBox11.Controls.Add(this.dtInicioAnalitico);
            this.groupBox11.Controls.Add(this.btnPesquisarAnalitico);
            this.groupBox11.Controls.Add(this.label78);
            this.groupBox11.Controls.Add(this.cboFilialAnalitico);
            this.groupBox11.Controls.Add(this.label80);
            this.groupBox11.Controls.Add(this.label87);
            this.groupBox11.Controls.Add(this.dtFimAnalitico);
            this.groupBox11.Controls.Add(this.label90);
            this.groupBox11.Controls.Add(this.button16);
            this.groupBox11.Location = new System.Drawing.Point(3, 0);
            this.groupBox11.Name = "groupBox11";
            this.groupBox11.Size = new System.Drawing.Size(1348, 66);
            this.groupBox11.TabIndex = 10;
            this.groupBox11.TabStop = false;
            this.groupBox11.Text = "Filtros";
            // 
            // button15
            // 
            this.button15.Location = new System.Drawing.Point(359, 28);
            this.button15.Name = "button15";
            this.button15.Size = new System.Drawing.Size(270, 26);
            this.button15.TabIndex = 49;
            this.button15.Text = "Dados Servidor/Parâmetros Externos";
            this.button15.UseVisualStyleBackColor = true;
            // button15 is wired to button15_Click_1. Its caption spans 270 px, from x 359 to 629,
            // right after the search button.
            this.button15.Click += new System.EventHandler(this.button15_Click_1);
            // 
            // dtInicioAnalitico
            // 
            this.dtInicioAnalitico.Format = DateTimePickerFormat.Short;
            this.dtInicioAnalitico.Location = new System.Drawing.Point(4, 32);
            this.dtInicioAnalitico.Name = "dtInicioAnalitico";
            this.dtInicioAnalitico.Size = new System.Drawing.Size(95, 20);
            this.dtInicioAnalitico.TabIndex = 42;
            // 
            // btnPesquisarAnalitico
            // 
            this.btnPesquisarAnalitico.Location = new System.Drawing.Point(276, 28);
            this.btnPesquisarAnalitico.Name = "btnPesquisarAnalitico";
            this.btnPesquisarAnalitico.Size = new System.Drawing.Size(77, 26);
            this.btnPesquisarAnalitico.TabIndex = 46;
            this.btnPesquisarAnalitico.Text = "Pesquisar";
            this.btnPesquisarAnalitico.UseVisualStyleBackColor = true;
            this.btnPesquisarAnalitico.Click += new System.EventHandler(this.btnPesquisarAnalitico_Click);
            // 
            // label78
            // 
            this.label78.AutoSize = true;
            this.label78.Location = new System.Drawing.Point(3, 16);
            this.label78.Name = "label78";
            this.label78.Size = new System.Drawing.Size(63, 13);
            this.label78.TabIndex = 43;
            this.label78.Text = "Data Início:";
            // 
            // cboFilialAnalitico
            // 
            this.cboFilialAnalitico.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboFilialAnalitico.FormattingEnabled = true;
            this.cboFilialAnalitico.Items.AddRange(new object[] {
            ""});
            this.cboFilialAnalitico.Location = new System.Drawing.Point(210, 32);
            this.cboFilialAnalitico.Name = "cboFilialAnalitico";
            this.cboFilialAnalitico.Size = new System.Drawing.Size(49, 21);
            this.cboFilialAnalitico.TabIndex = 44;
            // 
            // label80
            // 
            this.label80.AutoSize = true;
            this.label80.Location = new System.Drawing.Point(207, 16);
            this.label80.Name = "label80";
            this.label80.Size = new System.Drawing.Size(30, 13);
            this.label80.TabIndex = 45;
            this.label80.Text = "Filial:";
            // 
            // label87
            // 
            this.label87.AutoSize = true;
            this.label87.Location = new System.Drawing.Point(105, 16);
            this.label87.Name = "label87";
            this.label87.Size = new System.Drawing.Size(52, 13);
            this.label87.TabIndex = 48;
            this.label87.Text = "Data Fim:";
            // 
            // dtFimAnalitico
            // 
            this.dtFimAnalitico.Format = DateTimePickerFormat.Short;
            this.dtFimAnalitico.Location = new System.Drawing.Point(105, 32);
            this.dtFimAnalitico.Name = "dtFimAnalitico";
            this.dtFimAnalitico.Size = new System.Drawing.Size(95, 20);
            this.dtFimAnalitico.TabIndex = 47;
            // 
            // label90
            // 
            this.label90.AutoSize = true;
            // No Text is set and AutoSize is on, so the label starts 0 px wide and shows nothing.
            // Once code assigns text, it grows rightward from x=1003 in bold Verdana, with a
            // colour of red channel 192 and green and blue 0.
            this.label90.Font = new Font("Verdana", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.label90.ForeColor = Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.label90.Location = new System.Drawing.Point(1003, 25);
            this.label90.Name = "label90";
            this.label90.Size = new System.Drawing.Size(0, 13);
            this.label90.TabIndex = 41;
            // 
            // button16
            // 
            this.button16.Location = new System.Drawing.Point(1262, 67);
            this.button16.Name = "button16";
            this.button16.Size = new System.Drawing.Size(80, 27);
            this.button16.TabIndex = 29;
            this.button16.Text = "testes";
            this.button16.UseVisualStyleBackColor = true;
            this.button16.Visible = false;
            // 
            // tabSG
            // 
            this.tabSG.Controls.Add(this.grdMonitorSG);
            this.tabSG.Location = new System.Drawing.Point(4, 22);
            this.tabSG.Name = "tabSG";
            this.tabSG.Size = new System.Drawing.Size(1180, 676);
            this.tabSG.TabIndex = 1;
            this.tabSG.Text = "Integrações";
            this.tabSG.UseVisualStyleBackColor = true;
            // 
            // grdMonitorSG
            // 
            this.grdMonitorSG.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.grdMonitorSG.Controls.Add(this.grpFiltroIntegracao);
            this.grdMonitorSG.Controls.Add(this.dtgIntegracao);
            this.grdMonitorSG.Location = new System.Drawing.Point(3, 3);
            this.grdMonitorSG.Name = "grdMonitorSG";
            this.grdMonitorSG.Size = new System.Drawing.Size(1169, 662);
            this.grdMonitorSG.TabIndex = 1;
            this.grdMonitorSG.TabStop = false;
            this.grdMonitorSG.Text = "Monitoramento Integrações";
            // 
            // grpFiltroIntegracao
            // 
            this.grpFiltroIntegracao.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.grpFiltroIntegracao.Controls.Add(this.chkEntreDatas_int);
            this.grpFiltroIntegracao.Controls.Add(this.cboNome_int);
            this.grpFiltroIntegracao.Controls.Add(this.label25);
            this.grpFiltroIntegracao.Controls.Add(this.cboOrigem_int);
            this.grpFiltroIntegracao.Controls.Add(this.txtIDOrigem_int);
            this.grpFiltroIntegracao.Controls.Add(this.label22);
            this.grpFiltroIntegracao.Controls.Add(this.label23);
            this.grpFiltroIntegracao.Controls.Add(this.label24);
            this.grpFiltroIntegracao.Controls.Add(this.cboFilial_int);
            this.grpFiltroIntegracao.Controls.Add(this.label20);
            this.grpFiltroIntegracao.Controls.Add(this.dtFinal_int);
            this.grpFiltroIntegracao.Controls.Add(this.label21);
            this.grpFiltroIntegracao.Controls.Add(this.dtIncio_int);
            this.grpFiltroIntegracao.Controls.Add(this.button10);
            this.grpFiltroIntegracao.Location = new System.Drawing.Point(6, 13);
            this.grpFiltroIntegracao.Name = "grpFiltroIntegracao";
            this.grpFiltroIntegracao.Size = new System.Drawing.Size(1157, 100);
            this.grpFiltroIntegracao.TabIndex = 1;
            this.grpFiltroIntegracao.TabStop = false;
            this.grpFiltroIntegracao.Text = "Filtros";
            // 
            // chkEntreDatas_int
            // 
            this.chkEntreDatas_int.AutoSize = true;
            this.chkEntreDatas_int.Location = new System.Drawing.Point(609, 33);
            this.chkEntreDatas_int.Name = "chkEntreDatas_int";
            this.chkEntreDatas_int.Size = new System.Drawing.Size(120, 17);
            this.chkEntreDatas_int.TabIndex = 40;
            this.chkEntreDatas_int.Text = "Filtrar \"Entre Datas\"";
            this.chkEntreDatas_int.UseVisualStyleBackColor = true;
            // The box starts unchecked while dtFinal_int starts disabled. CheckedChanged is raised
            // on every change of Checked, whether made by the user or by code.
            this.chkEntreDatas_int.CheckedChanged += new System.EventHandler(this.chkEntreDatas_int_CheckedChanged);
            // 
            // cboNome_int
            // 
            this.cboNome_int.FormattingEnabled = true;
            this.cboNome_int.Items.AddRange(new object[] {
            ""});
            this.cboNome_int.Location = new System.Drawing.Point(409, 33);
            this.cboNome_int.Name = "cboNome_int";
            this.cboNome_int.Size = new System.Drawing.Size(184, 21);
            this.cboNome_int.TabIndex = 39;
            // 
            // label25
            // 
            this.label25.AutoSize = true;
            this.label25.Location = new System.Drawing.Point(406, 17);
            this.label25.Name = "label25";
            this.label25.Size = new System.Drawing.Size(61, 13);
            this.label25.TabIndex = 38;
            this.label25.Text = "Integração:";
            // 
            // cboOrigem_int
            // 
            this.cboOrigem_int.FormattingEnabled = true;
            this.cboOrigem_int.Items.AddRange(new object[] {
            ""});
            this.cboOrigem_int.Location = new System.Drawing.Point(168, 33);
            this.cboOrigem_int.Name = "cboOrigem_int";
            this.cboOrigem_int.Size = new System.Drawing.Size(115, 21);
            this.cboOrigem_int.TabIndex = 37;
            // 
            // txtIDOrigem_int
            // 
            this.txtIDOrigem_int.Location = new System.Drawing.Point(289, 34);
            this.txtIDOrigem_int.Name = "txtIDOrigem_int";
            this.txtIDOrigem_int.Size = new System.Drawing.Size(114, 20);
            this.txtIDOrigem_int.TabIndex = 36;
            // 
            // label22
            // 
            this.label22.AutoSize = true;
            this.label22.Location = new System.Drawing.Point(286, 17);
            this.label22.Name = "label22";
            this.label22.Size = new System.Drawing.Size(57, 13);
            this.label22.TabIndex = 34;
            this.label22.Text = "ID Origem:";
            // 
            // label23
            // 
            this.label23.AutoSize = true;
            this.label23.Location = new System.Drawing.Point(165, 17);
            this.label23.Name = "label23";
            this.label23.Size = new System.Drawing.Size(43, 13);
            this.label23.TabIndex = 33;
            this.label23.Text = "Origem:";
            // 
            // label24
            // 
            this.label24.AutoSize = true;
            this.label24.Location = new System.Drawing.Point(110, 17);
            this.label24.Name = "label24";
            this.label24.Size = new System.Drawing.Size(30, 13);
            this.label24.TabIndex = 32;
            this.label24.Text = "Filial:";
            // 
            // cboFilial_int
            // 
            this.cboFilial_int.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboFilial_int.FormattingEnabled = true;
            this.cboFilial_int.Items.AddRange(new object[] {
            ""});
            this.cboFilial_int.Location = new System.Drawing.Point(113, 33);
            this.cboFilial_int.Name = "cboFilial_int";
            this.cboFilial_int.Size = new System.Drawing.Size(49, 21);
            this.cboFilial_int.TabIndex = 31;
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(8, 55);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(52, 13);
            this.label20.TabIndex = 30;
            this.label20.Text = "Data Fim:";
            // 
            // dtFinal_int
            // 
            this.dtFinal_int.Enabled = false;
            this.dtFinal_int.Format = DateTimePickerFormat.Short;
            this.dtFinal_int.Location = new System.Drawing.Point(9, 71);
            this.dtFinal_int.Name = "dtFinal_int";
            this.dtFinal_int.Size = new System.Drawing.Size(95, 20);
            this.dtFinal_int.TabIndex = 29;
            // 
            // label21
            // 
            this.label21.AutoSize = true;
            this.label21.Location = new System.Drawing.Point(8, 18);
            this.label21.Name = "label21";
            this.label21.Size = new System.Drawing.Size(63, 13);
            this.label21.TabIndex = 28;
            this.label21.Text = "Data Início:";
            // 
            // dtIncio_int
            // 
            this.dtIncio_int.Format = DateTimePickerFormat.Short;
            this.dtIncio_int.Location = new System.Drawing.Point(9, 34);
            this.dtIncio_int.Name = "dtIncio_int";
            this.dtIncio_int.Size = new System.Drawing.Size(95, 20);
            this.dtIncio_int.TabIndex = 27;
            // 
            // button10
            // 
            this.button10.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.button10.Location = new System.Drawing.Point(1057, 66);
            this.button10.Name = "button10";
            this.button10.Size = new System.Drawing.Size(94, 28);
            this.button10.TabIndex = 0;
            this.button10.Text = "Pesquisar";
            this.button10.UseVisualStyleBackColor = true;
            this.button10.Click += new System.EventHandler(this.button10_Click);
            // 
            // dtgIntegracao
            // 
            this.dtgIntegracao.AllowDrop = true;
            this.dtgIntegracao.AllowUserToAddRows = false;
            this.dtgIntegracao.AllowUserToDeleteRows = false;
            // Users can drag headers to reorder columns. This changes only DisplayIndex. The Index
            // of each column, and e.ColumnIndex in the click, formatting and painting handlers,
            // keep the AddRange order.
            this.dtgIntegracao.AllowUserToOrderColumns = true;
            this.dtgIntegracao.AllowUserToResizeColumns = false;
            this.dtgIntegracao.AllowUserToResizeRows = false;
            dataGridViewCellStyle15.BackColor = Color.WhiteSmoke;
            dataGridViewCellStyle15.SelectionBackColor = Color.CornflowerBlue;
            this.dtgIntegracao.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle15;
            this.dtgIntegracao.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // Headers use white text on SteelBlue. They wrap long captions, and with the AutoSize
            // height mode the header row grows to fit.
            dataGridViewCellStyle16.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle16.BackColor = Color.SteelBlue;
            dataGridViewCellStyle16.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle16.ForeColor = Color.White;
            dataGridViewCellStyle16.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle16.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle16.WrapMode = DataGridViewTriState.True;
            this.dtgIntegracao.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle16;
            this.dtgIntegracao.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            // AddRange fixes Index from int_id at 0 through int_payload at 13. The hidden int_url
            // and int_payload sit at 12 and 13. The visible widths add up to
            // 50+70+80+50+50+120+100+150+400+60+60+60 = 1250 px, more than the 1157-px grid, so a
            // horizontal scroll bar appears.
            this.dtgIntegracao.Columns.AddRange(new DataGridViewColumn[] {
            this.int_id,
            this.int_status,
            this.int_data,
            this.int_hora,
            this.int_filial,
            this.int_origem,
            this.int_idOrigem,
            this.int_NomeItengracao,
            this.int_retorno,
            this.retorno_btn,
            this.int_url_btn,
            this.int_payload_btn,
            this.int_url,
            this.int_payload});
            // WrapMode False keeps each cell on one line, so a long value in the 400-px Retorno
            // column is cut off rather than wrapped.
            dataGridViewCellStyle17.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle17.BackColor = Color.LightGray;
            dataGridViewCellStyle17.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle17.ForeColor = SystemColors.ControlText;
            dataGridViewCellStyle17.SelectionBackColor = Color.CornflowerBlue;
            dataGridViewCellStyle17.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle17.WrapMode = DataGridViewTriState.False;
            this.dtgIntegracao.DefaultCellStyle = dataGridViewCellStyle17;
            this.dtgIntegracao.Location = new System.Drawing.Point(6, 119);
            this.dtgIntegracao.Name = "dtgIntegracao";
            this.dtgIntegracao.RowHeadersVisible = false;
            // A row's own DefaultCellStyle outranks both AlternatingRowsDefaultCellStyle and the
            // grid's DefaultCellStyle. Rows created from this template therefore show HotTrack as
            // their background instead of LightGray or WhiteSmoke, unless a cell style or
            // CellFormatting sets another colour.
            this.dtgIntegracao.RowTemplate.DefaultCellStyle.BackColor = SystemColors.HotTrack;
            this.dtgIntegracao.RowTemplate.DefaultCellStyle.SelectionBackColor = Color.CornflowerBlue;
            this.dtgIntegracao.Size = new System.Drawing.Size(1157, 537);
            this.dtgIntegracao.TabIndex = 0;
            // CellContentClick fires only when the click lands on a cell's content, not anywhere
            // in the cell. CellFormatting runs each time a displayed value is formatted, which
            // happens on every repaint of visible cells. CellPainting lets the handler draw a cell
            // itself and set e.Handled to skip the default drawing.
            this.dtgIntegracao.CellContentClick += new DataGridViewCellEventHandler(this.dtgIntegracao_CellContentClick);
            this.dtgIntegracao.CellFormatting += new DataGridViewCellFormattingEventHandler(this.dtgIntegracao_CellFormatting);
            this.dtgIntegracao.CellPainting += new DataGridViewCellPaintingEventHandler(this.dtgIntegracao_CellPainting);
            // 
            // int_id
            // 
            this.int_id.HeaderText = "ID";
            this.int_id.Name = "int_id";
            this.int_id.ReadOnly = true;
            this.int_id.Width = 50;
            // 
            // int_status
            // 
            this.int_status.HeaderText = "Status";
            this.int_status.Name = "int_status";
            this.int_status.ReadOnly = true;
            this.int_status.Width = 70;
            // 
            // int_data
            // 
            this.int_data.HeaderText = "Data";
            this.int_data.Name = "int_data";
            this.int_data.ReadOnly = true;
            this.int_data.Width = 80;
            // 
            // int_hora
            // 
            this.int_hora.HeaderText = "Hora";
            this.int_hora.Name = "int_hora";
            this.int_hora.ReadOnly = true;
            this.int_hora.Width = 50;
            // 
            // int_filial
            // 
            this.int_filial.HeaderText = "Filial";
            this.int_filial.Name = "int_filial";
            this.int_filial.ReadOnly = true;
            this.int_filial.Width = 50;
            // 
            // int_origem
            // 
            this.int_origem.HeaderText = "Origem";
            this.int_origem.Name = "int_origem";
            this.int_origem.ReadOnly = true;
            this.int_origem.Width = 120;
            // 
            // int_idOrigem
            // 
            this.int_idOrigem.HeaderText = "ID Origem";
            // No Width is set, so ID Origem keeps the default column width of 100 px that is
            // counted in the total above.
            this.int_idOrigem.Name = "int_idOrigem";
            this.int_idOrigem.ReadOnly = true;
            // 
            // int_NomeItengracao
            // 
            this.int_NomeItengracao.HeaderText = "Destino";
            this.int_NomeItengracao.Name = "int_NomeItengracao";
            this.int_NomeItengracao.ReadOnly = true;
            this.int_NomeItengracao.Width = 150;
            // 
            // int_retorno
            // 
            this.int_retorno.HeaderText = "Retorno";
            this.int_retorno.Name = "int_retorno";
            this.int_retorno.ReadOnly = true;
            this.int_retorno.Width = 400;
            // 
            // retorno_btn
            // 
            this.retorno_btn.HeaderText = "Retorno";
            this.retorno_btn.Name = "retorno_btn";
            this.retorno_btn.Width = 60;
            // 
            // int_url_btn
            // 
            this.int_url_btn.HeaderText = "URL";
            this.int_url_btn.Name = "int_url_btn";
            this.int_url_btn.ReadOnly = true;
            this.int_url_btn.Resizable = DataGridViewTriState.True;
            // Automatic sort mode lets a header click sort the rows by this column's cell values
            // and show the sort glyph.
            this.int_url_btn.SortMode = DataGridViewColumnSortMode.Automatic;
            this.int_url_btn.Width = 60;
            // 
            // int_payload_btn
            // 
            this.int_payload_btn.HeaderText = "Payload";
            this.int_payload_btn.Name = "int_payload_btn";
            this.int_payload_btn.ReadOnly = true;
            this.int_payload_btn.Width = 60;
            // 
            // int_url
            // 
            this.int_url.HeaderText = "int_url";
            this.int_url.Name = "int_url";
            this.int_url.ReadOnly = true;
            this.int_url.Visible = false;
            // 
            // int_payload
            // 
            this.int_payload.HeaderText = "int_payload";
            this.int_payload.Name = "int_payload";
            this.int_payload.ReadOnly = true;
            this.int_payload.Visible = false;
            // 
            // tabADM
            // 
            this.tabADM.Controls.Add(this.tbUtil);
            this.tabADM.Location = new System.Drawing.Point(4, 22);
            this.tabADM.Name = "tabADM";
            this.tabADM.Size = new System.Drawing.Size(1180, 676);
            this.tabADM.TabIndex = 3;
            this.tabADM.Text = "Utilitários";
            this.tabADM.UseVisualStyleBackColor = true;
            // 
            // tbUtil
            // 
            this.tbUtil.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.tbUtil.Controls.Add(this.chkProcDivergencia);
            this.tbUtil.Controls.Add(this.tbManutTrib);
        }
    }
}
