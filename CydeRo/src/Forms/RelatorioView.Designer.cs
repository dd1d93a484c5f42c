namespace CydeRo.Forms
{
    partial class RelatorioView
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.crystalReportViewer1 = new CrystalDecisions.Windows.Forms.CrystalReportViewer();
            this.RelMercaFacil0011 = new CydeRo.Reports.RelatorioMF001();
            this.RelMercaFacil0021 = new CydeRo.Reports.RelatorioMF002();
            this.RelMercaFacil0031 = new CydeRo.Reports.RelatorioMF003();
            this.RelMercaFacil0041 = new CydeRo.Reports.RelatorioMF004();
            this.SuspendLayout();
            // 
            // crystalReportViewer1
            // 
            this.crystalReportViewer1.ActiveViewIndex = -1;
            this.crystalReportViewer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.crystalReportViewer1.Cursor = System.Windows.Forms.Cursors.Default;
            this.crystalReportViewer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.crystalReportViewer1.Location = new System.Drawing.Point(0, 0);
            this.crystalReportViewer1.Name = "crystalReportViewer1";
            this.crystalReportViewer1.Size = new System.Drawing.Size(929, 605);
            this.crystalReportViewer1.TabIndex = 0;
            this.crystalReportViewer1.ToolPanelView = CrystalDecisions.Windows.Forms.ToolPanelViewType.None;
            // 
            // RelatorioView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(929, 605);
            this.Controls.Add(this.crystalReportViewer1);
            this.Name = "RelatorioView";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RelatorioView";
            this.ResumeLayout(false);
        }

        private CrystalDecisions.Windows.Forms.CrystalReportViewer crystalReportViewer1;
        private CydeRo.Reports.RelatorioMF001 RelMercaFacil0011;
        private CydeRo.Reports.RelatorioMF002 RelMercaFacil0021;
        private CydeRo.Reports.RelatorioMF003 RelMercaFacil0031;
        private CydeRo.Reports.RelatorioMF004 RelMercaFacil0041;
    }
}
