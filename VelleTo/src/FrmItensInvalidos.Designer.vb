<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmItensInvalidos
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dtgItens = New System.Windows.Forms.DataGridView()
        Me.codbar = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.codloja = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.descricao = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblOpcao = New System.Windows.Forms.Label()
        CType(Me.dtgItens, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dtgItens
        '
        Me.dtgItens.AllowUserToAddRows = False
        Me.dtgItens.AllowUserToDeleteRows = False
        Me.dtgItens.AllowUserToResizeColumns = False
        Me.dtgItens.AllowUserToResizeRows = False
        Me.dtgItens.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Yellow
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dtgItens.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dtgItens.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dtgItens.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.codbar, Me.codloja, Me.descricao})
        Me.dtgItens.Location = New System.Drawing.Point(2, 3)
        Me.dtgItens.Name = "dtgItens"
        Me.dtgItens.ReadOnly = True
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Yellow
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dtgItens.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dtgItens.RowHeadersVisible = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Yellow
        Me.dtgItens.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dtgItens.Size = New System.Drawing.Size(758, 354)
        Me.dtgItens.TabIndex = 0
        '
        'codbar
        '
        Me.codbar.HeaderText = "Código Barras"
        Me.codbar.Name = "codbar"
        Me.codbar.ReadOnly = True
        Me.codbar.Width = 160
        '
        'codloja
        '
        Me.codloja.HeaderText = "Código Loja"
        Me.codloja.Name = "codloja"
        Me.codloja.ReadOnly = True
        Me.codloja.Width = 130
        '
        'descricao
        '
        Me.descricao.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.descricao.HeaderText = "Descrição"
        Me.descricao.Name = "descricao"
        Me.descricao.ReadOnly = True
        '
        'lblOpcao
        '
        Me.lblOpcao.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOpcao.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOpcao.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblOpcao.Location = New System.Drawing.Point(-2, 360)
        Me.lblOpcao.Name = "lblOpcao"
        Me.lblOpcao.Size = New System.Drawing.Size(762, 42)
        Me.lblOpcao.TabIndex = 2
        Me.lblOpcao.Text = "ENTRA / SAIR = CONTINUAR "
        Me.lblOpcao.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FrmItensInvalidos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(762, 400)
        Me.Controls.Add(Me.lblOpcao)
        Me.Controls.Add(Me.dtgItens)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmItensInvalidos"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Itens Inválidos"
        CType(Me.dtgItens, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dtgItens As System.Windows.Forms.DataGridView
    Friend WithEvents lblOpcao As System.Windows.Forms.Label
    Friend WithEvents codbar As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents codloja As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents descricao As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
