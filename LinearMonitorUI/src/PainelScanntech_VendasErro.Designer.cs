namespace LinearMonitorUI
{
  partial class PainelScanntech_VendasErro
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
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PainelScanntech_VendasErro));
      this.grdVendasErro = new System.Windows.Forms.DataGridView();
      this.label1 = new System.Windows.Forms.Label();
      this.label2 = new System.Windows.Forms.Label();
      this.lblCopiar = new System.Windows.Forms.Label();
      this.txtDescricaoErro = new System.Windows.Forms.TextBox();
      this.grdVenda = new System.Windows.Forms.DataGridView();
      this.label3 = new System.Windows.Forms.Label();
      this.label4 = new System.Windows.Forms.Label();
      this.label5 = new System.Windows.Forms.Label();
      this.label6 = new System.Windows.Forms.Label();
      this.label7 = new System.Windows.Forms.Label();
      this.txtBruto = new System.Windows.Forms.TextBox();
      this.txtDesc = new System.Windows.Forms.TextBox();
      this.txtCancel = new System.Windows.Forms.TextBox();
      this.txtLiquido = new System.Windows.Forms.TextBox();
      ((System.ComponentModel.ISupportInitialize)(this.grdVendasErro)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.grdVenda)).BeginInit();
      this.SuspendLayout();
      // 
      // grdVendasErro
      // 
      this.grdVendasErro.AllowUserToAddRows = false;
      this.grdVendasErro.AllowUserToDeleteRows = false;
      this.grdVendasErro.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.grdVendasErro.CausesValidation = false;
      this.grdVendasErro.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
      this.grdVendasErro.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
      this.grdVendasErro.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
      this.grdVendasErro.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
      this.grdVendasErro.Location = new System.Drawing.Point(12, 27);
      this.grdVendasErro.Name = "grdVendasErro";
      this.grdVendasErro.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
      this.grdVendasErro.RowHeadersVisible = false;
      this.grdVendasErro.RowHeadersWidth = 51;
      this.grdVendasErro.Size = new System.Drawing.Size(308, 172);
      this.grdVendasErro.TabIndex = 4;
      this.grdVendasErro.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.grdVendasErro_CellClick);
      // 
      // label1
      // 
      this.label1.AutoSize = true;
      this.label1.Location = new System.Drawing.Point(12, 9);
      this.label1.Name = "label1";
      this.label1.Size = new System.Drawing.Size(128, 13);
      this.label1.TabIndex = 5;
      this.label1.Text = "Lista de Vendas com Erro";
      // 
      // label2
      // 
      this.label2.AutoSize = true;
      this.label2.Location = new System.Drawing.Point(328, 9);
      this.label2.Name = "label2";
      this.label2.Size = new System.Drawing.Size(145, 13);
      this.label2.TabIndex = 6;
      this.label2.Text = "Mensagem de Erro registrada";
      // 
      // lblCopiar
      // 
      this.lblCopiar.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
      this.lblCopiar.AutoSize = true;
      this.lblCopiar.Font = new System.Drawing.Font("Microsoft Sans Serif", 7F, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.lblCopiar.ForeColor = System.Drawing.Color.Blue;
      this.lblCopiar.Location = new System.Drawing.Point(659, 10);
      this.lblCopiar.Name = "lblCopiar";
      this.lblCopiar.Size = new System.Drawing.Size(129, 13);
      this.lblCopiar.TabIndex = 7;
      this.lblCopiar.Text = "Copiar Mensagem de Erro";
      this.lblCopiar.Click += new System.EventHandler(this.lblCopiar_Click);
      // 
      // txtDescricaoErro
      // 
      this.txtDescricaoErro.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.txtDescricaoErro.Location = new System.Drawing.Point(326, 27);
      this.txtDescricaoErro.Multiline = true;
      this.txtDescricaoErro.Name = "txtDescricaoErro";
      this.txtDescricaoErro.ReadOnly = true;
      this.txtDescricaoErro.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtDescricaoErro.Size = new System.Drawing.Size(462, 172);
      this.txtDescricaoErro.TabIndex = 8;
      // 
      // grdVenda
      // 
      this.grdVenda.AllowUserToAddRows = false;
      this.grdVenda.AllowUserToDeleteRows = false;
      this.grdVenda.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.grdVenda.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.grdVenda.CausesValidation = false;
      this.grdVenda.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
      this.grdVenda.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
      this.grdVenda.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
      this.grdVenda.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
      this.grdVenda.Location = new System.Drawing.Point(15, 266);
      this.grdVenda.Name = "grdVenda";
      this.grdVenda.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
      this.grdVenda.RowHeadersVisible = false;
      this.grdVenda.RowHeadersWidth = 51;
      this.grdVenda.Size = new System.Drawing.Size(773, 172);
      this.grdVenda.TabIndex = 9;
      // 
      // label3
      // 
      this.label3.AutoSize = true;
      this.label3.Location = new System.Drawing.Point(12, 250);
      this.label3.Name = "label3";
      this.label3.Size = new System.Drawing.Size(117, 13);
      this.label3.TabIndex = 10;
      this.label3.Text = "Lista de itens da venda";
      // 
      // label4
      // 
      this.label4.AutoSize = true;
      this.label4.Location = new System.Drawing.Point(12, 205);
      this.label4.Name = "label4";
      this.label4.Size = new System.Drawing.Size(59, 13);
      this.label4.TabIndex = 11;
      this.label4.Text = "Total Bruto";
      // 
      // label5
      // 
      this.label5.AutoSize = true;
      this.label5.Location = new System.Drawing.Point(121, 205);
      this.label5.Name = "label5";
      this.label5.Size = new System.Drawing.Size(85, 13);
      this.label5.TabIndex = 12;
      this.label5.Text = "Total Descontos";
      // 
      // label6
      // 
      this.label6.AutoSize = true;
      this.label6.Location = new System.Drawing.Point(230, 205);
      this.label6.Name = "label6";
      this.label6.Size = new System.Drawing.Size(85, 13);
      this.label6.TabIndex = 13;
      this.label6.Text = "Total Cancelado";
      // 
      // label7
      // 
      this.label7.AutoSize = true;
      this.label7.Location = new System.Drawing.Point(339, 205);
      this.label7.Name = "label7";
      this.label7.Size = new System.Drawing.Size(70, 13);
      this.label7.TabIndex = 14;
      this.label7.Text = "Total Líquido";
      // 
      // txtBruto
      // 
      this.txtBruto.Location = new System.Drawing.Point(15, 221);
      this.txtBruto.Name = "txtBruto";
      this.txtBruto.ReadOnly = true;
      this.txtBruto.Size = new System.Drawing.Size(103, 20);
      this.txtBruto.TabIndex = 15;
      this.txtBruto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
      // 
      // txtDesc
      // 
      this.txtDesc.Location = new System.Drawing.Point(124, 221);
      this.txtDesc.Name = "txtDesc";
      this.txtDesc.ReadOnly = true;
      this.txtDesc.Size = new System.Drawing.Size(103, 20);
      this.txtDesc.TabIndex = 16;
      this.txtDesc.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
      // 
      // txtCancel
      // 
      this.txtCancel.Location = new System.Drawing.Point(233, 221);
      this.txtCancel.Name = "txtCancel";
      this.txtCancel.ReadOnly = true;
      this.txtCancel.Size = new System.Drawing.Size(103, 20);
      this.txtCancel.TabIndex = 17;
      this.txtCancel.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
      // 
      // txtLiquido
      // 
      this.txtLiquido.Location = new System.Drawing.Point(342, 221);
      this.txtLiquido.Name = "txtLiquido";
      this.txtLiquido.ReadOnly = true;
      this.txtLiquido.Size = new System.Drawing.Size(103, 20);
      this.txtLiquido.TabIndex = 18;
      this.txtLiquido.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
      // 
      // PainelScanntech_VendasErro
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(800, 450);
      this.Controls.Add(this.txtLiquido);
      this.Controls.Add(this.txtCancel);
      this.Controls.Add(this.txtDesc);
      this.Controls.Add(this.txtBruto);
      this.Controls.Add(this.label7);
      this.Controls.Add(this.label6);
      this.Controls.Add(this.label5);
      this.Controls.Add(this.label4);
      this.Controls.Add(this.label3);
      this.Controls.Add(this.grdVenda);
      this.Controls.Add(this.txtDescricaoErro);
      this.Controls.Add(this.lblCopiar);
      this.Controls.Add(this.label2);
      this.Controls.Add(this.label1);
      this.Controls.Add(this.grdVendasErro);
      this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
      this.MinimizeBox = false;
      this.Name = "PainelScanntech_VendasErro";
      this.ShowInTaskbar = false;
      this.Text = "Painel de Controle Scanntech - Vendas com Erro";
      this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
      this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.PainelScanntech_VendasErro_KeyDown);
      ((System.ComponentModel.ISupportInitialize)(this.grdVendasErro)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.grdVenda)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    #endregion

    private System.Windows.Forms.DataGridView grdVendasErro;
    private System.Windows.Forms.Label label1;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.Label lblCopiar;
    private System.Windows.Forms.TextBox txtDescricaoErro;
    private System.Windows.Forms.DataGridView grdVenda;
    private System.Windows.Forms.Label label3;
    private System.Windows.Forms.Label label4;
    private System.Windows.Forms.Label label5;
    private System.Windows.Forms.Label label6;
    private System.Windows.Forms.Label label7;
    private System.Windows.Forms.TextBox txtBruto;
    private System.Windows.Forms.TextBox txtDesc;
    private System.Windows.Forms.TextBox txtCancel;
    private System.Windows.Forms.TextBox txtLiquido;
  }
}
