''' <summary>
''' Message box of the till (clsPlugin.MsgBox): the message, the keys line; ENTER confirms
''' (EscolheuEntra) and ESC cancels.
''' </summary>
Public Class FrmMsg
    Inherits Form

    Public WithEvents lblMensagem As New Label
    Public WithEvents lblOpcao As New Label
    Public EscolheuEntra As Boolean

    Public Sub New()
        Me.KeyPreview = True
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(520, 200)
        lblMensagem.SetBounds(10, 10, 500, 140)
        lblMensagem.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblOpcao.SetBounds(10, 160, 500, 30)
        lblOpcao.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblOpcao.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblMensagem)
        Me.Controls.Add(lblOpcao)
    End Sub

    Private Sub FrmMsg_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            EscolheuEntra = True
            Me.Close()
        ElseIf e.KeyCode = Keys.Escape Then
            EscolheuEntra = False
            Me.Close()
        End If
    End Sub
End Class
