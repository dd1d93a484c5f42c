''' <summary>
''' Asks the operator for one value (NSU, authorization code, hour, installments, order number).
''' ENTER accepts the entry when it passes the rules set (AceitarVazio, AceitarZero,
''' AceitarSoNumeros); ESC gives back an empty RetornoDigitado.
''' </summary>
Public Class Coletar
    Inherits Form

    Public WithEvents txtInput As New TextBox
    Private ReadOnly lblDescricao As New Label

    Public Property AceitarVazio As Boolean
    Public Property AceitarZero As Boolean
    Public Property AceitarSoNumeros As Boolean = True
    Public Property RetornoDigitado As String = ""
    Public Property ValorInicial As String = ""

    Public Property TextoDescritivo As String
        Get
            Return lblDescricao.Text
        End Get
        Set(value As String)
            lblDescricao.Text = value
        End Set
    End Property

    Public Sub New()
        Me.KeyPreview = True
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(360, 90)
        lblDescricao.SetBounds(10, 10, 340, 24)
        txtInput.SetBounds(10, 44, 340, 24)
        Me.Controls.Add(lblDescricao)
        Me.Controls.Add(txtInput)
    End Sub

    Private Sub Coletar_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        txtInput.Text = ValorInicial
        txtInput.SelectAll()
        txtInput.Focus()
    End Sub

    ''' <summary>
    ''' True when the text may be taken under the rules set.
    ''' </summary>
    Public Function EntradaValida(texto As String) As Boolean
        If texto.Trim = "" Then Return AceitarVazio
        If AceitarSoNumeros AndAlso Not texto.Trim.All(AddressOf Char.IsDigit) Then Return False
        If Not AceitarZero AndAlso IsNumeric(texto) AndAlso Val(texto) = 0 Then Return False
        Return True
    End Function

    Private Sub Coletar_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If EntradaValida(txtInput.Text) Then
                RetornoDigitado = txtInput.Text.Trim
                Me.Close()
            Else
                Beep()
                txtInput.SelectAll()
            End If
        ElseIf e.KeyCode = Keys.Escape Then
            RetornoDigitado = ""
            Me.Close()
        End If
    End Sub
End Class
