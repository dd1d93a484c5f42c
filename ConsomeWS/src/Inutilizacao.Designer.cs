namespace ConsomeWS
{
    partial class Inutilizacao
    {
        System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null)) { this.components.Dispose(); }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Inutilizacao));
            this.grpSaltos = new System.Windows.Forms.GroupBox();
            this.btnCancelar = new System.Windows.Forms.Button();
            this.lblSaltosTotal = new System.Windows.Forms.Label();
            this.label46 = new System.Windows.Forms.Label();
            this.chkSelTodos = new System.Windows.Forms.CheckBox();
            this.btnInutTodos = new System.Windows.Forms.Button();
            this.dtgSaltos = new System.Windows.Forms.DataGridView();
            this.chkSel = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.filiallacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.caixalacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.serielacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.iniciolacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.finallacuna = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.btnInutFaixa = new System.Windows.Forms.DataGridViewButtonColumn();
            this.nprot = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.grpSaltos.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgSaltos)).BeginInit();
            this.SuspendLayout();
            this.grpSaltos.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grpSaltos.Controls.Add(this.btnCancelar);
            this.grpSaltos.Controls.Add(this.lblSaltosTotal);
            this.grpSaltos.Controls.Add(this.label46);
            this.grpSaltos.Controls.Add(this.chkSelTodos);
            this.grpSaltos.Controls.Add(this.btnInutTodos);
            this.grpSaltos.Controls.Add(this.dtgSaltos);
            this.grpSaltos.Location = new System.Drawing.Point(12, 12);
            this.grpSaltos.Name = "grpSaltos";
            this.grpSaltos.Size = new System.Drawing.Size(439, 392);
            this.grpSaltos.TabIndex = 7;
            this.grpSaltos.TabStop = false;
            this.grpSaltos.Text = "Inutilização XML - Empresa @emp /Mês @mes / Ano @ano";
            // 
            // btnCancelar
            // 
            this.btnCancelar.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancelar.Location = new System.Drawing.Point(302, 350);
            this.btnCancelar.Name = "btnCancelar";
            this.btnCancelar.Size = new System.Drawing.Size(129, 31);
            this.btnCancelar.TabIndex = 18;
            this.btnCancelar.Text = "Cancelar";
            this.btnCancelar.UseVisualStyleBackColor = true;
            this.btnCancelar.Click += new System.EventHandler(this.btnCancelar_Click);
            // 
            // lblSaltosTotal
            // 
            this.lblSaltosTotal.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblSaltosTotal.AutoSize = true;
            this.lblSaltosTotal.Location = new System.Drawing.Point(252, 29);
            this.lblSaltosTotal.Name = "lblSaltosTotal";
            this.lblSaltosTotal.Size = new System.Drawing.Size(13, 13);
            this.lblSaltosTotal.TabIndex = 17;
            this.lblSaltosTotal.Text = "0";
            // 
            // label46
            // 
            this.label46.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label46.AutoSize = true;
            this.label46.Location = new System.Drawing.Point(171, 29);
            this.label46.Name = "label46";
            this.label46.Size = new System.Drawing.Size(81, 13);
            this.label46.TabIndex = 16;
            this.label46.Text = "Total Registros:";
            // 
            // chkSelTodos
            // 
            this.chkSelTodos.AutoSize = true;
            this.chkSelTodos.Location = new System.Drawing.Point(7, 28);
            this.chkSelTodos.Name = "chkSelTodos";
            this.chkSelTodos.Size = new System.Drawing.Size(109, 17);
            this.chkSelTodos.TabIndex = 15;
            this.chkSelTodos.Text = "Selecionar Todos";
            this.chkSelTodos.UseVisualStyleBackColor = true;
            this.chkSelTodos.CheckedChanged += new System.EventHandler(this.chkSelTodos_CheckedChanged);
            // 
            // btnInutTodos
            // 
            this.btnInutTodos.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnInutTodos.Location = new System.Drawing.Point(167, 350);
            this.btnInutTodos.Name = "btnInutTodos";
            this.btnInutTodos.Size = new System.Drawing.Size(129, 31);
            this.btnInutTodos.TabIndex = 14;
            this.btnInutTodos.Text = "Inutilizar Selecionados";
            this.btnInutTodos.UseVisualStyleBackColor = true;
            this.btnInutTodos.Click += new System.EventHandler(this.btnInutTodos_Click);
            // 
            // dtgSaltos
            // 
            this.dtgSaltos.AllowUserToAddRows = false;
            this.dtgSaltos.AllowUserToDeleteRows = false;
            this.dtgSaltos.AllowUserToResizeColumns = false;
            this.dtgSaltos.AllowUserToResizeRows = false;
            this.dtgSaltos.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dtgSaltos.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dtgSaltos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dtgSaltos.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.chkSel,
            this.filiallacuna,
            this.caixalacuna,
            this.serielacuna,
            this.iniciolacuna,
            this.finallacuna,
            this.btnInutFaixa,
            this.nprot});
            this.dtgSaltos.Location = new System.Drawing.Point(7, 48);
            this.dtgSaltos.Name = "dtgSaltos";
            this.dtgSaltos.RowHeadersVisible = false;
            this.dtgSaltos.Size = new System.Drawing.Size(424, 294);
            this.dtgSaltos.TabIndex = 1;
            this.dtgSaltos.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dtgSaltos_CellContentClick);
            // 
            // chkSel
            // 
            this.chkSel.HeaderText = "Sel";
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
            this.btnInutFaixa.Text = "";
            // 
            // nprot
            // 
            this.nprot.HeaderText = "Protocolo";
            this.nprot.Name = "nprot";
            this.nprot.ReadOnly = true;
            this.nprot.Visible = false;
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(14, 404);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(437, 10);
            this.progressBar1.TabIndex = 8;
            // 
            // Inutilizacao
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(463, 416);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.grpSaltos);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Inutilizacao";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Inutilização XML";
            this.Load += new System.EventHandler(this.Inutilizacao_Load);
            this.grpSaltos.ResumeLayout(false);
            this.grpSaltos.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dtgSaltos)).EndInit();
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.GroupBox grpSaltos;
        private System.Windows.Forms.Label lblSaltosTotal;
        private System.Windows.Forms.Label label46;
        private System.Windows.Forms.CheckBox chkSelTodos;
        private System.Windows.Forms.Button btnInutTodos;
        private System.Windows.Forms.DataGridView dtgSaltos;
        private System.Windows.Forms.Button btnCancelar;
        private System.Windows.Forms.DataGridViewCheckBoxColumn chkSel;
        private System.Windows.Forms.DataGridViewTextBoxColumn filiallacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn caixalacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn serielacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn iniciolacuna;
        private System.Windows.Forms.DataGridViewTextBoxColumn finallacuna;
        private System.Windows.Forms.DataGridViewButtonColumn btnInutFaixa;
        private System.Windows.Forms.DataGridViewTextBoxColumn nprot;
        private System.Windows.Forms.ProgressBar progressBar1;
    }
}
