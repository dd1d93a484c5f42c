' Looks up a customer's open titles through clsWsPDV, shows them in FrmTitulosCliente and settles
' them through the web service. Both methods share the class-level strRetorno list:
' ConsultaTitulosCliente fills it and BaixaTitulosCliente serializes and sends it. A consultation
' must therefore run on the same instance before a settlement. Each method returns its titles as
' CRLF-separated lines of nine pipe-separated fields.
Imports VelleTo.RetornosWS
Imports VelleTo.clsPDV
Imports VelleTo.WSLinear.Entities
Imports Newtonsoft.Json

Imports VelleTo.mdlGeral
Public Class clsTitulosCliente

#Region "Métodos"

    ''' <summary>
    ''' Método de consulta de títulos do cliente selecionado
    ''' </summary>
    ''' <param name="lCodCliente">Código do Cliente</param>
    ''' <param name="sNomeCliente">Nome do Cliente</param>
    ''' <param name="objRet">Retorno em objeto json(retTitulosCliente)</param>
    ''' <returns></returns>
    Dim strRetorno As List(Of retWSTitulosCliente) = New List(Of retWSTitulosCliente)()

    ''' <summary>
    ''' Returns True only when the web-service call succeeds and the list is not Nothing; otherwise
    ''' the result keeps its default False. If the dialog is not confirmed, objRet still gets a
    ''' retTitulosCliente, with vlrPagamento left at 0 and strTitulos left empty.
    ''' </summary>
    Public Function ConsultaTitulosCliente(lCodCliente As Long, sNomeCliente As String, ByRef objRet As Object, ByRef strTitulos As String, Filial As Integer) As Boolean
        Dim objTitulos As Object
        Dim frmTitulos As New FrmTitulosCliente
        Dim retTitulos As New retTitulosCliente
        Dim clsWsPDV As New clsWsPDV
        Dim objPlugin As New clsPlugin
        objRet = Nothing
        strTitulos = ""
        Dim json As String
        ' Retorno de dados
        Try
            If clsWsPDV.WsLinearTitulosCliente(lCodCliente, Filial, strRetorno, "") Then
                frmTitulos.txtDataVencimento.Text = Format(Date.Now, "dd/MM/yyyy")
                frmTitulos.lblCliente.Text = Format(lCodCliente, "000000") & " - " & UCase(sNomeCliente)


                If Not strRetorno Is Nothing Then
                    ' The form receives the same list instance, so the loop below reads the
                    ' marcado values as they stand after the dialog closes.
                    frmTitulos.objTitulos = strRetorno
                    frmTitulos.ShowDialog()
                    frmTitulos.objTitulos = Nothing
                    If frmTitulos.bConfirmou Then
                        retTitulos.vlrPagamento = frmTitulos.vlrPagamento

                        If Not IsNothing(strRetorno) Then
                            For Each titulo As retWSTitulosCliente In strRetorno
                                If titulo.marcado = 1 Then
                                    ' Each title with marcado = 1 adds a line
                                    ' num|doc|emissao|vencreal|bruto|descontos|acrescimos|taxa|liquido.
                                    ' CRLF goes only before the second and later lines, so two
                                    ' marked titles give exactly one line break.
                                    strTitulos &= IIf(strTitulos <> "", vbCrLf, "") & "" & titulo.fn1_num & "" & "|" & "" & titulo.fn1_doc & "" & "|" & "" & titulo.fn1_emissao & "" & "|" & "" & titulo.fn1_vencreal & "" & "|" & "" & titulo.bruto & "" & "|" & "" & titulo.descontos & "" & "|" & "" & titulo.acrescimos & "" & "|" & "" & titulo.taxa & "" & "|" & "" & titulo.liquido & ""
                                End If
                            Next
                        End If
                    End If
                    objRet = retTitulos
                    ConsultaTitulosCliente = True
                End If

            End If
            clsWsPDV = Nothing
        Catch ex As Exception
            clsWsPDV = Nothing
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsTitulosCliente", "ConsultaTitulosCLiente", False, False, False)
            ConsultaTitulosCliente = False
        Finally
            frmTitulos.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Método utilizado para baixa de títulos de clientes selecionados
    ''' </summary>
    ''' <param name="lCodCliente"></param>
    ''' <param name="vlrPagamento"></param>
    ''' <returns></returns>
    Public Function BaixaTitulosCliente(lCodCliente As Long, vlrPagamento As Double, ByRef sRetorno As String, CodFinalizadora As Integer, Optional Caixa As Integer = 0, Optional OperadorID As Integer = 0) As Boolean
        Try
            Dim clsWsPDV As New clsWsPDV
            Dim aRetWs As New List(Of retWSTitulosCliente)

            Dim jsonTitulos As String = Newtonsoft.Json.JsonConvert.SerializeObject("")
            sRetorno = ""
            ' Sends the titles from the last ConsultaTitulosCliente on this instance, marcado
            ' flags included; with no prior consultation the list is empty.
            Dim lTitulos As String = Newtonsoft.Json.JsonConvert.SerializeObject(strRetorno)
            ' Only when this call succeeds is sRetorno built, in the same pipe format, from the
            ' titles returned in aRetWs, and True returned; any exception is logged and gives
            ' False.
            If clsWsPDV.WsLinearBaixarTitulos(lCodCliente, aRetWs, vlrPagamento, CodFinalizadora, lTitulos, Caixa, OperadorID) Then
                If Not IsNothing(aRetWs) Then

                    For Each titulo As retWSTitulosCliente In aRetWs
                        sRetorno = IIf(sRetorno <> "", sRetorno & vbCrLf, "") & "" & titulo.fn1_num & "" & "|" & "" & titulo.fn1_doc & "" & "|" & "" & titulo.fn1_emissao & "" & "|" & "" & titulo.fn1_vencreal & "" & "|" & "" & titulo.bruto & "" & "|" & "" & titulo.descontos & "" & "|" & "" & titulo.acrescimos & "" & "|" & "" & titulo.taxa & "" & "|" & "" & titulo.liquido & ""
                    Next
                End If
                BaixaTitulosCliente = True
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.StackTrace, "clsTitulosCliente", "BaixaTitulosCliente", False, False, False)
            BaixaTitulosCliente = False

        End Try
    End Function

#End Region
End Class
