<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class POS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstPOS = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPOS = New System.Windows.Forms.TextBox()
        Me.lblKeycode = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblPath)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(411, 49)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'lblPath
        '
        Me.lblPath.Location = New System.Drawing.Point(1, 14)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(403, 25)
        Me.lblPath.TabIndex = 1
        Me.lblPath.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblPath.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(39, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(332, 25)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Selecione o equipamento POS"
        '
        'lstPOS
        '
        Me.lstPOS.BackColor = System.Drawing.Color.Navy
        Me.lstPOS.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstPOS.ForeColor = System.Drawing.Color.Yellow
        Me.lstPOS.FormattingEnabled = True
        Me.lstPOS.ItemHeight = 25
        Me.lstPOS.Location = New System.Drawing.Point(6, 56)
        Me.lstPOS.Name = "lstPOS"
        Me.lstPOS.Size = New System.Drawing.Size(409, 279)
        Me.lstPOS.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(20, 381)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(380, 25)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Entra = Selecionar      Sair = Voltar"
        '
        'txtPOS
        '
        Me.txtPOS.BackColor = System.Drawing.Color.Navy
        Me.txtPOS.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPOS.ForeColor = System.Drawing.Color.Yellow
        Me.txtPOS.Location = New System.Drawing.Point(145, 341)
        Me.txtPOS.MaxLength = 3
        Me.txtPOS.Name = "txtPOS"
        Me.txtPOS.Size = New System.Drawing.Size(122, 31)
        Me.txtPOS.TabIndex = 0
        Me.txtPOS.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblKeycode
        '
        Me.lblKeycode.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblKeycode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblKeycode.Location = New System.Drawing.Point(273, 338)
        Me.lblKeycode.Name = "lblKeycode"
        Me.lblKeycode.Size = New System.Drawing.Size(142, 34)
        Me.lblKeycode.TabIndex = 3
        Me.lblKeycode.Text = "..."
        Me.lblKeycode.Visible = False
        '
        'POS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(421, 412)
        Me.Controls.Add(Me.lblKeycode)
        Me.Controls.Add(Me.txtPOS)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lstPOS)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "POS"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Selecione o equipamento POS"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lstPOS As ListBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtPOS As TextBox
    Friend WithEvents lblKeycode As Label
    Friend WithEvents lblPath As Label
End Class
