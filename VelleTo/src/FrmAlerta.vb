Imports System.Drawing

Public Class FrmAlerta

    'Altera o formato da janela para Arredondar as laterais
    Dim iContTimer As Integer = 0
    Dim iTempoExibicao As Integer = 0
    ''' <summary>
    ''' TempoExibicao counts 500 ms ticks and the form closes on tick TempoExibicao + 1, so 10 gives
    ''' about 5.5 s and 0 or less closes on the first tick.
    ''' </summary>
    Public Function FrmAlerta_Valores(ByVal TextoProduto As String, ByVal TextoPreco As String, ByVal TextoPrecoVarejo As String, ByVal TempoExibicao As Integer, ByVal TextoUnidade As String) As Boolean

        Try

            lblProduto.Text = TextoProduto
            lblPreco.Text = TextoPreco
            iTempoExibicao = TempoExibicao
            lblPrecoVarejo.Text = TextoPrecoVarejo
            lblUn.Text = "Cada " & TextoUnidade

            tTimerAlerta.Enabled = True

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub tTimerPisca_Tick(sender As Object, e As EventArgs) Handles tTimerPisca.Tick


        ' tTimerPisca runs from creation at 500 ms, so the price shows and hides for half a second
        ' each.
        If lblPreco.Visible = True Then
            lblPreco.Visible = False
        Else
            lblPreco.Visible = True
        End If

    End Sub
    Private Sub tTimerAlerta_Tick(sender As Object, e As EventArgs) Handles tTimerAlerta.Tick

        ' Testing before the increment is what adds the extra tick.
        If iContTimer >= iTempoExibicao Then
            tTimerAlerta.Enabled = False
            Me.Close()
        End If

        iContTimer += 1


    End Sub
    ' 'estas linhas do código devem estar dentro do Windows.Forms.Form1'
    Private Declare Function CreateRoundRectRgn Lib "Gdi32" (ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer) As Integer
    '\/\/ FORM ALTERADO
    Private Sub FrmAlerta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim R As IntPtr
        Me.Refresh()
        ' The region is cut from the size at load, so a later resize keeps the old shape. Corners
        ' use 20 by 20 ellipses.
        R = CreateRoundRectRgn(0, 0, Me.Width, Me.Height, 20, 20)
        'O último parâmetro é o que define os 'graus' da borda.
        Me.Region = Region.FromHrgn(R)
        ' The form's Region keeps its own copy, so R is released here to avoid leaking the GDI
        ' handle.
        Me.Region.ReleaseHrgn(R)
        'Com as 4 linhas acima o formulário é arredondado.
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Refresh()

    End Sub

End Class
