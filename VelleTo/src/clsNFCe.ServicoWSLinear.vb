' Exchanges fiscal XML documents with a remote web service whose host address comes from an INI
' setting. EnviarArquivoWS scans a folder and turns each readable file into a string dictionary.
' It posts each one as JSON and deletes the files the service acknowledges with OK. A file that
' fails to parse gets one repair pass through tratarCaractereXML, and if it fails again it is
' moved to an Erros subfolder. The inutilization, status and sign/validate entry points each build
' a fixed key set tagged with a TipoArquivo code and hand it to processarWS, which posts it, maps
' transport outcomes to cStat codes and deserializes the returned XML into the type chosen by that
' code.
Imports System.Text
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Status
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class clsNFCe

    ''' <summary>
    ''' Returns True only when IsConnected accepts the host. A blank or whitespace-only argument
    ''' falls back to a fixed default host. If anything throws, the error is logged and the function
    ''' ends without a Return, so it yields False.
    ''' </summary>
    Function ConexaoNET(Optional sEndereco As String = "") As Boolean
        Try
            If Trim(sEndereco) = "" Then
                sEndereco = "8.8.8.8"
            End If
            If IsConnected(sEndereco) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, True, False)
        End Try
    End Function

    ''' <summary>
    ''' Always returns an empty string, so callers learn the outcome only through file deletions,
    ''' file moves and the log. The work runs in two phases: every file matching FiltroTipo is
    ''' parsed first, and only afterwards are the collected payloads uploaded one at a time.
    ''' </summary>
    Function EnviarArquivoWS(strPastaCont As String, hostAddress As String, Loja As Integer, tipoArquivo As String, caixa As Integer, Optional FiltroTipo As String = "*")
        Try
            CriarArquivoLog("EnviarArquivoWS: " & strPastaCont, "", "", False, False, False)
            If Not String.IsNullOrEmpty(strPastaCont) Then
                Dim arquivos As String() = Directory.GetFiles(strPastaCont, FiltroTipo)
                Dim versao As String
                Dim xDataXML As String = ""
                Dim iLaco As Integer = 0
                ' retList and arquivosLidos are appended together and only on success, so index i
                ' in one always matches index i in the other. The upload loop relies on this
                ' through iLaco.
                Dim retList As New List(Of Dictionary(Of String, String))
                Dim arquivosLidos As New List(Of String)
                For Each element As String In arquivos
                    Dim retDictionary As New Dictionary(Of String, String)
                    Dim doc As New XmlDocument
                    Dim bTratado As Boolean = False
                    ' Each file is attempted at most twice. A load or extraction failure triggers
                    ' one repair, bTratado then blocks a second repair, and the retry either
                    ' succeeds or the file is moved aside.
                    While True
                        Try
                            ' The file is loaded as XML for every TipoArquivo, so even files whose
                            ' raw text is sent must be well-formed XML to be accepted.
                            doc.Load(element.ToString)

                            retDictionary.Add("NomeArq", Path.GetFileName(element))
                            ' The store number is padded to three digits, e.g. 7 becomes "007".
                            retDictionary.Add("loja", Format(Loja, "000"))
                            retDictionary.Add("caixa", caixa)
                            retDictionary.Add("TipoArquivo", tipoArquivo)
                            ' For contingency and pending XML, the payload and status fields are
                            ' extracted from the document. Other types send the raw file text with
                            ' empty status fields.
                            If tipoArquivo = "XML_CONT" Or tipoArquivo = "XML_PEND" Then

                                ' Mid from Len-2 for 3 characters takes the last three characters
                                ' of the path, e.g. "a.xml" (length 5) gives Mid(...,3,3) = "xml".
                                ' Only .xml paths without -CANC- or -INUT- are reduced to their
                                ' first NFe element; cancellation and inutilization files keep the
                                ' whole document.
                                If LCase(Mid(element.ToString, Len(element.ToString) - 2, 3)) = "xml" And element.ToString.IndexOf("-CANC-") = -1 And element.ToString.IndexOf("-INUT-") = -1 Then
                                    retDictionary.Add("conteudo", "<NFe>" & doc.GetElementsByTagName("NFe").Item(0).InnerXml & "</NFe>")
                                Else
                                    retDictionary.Add("conteudo", doc.InnerXml)
                                End If
                                ' Each DadosNFCe child is read by position: 0 is the status, 1 the
                                ' reason and 2 the movement date. A missing element or child falls
                                ' back to "0" or an empty string instead of rejecting the file.
                                Try
                                    retDictionary.Add("cStat", doc.GetElementsByTagName("DadosNFCe").Item(0).ChildNodes(0).InnerText)
                                Catch ex As Exception
                                    retDictionary.Add("cStat", "0")
                                End Try
                                Try
                                    retDictionary.Add("xMotivo", doc.GetElementsByTagName("DadosNFCe").Item(0).ChildNodes(1).InnerText)
                                Catch ex As Exception
                                    retDictionary.Add("xMotivo", "")
                                End Try
                                Try
                                    retDictionary.Add("DataMov", doc.GetElementsByTagName("DadosNFCe").Item(0).ChildNodes(2).InnerText)
                                Catch ex As Exception
                                    retDictionary.Add("DataMov", "")
                                End Try
                                Try
                                    ' InnerXml drops the outer tag, so the block is wrapped in
                                    ' DadosLinear again before sending.
                                    retDictionary.Add("DadosLinear", "<DadosLinear>" & doc.GetElementsByTagName("DadosLinear").Item(0).InnerXml & "</DadosLinear>")
                                Catch ex As Exception
                                    retDictionary.Add("DadosLinear", "")
                                End Try
                            Else
                                ' The file is read again as text so the content is sent exactly as
                                ' stored, not as re-serialized by XmlDocument.
                                Using Arq As New StreamReader(element)
                                    retDictionary.Add("conteudo", Arq.ReadToEnd)
                                End Using
                                retDictionary.Add("cstat", "")
                                retDictionary.Add("xmotivo", "")
                            End If


                            ' The same name test decides how dataxml is built. Every other file is
                            ' stamped with the current local time instead.
                            If LCase(Mid(element.ToString, Len(element.ToString) - 2, 3)) = "xml" And element.ToString.IndexOf("-CANC-") = -1 And element.ToString.IndexOf("-INUT-") = -1 Then

                                ' The layout version is the second attribute of the NFe's first
                                ' child. It selects which child of that node's first element holds
                                ' the issue date-time: index 7 for 3.10 and index 6 for 4.00. For
                                ' any other version, xDataXML keeps whatever value it already
                                ' holds.
                                versao = doc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes.Item(1).InnerText
                                Select Case versao
                                    Case "3.10"
                                        xDataXML = doc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(7).InnerText
                                    Case "4.00"
                                        xDataXML = doc.GetElementsByTagName("NFe").Item(0).ChildNodes(0).ChildNodes(0).ChildNodes(6).InnerText
                                End Select
                                ' Keeps characters 1-10 and 12-19 joined by a space, dropping
                                ' character 11 and anything after position 19. For example, a
                                ' value shaped like yyyy-MM-ddTHH:mm:ss-03:00 becomes yyyy-MM-dd
                                ' HH:mm:ss.
                                retDictionary.Add("dataxml", Mid(xDataXML, 1, 10) & " " & Mid(xDataXML, 12, 8))

                            Else
                                xDataXML = Now.ToString
                                retDictionary.Add("dataxml", xDataXML)
                            End If

                            retList.Add(retDictionary)
                            arquivosLidos.Add(element)
                            Exit While
                        Catch ex As Exception
                            ' OrElse short-circuits, so once bTratado is set no second repair is
                            ' tried. A failed or empty repair moves the file into an Erros
                            ' subfolder, creating the folder if it is absent.
                            If bTratado OrElse tratarCaractereXML(element.ToString, Path.GetFileName(element)) = False Then
                                If Dir(strPastaCont & "\Erros", FileAttribute.Directory) = "" Then
                                    MkDir(strPastaCont & "\Erros")
                                End If
                                System.IO.File.Move(element.ToString, strPastaCont & "\Erros\" & Path.GetFileName(element))
                                CriarArquivoLog("Arquivo incorreto. Movido para Pasta Erros - Arquivo: " & Path.GetFileName(element), "", "", False, False, False)
                            Else
                                bTratado = True
                                ' Cleared because keys added before the failure would make Add
                                ' throw on the retry.
                                retDictionary.Clear()
                                Continue While
                            End If
                            Exit While
                        End Try
                    End While
                Next


                ' Each dictionary is posted separately as a JSON object to the upload endpoint.
                For Each strJson As Dictionary(Of String, String) In retList

                    Dim json = JsonConvert.SerializeObject(strJson)
                    Dim rBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
                    Dim urlAddress As String = String.Format("{0}/api/TranspFileAsJSon/upload", hostAddress)

                    Dim bytesSent As Integer = 0
                    Dim rXMLMot As String
                    ' Surrounding whitespace and every double quote are stripped, so a JSON string
                    ' reply such as "OK" compares equal to OK.
                    rXMLMot = SendRequest(New Uri(urlAddress), rBytes, "application/json", "POST", "", bytesSent).Trim().Replace("""", "")


                    Dim rXML As String = rXMLMot
                    ' An empty reply leaves the file in place for a later run. OK deletes the
                    ' source file, ERRO logs it and keeps it, and any other reply is ignored.
                    If rXML = "" Then
                    Else
                        If rXML = "OK" Then
                            System.IO.File.Delete(arquivosLidos(iLaco))
                        ElseIf rXML = "ERRO" Then
                            CriarLog("Atenção, ocorreu um erro ao tentar transmitir o arquivo " & arquivosLidos(iLaco), "", "", False, False, False)
                        End If
                    End If

                    ' Advanced for every payload, whatever the reply, to stay aligned with
                    ' arquivosLidos.
                    iLaco = iLaco + 1
                Next
            End If

            Return ""
        Catch ex As Exception
            CriarArquivoLog(ex.Message & " \\ " & ex.StackTrace, "EnviarArquivoWS", "clsNFCe", False, False, False)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the rewritten text is non-empty, which tells the caller a retry is
    ''' worthwhile. A read or write failure is logged and returns False.
    ''' </summary>
    Private Function tratarCaractereXML(nPathFile As String, nFileName As String) As Boolean
        Try
            Dim strXml As String
            ' The line count is taken first so the loop knows how many reads to make. A ReadLine
            ' past the end returns Nothing, which adds nothing to the concatenation.
            Dim iNroLinhas As Integer = File.ReadLines(nPathFile).Count
            Dim arq As StreamReader = File.OpenText(nPathFile)

            For i As Integer = 0 To iNroLinhas
                ' Lines are joined without separators, so the rewritten file becomes a single
                ' line.
                strXml = strXml & arq.ReadLine
            Next

            ' Each occurrence of the character in this literal is replaced with a space.
            strXml = strXml.Replace("�", " ")

            Call arq.Close()

            Dim objWriter As IO.StreamWriter

            ' False overwrites the original file rather than appending to it.
            objWriter = My.Computer.FileSystem.OpenTextFileWriter(nPathFile, False)
            objWriter.WriteLine(strXml)
            objWriter.Close()

            If strXml = "" Then tratarCaractereXML = False Else tratarCaractereXML = True

            CriarArquivoLog("Tratado caracter inválido - Arquivo: " & nFileName, "", "", False, False, False)

        Catch ex As Exception
            CriarArquivoLog(ex.Message & " \\ " & ex.StackTrace, "processarWS", "clsNFCe", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the service's TipoRetorno is "1"; objRetorno and the optional ByRef
    ''' outputs carry the details. An exception is logged and the function ends without a Return,
    ''' giving False.
    ''' </summary>
    Private Function processarWS(data As Dictionary(Of String, String), ByRef objRetorno As Object, Optional ByRef strErros As String = "", Optional ByRef RetXML As String = "", Optional ByRef strRetEv As Object = Nothing, Optional ByRef RetornoWS As Object = Nothing) As Boolean
        Try
            Dim retWs As VelleTo.RetornosWS.retWsLinear
            Dim bytesSent As Integer
            Dim strReturn As String
            ' The host is read from the hostaddress key of the wslinear INI section on every call.
            Dim hostAddress As String = LeINI("wslinear", "hostaddress", "", "")
            Dim json = JsonConvert.SerializeObject(data)
            Dim rBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
            Dim urlAddress As String = String.Format("{0}/api/WsNFCe/upload", hostAddress)
            CriarArquivoLog("Enviar arquivo para URL: " & urlAddress, "", "", False, False, False)
            ' SendRequest reports through bytesSent as well as through its return value. The
            ' values 2, 19, 20, 7 and 14 are translated below into fixed cStat codes.
            strReturn = SendRequest(New Uri(urlAddress), rBytes, "application/json", "POST", "", bytesSent)
            If Not String.IsNullOrEmpty(strReturn) Then
                CriarLog("Retorno WSLinear: " & strReturn, "clsNFCe", "processarWS", False, False, False)
            Else
                CriarLog("Sem resposta do WSLinear", "clsNFCe", "processarWS", False, False, False)
            End If

            ' A Nothing result is replaced by an empty instance so that later member reads don't
            ' fail.
            retWs = JsonConvert.DeserializeObject(Of VelleTo.RetornosWS.retWsLinear)(strReturn.ToString)
            If retWs Is Nothing Then
                retWs = New VelleTo.RetornosWS.retWsLinear
            End If
            ' For these outcomes, objRetorno becomes a new retEnviNFe whatever operation was
            ' requested, with TipoRetorno 0 so the call returns False. For example, bytesSent 7
            ' gives cStat 9006 with the database message.
            If bytesSent = 2 Or bytesSent = 19 Or bytesSent = 20 Then
                objRetorno = New retEnviNFe
                retWs.TipoRetorno = 0
                retWs.Erros = "Contingencia - ZenbeZo falha na comunicação com WSLinear"
                objRetorno.cStat = 9011 'Erro ao conectar com o wslinear
                objRetorno.xMotivo = retWs.Erros
                CriarLog(objRetorno.cStat & " - " & objRetorno.xMotivo, "clsNFCe", "processarWS", False, False, False)
            ElseIf bytesSent = 7 Then
                objRetorno = New retEnviNFe
                retWs.TipoRetorno = 0
                retWs.Erros = "Não foi possível se conectar com o banco de dados do retaguarda"
                objRetorno.cStat = 9006
                objRetorno.xMotivo = retWs.Erros
                CriarLog(objRetorno.cStat & " - " & objRetorno.xMotivo, "clsNFCe", "processarWS", False, False, False)
            ElseIf bytesSent = 14 Then
                objRetorno = New retEnviNFe
                retWs.TipoRetorno = 0
                retWs.Erros = "Contingencia - ZenbeZo sem comunicação com WSLinear"
                objRetorno.cStat = 9013 'Erro ao conectar com o wslinear
                objRetorno.xMotivo = retWs.Erros
                CriarLog(objRetorno.cStat & " - " & objRetorno.xMotivo, "clsNFCe", "processarWS", False, False, False)
            End If
            If Not String.IsNullOrEmpty(retWs.Erros) Then
                CriarLog(retWs.Erros, "clsNFCe", "processarWS", False, False, False)
            End If
            ' With no error text and no reply body, the call logs its own message and fails,
            ' leaving objRetorno unchanged.
            If String.IsNullOrEmpty(retWs.Erros) And String.IsNullOrEmpty(strReturn) Then
                retWs = New VelleTo.RetornosWS.retWsLinear
                retWs.TipoRetorno = 2
                CriarLog("Sem resposta do WSLinear ou tempo excedido.", "clsNFCe", "processarWS", False, False, False)
                Return False
            End If


            ' The returned XML and error text are copied to the caller before any deserialization,
            ' so they arrive even if the call then fails.
            RetXML = retWs.RetXML
            strErros = retWs.Erros


            ' The returned XML is deserialized into the type matching the request's TipoArquivo. A
            ' code that matches no case leaves objRetorno as it was.
            If Not String.IsNullOrEmpty(retWs.XmlRetorno) Then
                Select Case data("TipoArquivo")
                    Case "XML_ASSINARVALIADAR"
                    Case "XML_STATUSWS"
                        CriarArquivoLog("Deserializar xml", "", "", False, False, False)
                        ' The retConsSitNFe instance is immediately replaced by the deserialized
                        ' retConsStatServ.
                        objRetorno = New retConsSitNFe
                        objRetorno = NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of retConsStatServ)(retWs.XmlRetorno)
                        CriarArquivoLog(retWs.XmlRetorno, "", "", False, False, False)
                    Case "XML_CONSULTACHAVE"
                        objRetorno = NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of retConsSitNFe)(retWs.XmlRetorno)
                    Case "XML_NORMAL"
                        objRetorno = New retEnviNFe()
                        objRetorno = NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of retEnviNFe)(retWs.XmlRetorno)
                        ' For a normal emission, strRetEv receives a new result object that
                        ' carries only the contingency flag, the user-facing message, the block
                        ' date and the warning-days count from the reply.
                        strRetEv = New VelleTo.RetornosWS.retWsLinear()
                        strRetEv.GerarContingencia = retWs.GerarContingencia
                        strRetEv.MensagemHumanizada = retWs.MensagemHumanizada
                        strRetEv.DataBloqueio = retWs.DataBloqueio
                        strRetEv.DiasAviso = retWs.DiasAviso
                    Case "XML_CANCELARNFCE"
                        objRetorno = New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento
                        ' If the reply cannot be read as an event response, the event info is
                        ' parsed again and the main XML is read as a situation query result
                        ' instead.
                        Try
                            strRetEv = (NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoRet)(retWs.strXmlRetEv))
                            objRetorno = (NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento)(retWs.XmlRetorno))
                        Catch ex As Exception
                            strRetEv = (NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoRet)(retWs.strXmlRetEv))
                            objRetorno = (NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe)(retWs.XmlRetorno))
                        End Try
                    Case "XML_INUTILIZARNFCE"
                        objRetorno = New LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe
                        objRetorno = (NFeLib.Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe)(retWs.XmlRetorno))
                End Select

            Else
                ' Error text without returned XML forces TipoRetorno to "0", so the call reports
                ' failure.
                If Not String.IsNullOrEmpty(strErros) Then
                    retWs.TipoRetorno = "0"
                End If
            End If

            ' Only "1" means success. "0" and "2" fail, and any other value is logged before
            ' failing.
            Select Case retWs.TipoRetorno
                Case "0"
                    Return False
                Case "1"
                    Return True
                Case "2"
                    Return False
                Case Else
                    CriarArquivoLog("objRetorno = Nothing", "", "", False, False, False)
                    Return False
            End Select

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "processarWS", "clsNFCe", False, True, False)
        End Try
    End Function

    ''' <summary>
    ''' Requests inutilization of the numbers from intNumINI to intNumFIM in the given series and
    ''' year, with a fixed default reason text. The service's returned XML comes back through
    ''' strRetXml.
    ''' </summary>
    Public Function InutilizarFaixaWSLinear(ByVal clsEmp As Object, ByRef objRetorno As Object, Loja As Integer, caixa As Integer, sSerie As Integer, ano As String, intNumINI As String, intNumFIM As String, Optional ByRef strRetXml As String = "", Optional sMotivoInut As String = "Falha na Sequência de Numeração", Optional ByVal strLayoutNFCe As String = "4.00") As Boolean
        Try
            Dim values As New Dictionary(Of String, String)
            values.Add("XMLEnvio", "")
            ' The caixa is padded to three digits, e.g. 5 becomes "005", while Loja is converted
            ' to text unpadded.
            values.Add("Caixa", Format(caixa, "000"))
            values.Add("Loja", Loja)
            values.Add("XMLTagLinear", "")
            values.Add("TipoArquivo", "XML_INUTILIZARNFCE")
            values.Add("ChaveNFCe", "") 'Chave
            values.Add("SerieNFCe", sSerie)
            values.Add("Ano", ano)
            values.Add("NumINI", intNumINI)
            values.Add("NumFIM", intNumFIM)
            values.Add("MotivoInut", sMotivoInut)

            Return processarWS(values, objRetorno, , strRetXml)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for the authorization service status. Every key besides Caixa, Loja and
    ''' TipoArquivo is sent empty, so the payload keeps the same shape as the other requests. On
    ''' success, objRetorno holds a retConsStatServ.
    ''' </summary>
    Public Function ConsultarStatusWSLinear(ByVal clsEmp As Object, ByRef objRetorno As Object, strUF As String, Loja As Integer, caixa As Integer, Optional ByVal strLayoutNFCe As String = "4.00") As Boolean
        Try
            Dim values As New Dictionary(Of String, String)
            values.Add("XMLEnvio", "")
            values.Add("Caixa", Format(caixa, "000"))
            values.Add("Loja", Loja)
            values.Add("XMLTagLinear", "")
            values.Add("TipoArquivo", "XML_STATUSWS")
            values.Add("ChaveNFCe", "") 'Chave
            values.Add("SerieNFCe", "")
            values.Add("Ano", "")
            values.Add("NumINI", "")
            values.Add("NumFIM", "")
            values.Add("MotivoInut", "")

            Return processarWS(values, objRetorno)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the XML to be signed and validated. objRetorno is passed as Nothing, so only the error
    ''' text and the returned XML reach the caller, through GetErros and RetXML.
    ''' </summary>
    Public Function AssinarValidarWSLinear(strXMLEnvio As String, ByRef GetErros As String, ByRef RetXML As String, caixa As Integer, Loja As Integer) As Boolean
        Try

            Dim hostAddress As String = LeINI("wslinear", "hostaddress", "", "")
            Dim values As New Dictionary(Of String, String)
            values.Add("XMLEnvio", strXMLEnvio)
            values.Add("Caixa", Format(caixa, "000"))
            values.Add("Loja", Loja)
            values.Add("XMLTagLinear", "")
            values.Add("TipoArquivo", "XML_ASSINARVALIDAR")
            values.Add("ChaveNFCe", "") 'Chave
            ' ProtocoloNFCe is sent only by this request; the other entry points omit the key.
            values.Add("ProtocoloNFCe", "")
            values.Add("SerieNFCe", "")
            values.Add("Ano", "")
            values.Add("NumINI", "")
            values.Add("NumFIM", "")
            values.Add("MotivoInut", "")

            Return processarWS(values, Nothing, GetErros, RetXML)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "TransmitirNFCeWSLinear", "clsNFCe", False, True, False)
            Return False
        End Try
    End Function

End Class
