''' <summary>
''' Progress window shown while the contingency and pending folders are sent: file count
''' (prgFiles) and the current step (lblInfo).
''' </summary>
Public Class FrmContingencias
    Inherits Form

    Public prgFiles As New ProgressBar
    Public lblInfo As New Label

    Public Sub New()
        Me.Text = "Transmitindo NFC-e"
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(420, 70)
        lblInfo.SetBounds(10, 8, 400, 20)
        prgFiles.SetBounds(10, 36, 400, 22)
        Me.Controls.Add(lblInfo)
        Me.Controls.Add(prgFiles)
    End Sub
End Class
