<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMonitorNFCe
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
        Me.components = New System.ComponentModel.Container()
        Me.nTool = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.tTimerMonitor = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lstDebug = New System.Windows.Forms.ListBox()
        Me.lblCont = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'nTool
        '
        Me.nTool.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.nTool.BalloonTipText = "Monitorando Pasta de Contingência"
        Me.nTool.BalloonTipTitle = "ZenbeZo - Monitor NFCe"
        Me.nTool.Text = "ZenbeZo - Monitor de Contingência"
        '
        'tTimerMonitor
        '
        Me.tTimerMonitor.Interval = 1000
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lstDebug)
        Me.GroupBox1.Controls.Add(Me.lblCont)
        Me.GroupBox1.Location = New System.Drawing.Point(7, -1)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(371, 191)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'lstDebug
        '
        Me.lstDebug.FormattingEnabled = True
        Me.lstDebug.Location = New System.Drawing.Point(7, 34)
        Me.lstDebug.Name = "lstDebug"
        Me.lstDebug.Size = New System.Drawing.Size(358, 147)
        Me.lstDebug.TabIndex = 1
        '
        'lblCont
        '
        Me.lblCont.AutoSize = True
        Me.lblCont.ForeColor = System.Drawing.Color.Black
        Me.lblCont.Location = New System.Drawing.Point(8, 16)
        Me.lblCont.Name = "lblCont"
        Me.lblCont.Size = New System.Drawing.Size(53, 13)
        Me.lblCont.TabIndex = 0
        Me.lblCont.Text = "Contador:"
        '
        'FrmMonitorNFCe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 198)
        Me.Controls.Add(Me.GroupBox1)
        Me.ForeColor = System.Drawing.Color.Coral
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "FrmMonitorNFCe"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZenbeZo - Monitor de Contingência"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents nTool As NotifyIcon
    Friend WithEvents tTimerMonitor As Timer
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lblCont As Label
    Friend WithEvents lstDebug As ListBox
End Class
