' Three public functions build one parameter dictionary each and pass it to processarWS: sending
' an NFC-e XML, cancelling by key and protocol, and querying by key. The value under TipoArquivo
' selects the operation. Each function returns processarWS's Boolean, or logs the exception and
' returns False. ValidaRetornoWS then reads a status code and reason from a late-bound return
' object.
Imports System.Data.SqlClient
Imports LinearEstruturaXML.NFCe400

Partial Public Class clsNFCe

    ''' <summary>
    ''' Sends the document with TipoArquivo XML_NORMAL. It is the only request that adds DataMov.
    ''' ObjRetErr_Hum goes in the processarWS slot that the cancel request fills with strRetEv.
    ''' </summary>
    Public Function TransmitirNFCeWSLinear(strXMLEnvio As String, ByRef objRetorno As Object, ByRef StrXmlRet As String, ByRef strErros As String,
                                                Loja As Integer, caixa As Integer, clsEmp As Object, strXMLTagLinear As String, DataMov As String, ByRef ObjRetErr_Hum As Object, Optional ByRef RetornoWS As Object = Nothing) As Boolean
        Dim ret As Boolean

        Try

            Dim strEndpoint = LeINI("wslinear", "hostaddress", "", "")

            Dim objParams As New Dictionary(Of String, String)

            ' Every request adds the same key set, with unused keys as empty strings. Only
            ' TipoArquivo and the filled keys tell the requests apart.
            objParams.Add("XMLEnvio", strXMLEnvio)
            ' The "000" format pads to three digits: caixa 7 gives "007", while 1234 stays "1234".
            objParams.Add("Caixa", Format(caixa, "000"))
            ' The Integer is converted implicitly to a String, unpadded: Loja 5 becomes "5".
            objParams.Add("Loja", Loja)
            objParams.Add("XMLTagLinear", strXMLTagLinear)
            objParams.Add("TipoArquivo", "XML_NORMAL")

            objParams.Add("ChaveNFCe", "")

            objParams.Add("ProtocoloNFCe", "")
            objParams.Add("SerieNFCe", "")
            objParams.Add("Ano", "")
            objParams.Add("NumINI", "")
            objParams.Add("NumFIM", "")
            objParams.Add("MotivoInut", "")

            objParams.Add("DataMov", DataMov)

            ret = processarWS(objParams, objRetorno, strErros, StrXmlRet, ObjRetErr_Hum, RetornoWS)

            Return ret

        Catch ex As Exception
            ' Unlike the other two catch blocks, this one passes True as the fifth logging flag.
            Call CriarArquivoLog(ex.Message, NameOf(TransmitirNFCeWSLinear), NameOf(clsNFCe), False, True, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends only the access key and protocol, under TipoArquivo XML_CANCELARNFCE.
    ''' </summary>
    Public Function CancelarNFCeWSLinear(strChaveNFCe As String, ByVal strProtocolo As String, ByRef objRetorno As Object, ByRef StrXmlRet As String, ByRef strErros As String,
                                                Loja As Integer, caixa As Integer, clsEmp As Object, Optional ByRef strRetEv As Object = Nothing, Optional strLayoutNFCe As String = "4.00", Optional ByRef RetornoWS As Object = Nothing) As Boolean
        Try

            Dim strEndpoint = LeINI("wslinear", "hostaddress", "", "")

            Dim objParams As New Dictionary(Of String, String)

            objParams.Add("XMLEnvio", "")
            objParams.Add("Caixa", Format(caixa, "000"))
            objParams.Add("Loja", Loja)
            objParams.Add("XMLTagLinear", "")
            objParams.Add("TipoArquivo", "XML_CANCELARNFCE")

            objParams.Add("ChaveNFCe", strChaveNFCe)

            objParams.Add("ProtocoloNFCe", strProtocolo)
            objParams.Add("SerieNFCe", "")
            objParams.Add("Ano", "")
            objParams.Add("NumINI", "")
            objParams.Add("NumFIM", "")
            objParams.Add("MotivoInut", "")

            Return processarWS(objParams, objRetorno, strErros, StrXmlRet, strRetEv, RetornoWS)

        Catch ex As Exception
            Call CriarArquivoLog(ex.Message, NameOf(CancelarNFCeWSLinear), NameOf(clsNFCe), False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries by access key under XML_CONSULTACHAVE. It passes a literal "" for errors and Nothing
    ''' for the last two processarWS arguments, so only objRetorno and strRetXml reach the caller.
    ''' </summary>
    Public Function ConsultarChaveNFCeWSLinear(clsEmp As Object, ByRef objRetorno As Object, strChaveNFCe As String, Loja As Integer, caixa As Integer,
                                                   Optional ByRef strRetXml As String = "", Optional strLayoutNFCe As String = "4.00") As Boolean
        Dim strEndpoint = LeINI("wslinear", "hostaddress", "", "")

        Dim objParams As New Dictionary(Of String, String)

        Try

            objParams.Add("XMLEnvio", "")
            objParams.Add("Caixa", Format(caixa, "000"))
            objParams.Add("Loja", Loja)
            objParams.Add("XMLTagLinear", "")
            objParams.Add("TipoArquivo", "XML_CONSULTACHAVE")

            objParams.Add("ChaveNFCe", strChaveNFCe)

            objParams.Add("ProtocoloNFCe", "")
            objParams.Add("SerieNFCe", "")
            objParams.Add("Ano", "")
            objParams.Add("NumINI", "")
            objParams.Add("NumFIM", "")
            objParams.Add("MotivoInut", "")

            Return processarWS(objParams, objRetorno, "", strRetXml, Nothing, Nothing)

        Catch ex As Exception
            ' Failures here are logged and return False.
            Call CriarArquivoLog(ex.Message, NameOf(ConsultarChaveNFCeWSLinear), NameOf(clsNFCe), False, False, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Every member of strRetorno is late-bound, so a missing member raises an exception that lands
    ''' in the Catch.
    ''' </summary>
    Public Sub ValidaRetornoWS(strNFCeLayout As String, clsEmp As Object, strRetorno As Object, ByRef icStat As String, ByRef sxMotivo As String)
        Try

            ' Without a top-level cstat, icStat becomes "0" and the reason is taken if present.
            If strRetorno.cstat Is Nothing Then
                icStat = 0
                If strRetorno.xMotivo Is Nothing Then
                    sxMotivo = ""
                Else
                    sxMotivo = strRetorno.xmotivo.ToString
                End If
            Else
                ' For 104, the per-document status comes from protNFe.infProt: cstat 104 with
                ' infProt.cStat "100" yields icStat "100".
                If strRetorno.cstat = 104 Then '(lote processado)

                    icStat = Val(strRetorno.protNFe.infProt.cStat)
                    sxMotivo = strRetorno.protNFe.infProt.xmotivo.ToString

                Else
                    ' Val turns the code numeric and back into the String icStat: "225" gives
                    ' "225", and non-numeric text gives "0".
                    icStat = Val(strRetorno.cstat)
                    sxMotivo = strRetorno.xmotivo.ToString
                End If
            End If

            ' In VB, = treats Nothing and "" as equal, so a Nothing reason is normalized to "".
            If sxMotivo = vbNullString Then
                sxMotivo = ""
            End If

        Catch ex As Exception
            ' No value is returned; icStat and sxMotivo keep whatever was assigned before the
            ' failure.
            CriarLog(ex.Message, NameOf(clsNFCe), NameOf(ValidaRetornoWS), False, True, False)
        End Try
    End Sub
End Class
