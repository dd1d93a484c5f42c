Imports System.Xml
Imports ImpressoraNF

''' <summary>
''' Bematech NFC-e receipt: the worker of clsBematechNF.ImprimirXMLVenda. The printer itself is the
''' device stand-in ImpressoraNF.ImpressoraVirtual.
''' </summary>
Public Module mdlBematechNF

    ''' <summary>
    ''' params (List(Of String)): XML, via text, port, environment, reduced flag, layout version
    ''' [, product code kind]. Sets iRetTrImp to 1 when printed, 2 on error.
    ''' </summary>
    Public Sub ImprimirXMLNFCeBematech(params As Object)
        iRetTrImp = ImprimirCupom("Bematech", params)
    End Sub

    Friend Function ImprimirCupom(modelo As String, params As Object) As Integer
        Try
            Dim lst As List(Of String) = CType(params, List(Of String))
            ImpressoraVirtual.Abrir(modelo, lst(2))
            Dim reduzido As Boolean = lst.Count > 4 AndAlso lst(4) = "True"
            ImpressoraVirtual.Imprimir(modelo, MontarCupomNFCe(lst(0), lst(1), Val(lst(3)), reduzido))
            Dim qr As String = LerTag(lst(0), "qrCode")
            If qr <> "" Then ImpressoraVirtual.ImprimirQRCode(modelo, qr)
            ImpressoraVirtual.Cortar(modelo)
            ImpressoraVirtual.Fechar()
            Return 1
        Catch ex As Exception
            CriarArquivoLog("Erro ao imprimir NFC-e: " & ex.Message, modelo, "ImprimirCupom", False, False, False)
            Return 2
        End Try
    End Function

    Private Function LerTag(strXml As String, tag As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(strXml)
        Dim n = doc.SelectSingleNode("//*[local-name()='" & tag & "']")
        If n Is Nothing Then Return ""
        Return n.InnerText
    End Function

    ''' <summary>
    ''' Text of the NFC-e receipt (DANFE NFC-e) from the sale's XML: issuer, items (unless
    ''' reduced), total, payments, key and protocol.
    ''' </summary>
    Public Function MontarCupomNFCe(strXml As String, strTextoVias As String, iTpAmb As Integer, Optional bReduzido As Boolean = False) As String
        Dim doc As New XmlDocument
        doc.LoadXml(strXml)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("n", "http://www.portalfiscal.inf.br/nfe")
        Dim t As New Text.StringBuilder
        Dim v = Function(xp As String) As String
                    Dim n = doc.SelectSingleNode(xp, ns)
                    Return If(n Is Nothing, "", n.InnerText)
                End Function

        t.AppendLine(v("//n:emit/n:xNome"))
        t.AppendLine("CNPJ: " & v("//n:emit/n:CNPJ") & "  IE: " & v("//n:emit/n:IE"))
        t.AppendLine(v("//n:enderEmit/n:xLgr") & ", " & v("//n:enderEmit/n:nro") & " - " & v("//n:enderEmit/n:xMun") & "/" & v("//n:enderEmit/n:UF"))
        t.AppendLine("Documento Auxiliar da Nota Fiscal de Consumidor Eletrônica")
        If iTpAmb = 2 Then t.AppendLine("EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO - SEM VALOR FISCAL")
        If Not bReduzido Then
            For Each det As XmlNode In doc.SelectNodes("//n:det", ns)
                t.AppendLine(det.SelectSingleNode("n:prod/n:cProd", ns)?.InnerText & " " & det.SelectSingleNode("n:prod/n:xProd", ns)?.InnerText)
                t.AppendLine("   " & det.SelectSingleNode("n:prod/n:qCom", ns)?.InnerText & " " & det.SelectSingleNode("n:prod/n:uCom", ns)?.InnerText &
                             " x " & det.SelectSingleNode("n:prod/n:vUnCom", ns)?.InnerText & " = " & det.SelectSingleNode("n:prod/n:vProd", ns)?.InnerText)
            Next
        End If
        t.AppendLine("Qtde. total de itens: " & doc.SelectNodes("//n:det", ns).Count)
        t.AppendLine("Valor total R$: " & v("//n:ICMSTot/n:vNF"))
        For Each pag As XmlNode In doc.SelectNodes("//n:detPag", ns)
            t.AppendLine("Forma " & pag.SelectSingleNode("n:tPag", ns)?.InnerText & ": " & pag.SelectSingleNode("n:vPag", ns)?.InnerText)
        Next
        t.AppendLine("NFC-e nº " & v("//n:ide/n:nNF") & " Série " & v("//n:ide/n:serie") & " " & v("//n:ide/n:dhEmi"))
        t.AppendLine("Consulte pela Chave de Acesso em " & v("//n:urlChave"))
        Dim infNFe = doc.SelectSingleNode("//n:infNFe", ns)
        If infNFe IsNot Nothing AndAlso infNFe.Attributes("Id") IsNot Nothing Then t.AppendLine(Replace(infNFe.Attributes("Id").Value, "NFe", ""))
        If v("//n:infProt/n:nProt") <> "" Then t.AppendLine("Protocolo de autorização: " & v("//n:infProt/n:nProt") & " " & v("//n:infProt/n:dhRecbto"))
        If strTextoVias <> "" Then t.AppendLine(strTextoVias)
        Return t.ToString
    End Function

End Module
