namespace CydeRo
{
    partial class FrmVnc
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
            RemoteViewing.Vnc.VncClient vncClient1 = new RemoteViewing.Vnc.VncClient();
            this.VncView = new RemoteViewing.Windows.Forms.VncControl();
            this.SuspendLayout();
            // 
            // VncView
            // 
            this.VncView.AllowClipboardSharingFromServer = true;
            this.VncView.AllowClipboardSharingToServer = true;
            this.VncView.AllowDrop = true;
            this.VncView.AllowInput = true;
            this.VncView.AllowRemoteCursor = true;
            this.VncView.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.VncView.AutoScroll = true;
            this.VncView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.VncView.BackColor = System.Drawing.Color.White;
            this.VncView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            vncClient1.MaxUpdateRate = 15D;
            vncClient1.UserData = null;
            this.VncView.Client = vncClient1;
            this.VncView.Location = new System.Drawing.Point(2, 3);
            this.VncView.Name = "VncView";
            this.VncView.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.VncView.Size = new System.Drawing.Size(926, 511);
            this.VncView.TabIndex = 0;
            // 
            // FrmVnc
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(931, 515);
            this.Controls.Add(this.VncView);
            this.Name = "FrmVnc";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Espelhamento de Tela";
            this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmVnc_FormClosed);
            this.Load += new System.EventHandler(this.FrmVnc_Load);
            this.ResumeLayout(false);
        }

        private RemoteViewing.Windows.Forms.VncControl VncView;
    }
}
