Imports VelleTo.LancPOS

''' <summary>
''' Card payments taken on a POS terminal on the day (clsLancPOS.Lancar_Dados_POS): the list of
''' sales still to be typed in; ENTER types the slip of the selected line, F2 cancels it, DEL
''' deletes it for typing anew, ESC closes.
''' </summary>
Public Class FrmPagamentosPOS
    Inherits Form

    Public WithEvents grdPOS As New DataGridView
    Public imgList As New ImageList
    Private ReadOnly lblTeclas As New Label
    Private _clsPluginPDV As Object
    Private _dataMov As String = ""

    Public Sub New()
        Me.Text = "Lançamento de Pagamentos POS"
        Me.KeyPreview = True
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(760, 400)
        grdPOS.SetBounds(8, 8, 744, 350)
        grdPOS.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grdPOS.AllowUserToAddRows = False
        grdPOS.ReadOnly = True
        grdPOS.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        For Each c In {"nrv", "caixa", "emissao", "valor", "finalizadora", "nsu", "codigo", "autorizacao", "status", "id", "parcelas"}
            grdPOS.Columns.Add(c, c)
        Next
        grdPOS.Columns("codigo").Visible = False
        grdPOS.Columns("status").Visible = False
        grdPOS.Columns("id").Visible = False
        grdPOS.Columns.Add(New DataGridViewImageColumn With {.Name = "tf", .HeaderText = "TF"})
        grdPOS.Columns.Add(New DataGridViewImageColumn With {.Name = "cancelado", .HeaderText = "Canc."})
        ' Image 0 marks a filled value, image 1 an empty one (blank placeholders).
        imgList.Images.Add(New Bitmap(16, 16))
        imgList.Images.Add(New Bitmap(16, 16))
        lblTeclas.SetBounds(8, 366, 744, 24)
        lblTeclas.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblTeclas.Text = "ENTRA = Digitar   F2 = Cancelar   DEL = Apagar   ESC = Sair"
        Me.Controls.Add(grdPOS)
        Me.Controls.Add(lblTeclas)
    End Sub

    Public Sub Informar_ClsPluginPDV(clsPluginPDV As Object, dataMov As String)
        _clsPluginPDV = clsPluginPDV
        _dataMov = dataMov
    End Sub

    Public Sub Carregar()
        Dim dt = clsLancPOS.Retornar_LancPOS_CFe(0, _dataMov)
        If dt IsNot Nothing Then clsLancPOS.Preencher_Grid_LancPOS(grdPOS, dt, imgList)
    End Sub

    Private Sub FrmPagamentosPOS_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Carregar()
    End Sub

    Private Sub FrmPagamentosPOS_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
            Return
        End If
        If grdPOS.CurrentRow Is Nothing Then Return
        Dim r = grdPOS.CurrentRow
        Dim nrv As Long = Val(r.Cells("nrv").Value)
        Dim caixa As Integer = Val(r.Cells("caixa").Value)
        Dim data As Date = CDate(r.Cells("emissao").Value)
        Dim valor As Decimal = CDec(r.Cells("valor").Value)
        Select Case e.KeyCode
            Case Keys.Enter
                e.SuppressKeyPress = True
                clsLancPOS.Digitar_POS(nrv, caixa, data, valor, valor, _clsPluginPDV, Val(r.Cells("codigo").Value), 1, 0, Val(r.Cells("id").Value))
            Case Keys.F2
                clsLancPOS.Cancelar_POS(Val(r.Cells("codigo").Value), nrv, caixa, data, _clsPluginPDV)
            Case Keys.Delete
                clsLancPOS.Apagar_POS(Val(r.Cells("codigo").Value))
            Case Else
                Return
        End Select
        Carregar()
    End Sub
End Class
