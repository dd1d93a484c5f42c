' Moves NFC-e contingency records between the point of sale and the clsWsPDV web service client,
' and rebuilds a contingency NFC-e XML under a new series and number. The two query functions
' fetch ret539Dados records and flatten them into CRLF-separated lines of pipe-delimited fields.
' ProcessarDados parses that same line format back into records and posts them as JSON, so the
' field order in all three must stay in step. RecriarXML539 reads identification values from one
' XML file by position, can take the next number from the local control tables, builds a new
' access key, rewrites the fields and re-signs the document. Exceptions end in a False return,
' logged through CriarLog or shown in a message box.
Imports System.Data.SQLite
Imports System.Xml.Serialization
Imports LinearEstruturaXML
Imports System.Xml
Imports VelleTo.Processamentos
Imports CydeRo.Entities
Imports System.Security.Cryptography.Pkcs
Imports CyteDor
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports VelleTo.RetornosWS

Namespace Processamentos
''' <summary>
''' Exposed to COM so callers outside .NET can exchange the pipe-delimited strings these methods
''' produce and accept.
''' </summary>
<ComClass()>
Public Class Contingencia539

    Dim strRetorno As List(Of ret539Dados) = New List(Of ret539Dados)

    ''' <summary>
    ''' Builds sRetorno with one line per record and 13 fields in a fixed order: loja, caixa, old
    ''' and new series, old and new number, rv, date as yyyy-MM-dd, old and new key, id, tipo_arq,
    ''' qtdRegs.
    ''' </summary>
    Public Function RetornarDados(filial As Integer, caixa As Integer, dataInicial As String, dataFinal As String,
                                  ByRef sRetorno As String) As Boolean
        Try

            Dim wsPDV As New clsWsPDV
            Dim retorno As Object
            Dim strRetorno As List(Of ret539Dados) = New List(Of ret539Dados)
            sRetorno = ""

            ' The service fills the local list; a truthy result with no records still returns
            ' True, leaving sRetorno empty.
            retorno = wsPDV.Contingencia539_RetornarDados(filial, caixa, dataInicial, dataFinal, strRetorno)
            If retorno Then
                If Not IsNothing(strRetorno) Then
                    For Each itm In strRetorno
                        ' A CRLF goes in only between lines, so two records give exactly one line
                        ' break and no trailing one.
                        sRetorno = (IIf(sRetorno <> "", sRetorno & vbCrLf, "") & itm.loja & "|" & itm.caixa & "|")
                        sRetorno = sRetorno & CStr(itm.serieAnterior) & "|" & CStr(itm.serieNova) & "|" & CStr(itm.numeroNFCeAnterior) & "|"
                        sRetorno = sRetorno & CStr(itm.numeroNFCeNova) & "|" & CStr(itm.rv) & "|" & Convert.ToDateTime(itm.data).ToString("yyyy-MM-dd") & "|" & CStr(itm.chaveNFeAnterior) & "|"
                        sRetorno = sRetorno & CStr(itm.chaveNFeNova) & "|" & CStr(itm.id) & "|" & CStr(itm.tipo_arq) & "|" & CStr(itm.qtdRegs)
                    Next
                End If
                Return True
            End If

            Return False

        Catch ex As Exception
            ' Any failure, including a record date that Convert.ToDateTime cannot parse, is logged
            ' and reported as False; sRetorno may then hold lines built before the failure.
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "Contingencia539", "RetornarDados", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as RetornarDados, but it calls the service overload that filters by a starting
    ''' date, an NFC-e number and a type.
    ''' </summary>
    Public Function RetornarDadosReg(filial As Integer, caixa As Integer, dataInicial As String, num_nfce As Long, tipo As Integer, ByRef sRetorno As String) As Boolean
        Try

            Dim wsPDV As New clsWsPDV
            Dim retorno As Object
            Dim strRetorno As List(Of ret539Dados) = New List(Of ret539Dados)
            sRetorno = ""

            retorno = wsPDV.Contingencia539_RetornarDados(filial, caixa, dataInicial, num_nfce, tipo, strRetorno)
            If retorno Then
                If Not IsNothing(strRetorno) Then
                    For Each itm In strRetorno
                        sRetorno = (IIf(sRetorno <> "", sRetorno & vbCrLf, "") & itm.loja & "|" & itm.caixa & "|")
                        sRetorno = sRetorno & CStr(itm.serieAnterior) & "|" & CStr(itm.serieNova) & "|" & CStr(itm.numeroNFCeAnterior) & "|"
                        sRetorno = sRetorno & CStr(itm.numeroNFCeNova) & "|" & CStr(itm.rv) & "|" & Convert.ToDateTime(itm.data).ToString("yyyy-MM-dd") & "|" & CStr(itm.chaveNFeAnterior) & "|"
                        ' Adds WsCstat as a 14th field. ProcessarDados reads only indexes 0 to 12,
                        ' so these lines can be passed back to it and the extra field is dropped.
                        sRetorno = sRetorno & CStr(itm.chaveNFeNova) & "|" & CStr(itm.id) & "|" & CStr(itm.tipo_arq) & "|" & CStr(itm.qtdRegs) & "|" & CStr(itm.WsCstat)
                    Next
                End If
                Return True
            End If

            Return False

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "Contingencia539", "RetornarDados", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses the format produced by RetornarDados: each CRLF-separated line becomes one
    ''' ret539Dados, and the whole list is sent as one JSON array.
    ''' </summary>
    Public Function ProcessarDados(listaNFCes As String, Optional removerRegistrosTabela As Boolean = True) As Boolean
        Try
            ' A null or empty list skips the block and reaches End Function without a Return, so
            ' the function yields its Boolean default, False.
            If Not String.IsNullOrEmpty(listaNFCes) Then
                Dim dados As String()
                Dim lista As List(Of ret539Dados) = New List(Of ret539Dados)
                Dim itm As ret539Dados
                Dim json As String
                ' Each line must have at least 13 fields. An empty line, such as one left by a
                ' trailing CRLF, splits into a single element, so reading index 1 throws and the
                ' whole batch fails.
                For Each reg In Split(listaNFCes, vbCrLf)
                    dados = Split(reg, "|")
                    itm = New ret539Dados
                    itm.loja = dados(0)
                    itm.caixa = dados(1)
                    itm.serieAnterior = dados(2)
                    itm.serieNova = dados(3)
                    itm.numeroNFCeAnterior = dados(4)
                    itm.numeroNFCeNova = dados(5)
                    itm.rv = dados(6)
                    ' Rebuilds the date text so both yyyy-MM-dd and other formats that
                    ' Convert.ToDateTime accepts reach the service as yyyy-MM-dd.
                    itm.data = Convert.ToDateTime(dados(7)).ToString("yyyy-MM-dd")
                    itm.chaveNFeAnterior = dados(8)
                    itm.chaveNFeNova = dados(9)
                    itm.id = dados(10)
                    itm.tipo_arq = dados(11)
                    itm.qtdRegs = dados(12)
                    lista.Add(itm)
                Next
                ' The list is serialized and sent only after every line has parsed, so one bad
                ' line means nothing is sent.
                json = JsonConvert.SerializeObject(lista)

                Dim retorno As Boolean
                Dim wsPDV As New clsWsPDV
                ' The service's result becomes this function's result; removerRegistrosTabela is
                ' passed through unchanged.
                retorno = wsPDV.Contingencia539_ProcessarDados(json, removerRegistrosTabela)
                Return retorno
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "Contingencia539", "ProcessarDados", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the signing call succeeds. Num_NFceNovo is ByVal, so a number chosen
    ''' from the control tables changes the key and the XML but is not handed back to the caller.
    ''' </summary>
    Public Function RecriarXML539(tipoOrigem As Integer, clsEmp As Object, caminhoArquivo As String, caixa As Integer, versao_layoutNFCe As String,
                                  ByRef strErros As String, ByRef retXML As String, cnTmp As Object, Num_NFceNovo As Long,
                                   iSerieNova As Integer, ByRef chaveNFeNova As String, Optional iTPEmiss As Integer = 9) As Boolean
        Try
            Dim cNF As String, dataEmissao As String = "", cUF As Integer, tpEmiss As Integer, cNov As Long
            Dim xmlDoc As New XmlDocument, lote As New XmlDocument, aut As New XmlDocument, cancela As New XmlDocument
            Dim cNFe As New clsNFCe, listDoc As New XmlDocument, colNFCe As New Collection, xmlAux As New XmlDocument
            Dim strTxt As String
            Dim rsNum As New Object, rsFaixa As New Object
            Dim caminhoPasta As Object, caminhoDestino As String
            retXML = "" : strErros = "" : chaveNFeNova = ""

            ' An empty layout version is treated as 4.00; any version other than 3.10 or 4.00 ends
            ' the function with False and no error text.
            If String.IsNullOrEmpty(versao_layoutNFCe) Then
                versao_layoutNFCe = "4.00"
            End If

            listDoc.Load(caminhoArquivo)

            ' Keeps only the first child of the first NFe element and wraps it in a bare NFe root.
            strTxt = (listDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).OuterXml)
            strTxt = "<NFe>" & strTxt & "</NFe>"
            ' Removing the default namespaces lets the unprefixed tag lookups and the //Signature
            ' XPath match the elements.
            strTxt = Replace(strTxt, "xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strTxt = Replace(strTxt, "xmlns=""http://www.w3.org/2000/09/xmldsig#""", "")
            xmlDoc.LoadXml(strTxt)

            Dim node As XmlNode

            node = xmlDoc.SelectSingleNode("//Signature")

            Dim Id As String, Num_NFCeAnterior As Long

            Id = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText

            ' Values are read by child position under the first child of that element. The 3.10
            ' positions for the number and the date are one higher than in 4.00.
            Select Case versao_layoutNFCe
                Case "3.10"
                    tpEmiss = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                    Num_NFCeAnterior = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
                    cNF = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(1).InnerText
                    cUF = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(0).InnerText
                    dataEmissao = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText
                Case "4.00"
                    tpEmiss = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(4).InnerText
                    Num_NFCeAnterior = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(5).InnerText
                    cNF = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(1).InnerText
                    cUF = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(0).InnerText
                    dataEmissao = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
                Case Else
                    Exit Function
            End Select

            ' Keeps the first ten characters, the date part of the timestamp, and reformats them
            ' as dd/MM/yyyy for the key generator.
            dataEmissao = Format(CDate(Mid(dataEmissao, 1, 10)), "dd/MM/yyyy")

            ' For tipoOrigem 0 the number comes from ctrl_num joined to this caixa's active range
            ' (status 1); other values keep the caller's Num_NFceNovo.
            If tipoOrigem = 0 Then
                Try
                    cSql = "select cn.num_nf, cn.serie, cn.caixa, cf.final from ctrl_num cn left join ctrl_faixa cf where cf.serie = cn.serie and cf.caixa = cn.caixa and cf.status = 1 and cf.caixa = " & caixa & " and cn.caixa = " & caixa
                    rsNum = cnTmp.openrecordset(cSql)
                    If rsNum.RecordCount = 0 Then
                        MessageBox.Show("Não foi possível encontrar número de NF na tabela CTRL_NUM do cfe.db3. Verifique!")
                        rsNum = Nothing
                        Exit Function
                    End If
                    ' When the current number is past the active range's final, the lookup moves
                    ' to the reserve range (status 0). If that range is missing too, the user is
                    ' told to request a new range and the function returns False.
                    If rsNum("num_nf").value > rsNum("final").value Then
                        cSql = "select cn.num_nf, cn.serie, cn.caixa, cf.final from ctrl_num cn left join ctrl_faixa cf where cf.serie = cn.serie and cf.caixa = cn.caixa and cf.status = 0 and cf.caixa = " & caixa & " and cn.caixa = " & caixa
                        rsFaixa = cnTmp.openrecordset(cSql)
                        If rsFaixa.RecordCount = 0 Then
                            MessageBox.Show("Não há mais número disponível na Faixa de Reserva. Solicite nova Faixa no SG. Os arquivos que foram processados estão na pasta " & caminhoPasta & "\ArquivosGerados\Processamento539\" & Format(Now.Day, "00") & "-" & Format(Now.Month, "00") & "-" & Format(Now.Year, "00") & vbCrLf & vbCrLf & "Os arquivos originais processados foram movidos para: " & caminhoDestino & "\xml_Cont_Invalida")
                            rsFaixa = Nothing
                            Exit Function
                        End If
                        Num_NFceNovo = rsFaixa("num_nf").value
                        rsFaixa = Nothing
                    Else
                        Num_NFceNovo = rsNum("num_nf").value
                    End If
                    rsNum = Nothing
                Catch ex As Exception
                    MessageBox.Show("Não foi possível encontrar número de NF na tabela CTRL_NUM do cfe.db3. Verfique!")
                    Exit Function
                End Try
            End If

            'Nova Chave
            chaveNFeNova = ""
            ' Builds the new key with model 65, the new series, the chosen number and iTPEmiss (9
            ' unless given), plus the cNF and date read from the original.
            chaveNFeNova = cNFe.GerarChaveNFe(cUF, clsEmp.CNPJ, 65, iSerieNova, Num_NFceNovo, iTPEmiss, cNF, cNov, dataEmissao)

            Dim noAux As XmlNode
            noAux = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0)
            ' The first attribute of the first child of NFe is replaced with "NFe" followed by the
            ' new key, keeping it consistent with the rewritten fields below.
            xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(0).InnerText = "NFe" & chaveNFeNova
            ' Writes the new series, number and emission type, and cNov as it stands after the key
            ' call, at the same layout-specific positions used for reading.
            Select Case versao_layoutNFCe
                Case "3.10"
                    noAux.ChildNodes(5).InnerText = iSerieNova
                    noAux.ChildNodes(6).InnerText = Num_NFceNovo
                    noAux.ChildNodes(12).InnerText = iTPEmiss
                    noAux.ChildNodes(13).InnerText = cNov
                Case "4.00"
                    noAux.ChildNodes(4).InnerText = iSerieNova
                    noAux.ChildNodes(5).InnerText = Num_NFceNovo
                    noAux.ChildNodes(11).InnerText = iTPEmiss
                    noAux.ChildNodes(12).InnerText = cNov
            End Select
            noAux = Nothing

            ' Any Signature found before the edits is removed so that only the new signature from
            ' the signing call remains.
            If node IsNot Nothing Then
                xmlDoc.GetElementsByTagName("NFe").Item(0).RemoveChild(node)
            End If

            ' The rebuilt XML is signed and validated; strErros and retXML are passed to that
            ' call.
            Dim retorno As Boolean = cNFe.AssinarValidar(xmlDoc.InnerXml, strErros, retXML, clsEmp, False, False)
            If retorno Then
                RecriarXML539 = True
            Else
                RecriarXML539 = False
            End If

        Catch ex As Exception
            ' strErros gets the message and stack trace, so callers still see the failure reason
            ' after the False return.
            strErros = "Erro: " & ex.Message & " / " & ex.StackTrace
            CriarLog(strErros, "Contingencia539", "RecriarXML539", False, True, False)
            RecriarXML539 = False
            Exit Function
        End Try
    End Function

End Class


End Namespace
