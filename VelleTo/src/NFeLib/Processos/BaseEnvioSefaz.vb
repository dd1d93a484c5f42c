' Builds, signs, schema-checks and sends NF-e authorization batches, and runs taxpayer-registry
' and GTIN queries, all through a generic base class. The base class holds the certificate, the
' service configuration, the typed reply, the raw reply XML and the accumulated error text. Each
' subclass's EnviarSefaz first calls ValidaDados, which returns True when it finds a problem. If
' none is found, a private step serializes the request, creates a web service object, and copies
' its typed reply, reply XML and errors back into the shared properties. Two configuration routes
' coexist: ConfigServico, whose web service type is created by name, and ConfigServicoWs, used
' with WebRequestWSNew. The caller must set whichever one the chosen path reads.
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports VelleTo.NFeLib.Libs

Namespace NFeLib.Processos
    ''' <summary>
    ''' T is the deserialized reply type that the web service call returns into RetornoSefaz.
    ''' </summary>
    Public Class BaseEnvioSefaz(Of T)
        ''' <summary>
        ''' Public backing field for ConfigServicoWs. It is typed Object, so members such as Versao,
        ''' TimeoutWS and Url are resolved by late binding at run time.
        ''' </summary>
        Public m_ConfigServicoWs As Object

        Public Property VersaoLayoutNFCe As String
        ''' <summary>
        ''' Error text for the last operation. Subclasses overwrite it with validation, web service
        ''' or exception messages, and PrintErros appends to it.
        ''' </summary>
        Public Property GetErros As String
        Public Property ConfigServico As Classes.ConfigServWeb
        Public Property ConfigServicoWs As Object
            Get
                Return m_ConfigServicoWs
            End Get
            Set(value As Object)
                m_ConfigServicoWs = value
            End Set
        End Property
        Public Property CertDigital As System.Security.Cryptography.X509Certificates.X509Certificate2
        Public Property XmlAssinaturaDigital As Xml.XmlElement
        Public Property RetornoSefaz As T
        Public Property XmlRetornoSefaz As Xml.XmlDocument


        ''' <summary>
        ''' Subclasses override this with their own validate-then-send sequence; the base version
        ''' does nothing.
        ''' </summary>
        Public Overridable Sub EnviarSefaz()

        End Sub

        ''' <summary>
        ''' Returns True when a problem is found and False when all is well, putting the message in
        ''' erros. Checks run in order and stop at the first failure: certificate present,
        ''' certificate not expired, then at least one of the two configurations set. On success
        ''' erros becomes empty.
        ''' </summary>
        Public Function ValidaDados(ByRef erros As String) As Boolean
            Dim bErros As Boolean = False
            If Me.CertDigital Is Nothing Then
                bErros = True
                erros = "Certificado Digital inválido!!! "
            Else
                ' Parses the certificate's expiration string with CDate, so parsing follows the
                ' current culture. A certificate expiring at or before the current moment counts
                ' as expired.
                If CDate(CertDigital.GetExpirationDateString) <= Date.Now Then
                    erros = "Certificado Digital expirado!!! Data Certificado " & Format(CDate(CertDigital.GetEffectiveDateString), "dd/MM/yyyy") & " validade " & Format(CDate(CertDigital.GetExpirationDateString), "dd/MM/yyyy")
                    bErros = True
                Else
                    ' Passes when either configuration is set, so it does not guarantee that the
                    ' specific one a later send path dereferences is present.
                    If ConfigServico Is Nothing And m_ConfigServicoWs Is Nothing Then
                        bErros = True
                        erros = "Configuração Serviço NFe inválida!!! "
                    Else
                        erros = String.Empty
                    End If
                End If
            End If
            Return bErros
        End Function

        Public Sub PrintErros(erros As String)

            ' The wrapped text is split on each newline character separately, so a CR LF pair
            ' yields an empty piece between the two characters.
            Dim lstErros = FuncoesNFe.QuebrarString(erros, 80).Split(System.Environment.NewLine.ToCharArray).ToList

            For Each strErro As String In lstErros
                ' Pieces of five characters or fewer, including the empty ones from the split, are
                ' dropped. The kept ones are concatenated onto GetErros with no separator.
                If strErro.Length > 5 Then
                    GetErros &= strErro
                End If
            Next

        End Sub

    End Class

    ''' <summary>
    ''' Sends NF-e documents for authorization. EnviarSefaz reads the document list, while
    ''' EnviarSefaz2 reads the single document, so the constructor used decides which entry point
    ''' has input.
    ''' </summary>
    Public Class NFeAutorizacao
        Inherits BaseEnvioSefaz(Of retEnviNFe)
        ''' <summary>
        ''' Unsigned documents used by EnviarSefaz, filled by the list and string-array
        ''' constructors.
        ''' </summary>
        Private lstXmlSemAssinar As List(Of Xml.XmlDocument) = Nothing
        ''' <summary>
        ''' Single unsigned document used by EnviarSefaz2, filled only by the single-document
        ''' constructor.
        ''' </summary>
        Private xmlSemAssinar As Xml.XmlDocument
        Private lstXmlAssinado As List(Of Xml.XmlDocument) = Nothing
        ''' <summary>
        ''' Passed to CertificadoDigital.Assinar on every signing call.
        ''' </summary>
        Private xmlAssDig As Xml.XmlElement = Nothing
        Private indSinc As ProcEnvNFe = ProcEnvNFe.Assincrono
        ''' <summary>
        ''' Lot number, later written as a 15-digit zero-padded idLote.
        ''' </summary>
        Private numLoteEnv As Long = 1


        Public Sub New(lstXmlSemAssinar As List(Of Xml.XmlDocument), indSinc As ProcEnvNFe, numLote As Long)
            Me.lstXmlSemAssinar = lstXmlSemAssinar
            Me.RetornoSefaz = Nothing
            Me.GetErros = String.Empty
            Me.indSinc = indSinc
            Me.numLoteEnv = numLote

        End Sub

        Public Sub New(lstXmlSemAssinar As Xml.XmlDocument, indSinc As ProcEnvNFe, numLote As Long)
            Me.xmlSemAssinar = lstXmlSemAssinar
            Me.RetornoSefaz = Nothing
            Me.GetErros = String.Empty
            Me.indSinc = indSinc
            Me.numLoteEnv = numLote

        End Sub

        ''' <summary>
        ''' Parses each string with LoadXml. The first malformed string throws out of the
        ''' constructor, before RetornoSefaz and GetErros are reset.
        ''' </summary>
        Public Sub New(strXmlSemAssinar As String(), indSinc As ProcEnvNFe, numLote As Long)
            Dim d As Xml.XmlDocument = Nothing
            Me.lstXmlSemAssinar = New List(Of Xml.XmlDocument)
            For Each s As String In strXmlSemAssinar
                d = New Xml.XmlDocument
                d.LoadXml(s)
                lstXmlSemAssinar.Add(d)
            Next
            Me.RetornoSefaz = Nothing
            Me.GetErros = String.Empty
            Me.indSinc = indSinc
            Me.numLoteEnv = numLote

        End Sub
        ''' <summary>
        ''' Batch path: signs every document, validates each against the 3.10 schema, and sends only
        ''' if every document passes.
        ''' </summary>
        Public Overrides Sub EnviarSefaz()
            mdlGeral.CriarLog("Enviar Sefaz", "", "", True, False, False)

            Try
                Dim erros As String = String.Empty

                Dim bErros As Boolean = False
                ' A True result means validation failed, so the message is kept and nothing is
                ' signed or sent.
                If Me.ValidaDados(erros) Then
                    Me.GetErros = erros
                Else
                    lstXmlAssinado = New List(Of Xml.XmlDocument)
                    bErros = False
                    For Each xSemAssinar As Xml.XmlDocument In lstXmlSemAssinar
                        ' Signs the infNFe element of the document with the configured
                        ' certificate.
                        Dim xAss As Xml.XmlDocument = New CertificadoDigital().Assinar(xSemAssinar, "infNFe", Me.CertDigital, xmlAssDig, False)
                        Dim erro As String = ValidaXML.Validar(xAss, mdlGeral.AppPathINI & "SchemaNFe\nfe_v3.10.xsd", False)
                        If Not String.IsNullOrEmpty(erro) Then
                            Me.GetErros = "ERROS NA VALIDAÇÃO DO SCHEMA XML. VERIFIQUE A MENSAGEM ABAIXO: " + erro
                            bErros = True
                            ' Stops at the first document whose schema check fails. Documents
                            ' already signed are not sent, because bErros stays True.
                            Exit For
                        End If
                        bErros = False
                        Me.lstXmlAssinado.Add(xAss)
                    Next

                    If Not bErros Then
                        Me.ProcEnvioSefaz()
                    End If

                End If

            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub
        ''' <summary>
        ''' Single-document path. It returns True when the XML was generated (bSoGerarXML) or when
        ''' ProcEnvioSefaz2 got a reply, and False on validation failure or exception. strXMLRet
        ''' receives the final signed XML in both the generate-only and send cases.
        ''' </summary>
        Public Function EnviarSefaz2(bGerarQrCodeXML As Boolean, configServico As Object, Optional ByRef strXMLRet As String = "", Optional bSoGerarXML As Boolean = False, Optional urlQrcode As String = "", Optional urlChave As String = "") As Boolean
            Dim bErros As Boolean = False
            mdlGeral.CriarLog("Enviar Sefaz", "", "", True, False, False)

            Try
                Dim erros As String = String.Empty

                Dim cpl As New clsPlugin

                If Me.ValidaDados(erros) Then
                    Me.GetErros = erros
                    bErros = True
                    EnviarSefaz2 = Not bErros
                    Exit Function

                End If

                ' The digest is taken from the unsigned NFe content before signing and is passed
                ' to the QR code builder below.
                Dim digest As String = mdlGeral.GerarDigestValueXML(xmlSemAssinar.GetElementsByTagName("NFe").Item(0).InnerXml)

                Dim xAss As Xml.XmlDocument = New CertificadoDigital().Assinar(xmlSemAssinar, "infNFe", Me.CertDigital, xmlAssDig, False)
                Dim xsd As String
                ' configServico is late-bound; version "4.00" selects the 4.00 schema and any
                ' other value selects the 3.10 one.
                If configServico.Versao = "4.00" Then
                    xsd = mdlGeral.AppPathINI & "SchemaNFe\400\nfe_v4.00.xsd"
                Else
                    xsd = mdlGeral.AppPathINI & "SchemaNFe\310\nfe_v3.10.xsd"
                End If
                Dim erro As String = ValidaXML.Validar(xAss, xsd, False)
                If Not String.IsNullOrEmpty(erro) Then
                    mdlGeral.CriarArquivoLog("Erro de validação => " & "ERRO NA VALIDAÇÃO DO SCHEMA XML: " + erro, "", "", False, False, False)
                    Me.GetErros = "ERRO NA VALIDAÇÃO DO SCHEMA XML: " + erro
                    bErros = True
                    EnviarSefaz2 = Not bErros
                    Exit Function
                End If

                bErros = False
                mdlGeral.GeraLog("VelleTo", "Validou XML", "NFeAutorizacao", "EnviarSefaz2", False, True, False, False)

                If Not bErros Then
                    ' For consumer notes, adds an infNFeSupl block holding the QR code link.
                    ' Version 4.00 also adds urlChave, looked up through clsPlugin when the caller
                    ' did not supply one. Only versions 3.10 and 4.00 build the block.
                    If bGerarQrCodeXML Then
                        Dim strQRCodeLink As String = mdlGeral.GerarEndQRCode(xAss.InnerXml, digest, configServico.Versao, "", "", urlQrcode)
                        Dim xDoc As New Xml.XmlDocument
                        Dim novaTag As Xml.XmlNode
                        Dim nodoAntes As Xml.XmlNode

                        Select Case configServico.Versao
                            Case "3.10"
                                cAux = "<infNFeSupl><qrCode><![CDATA[" & strQRCodeLink & "]]></qrCode></infNFeSupl>"
                            Case "4.00"
                                If urlChave = "" Then
                                    urlChave = cpl.RetUrl_NFCe(RetORgaoAmbiente.CONSULTA, UCase(configServico.UF), configServico.TpAmb, configServico.Versao)
                                End If
                                cAux = "<infNFeSupl><qrCode><![CDATA[" & strQRCodeLink & "]]></qrCode><urlChave>" & urlChave & "</urlChave></infNFeSupl>"
                        End Select

                        xDoc.LoadXml(cAux)
                        novaTag = xAss.ImportNode(xDoc.DocumentElement, True)
                        ' A node can have only one parent, so the InsertAfter below moves this
                        ' just-appended node to directly after infNFe, rather than copying it.
                        xAss.DocumentElement.AppendChild(novaTag)

                        'agora para achar a tag que vem depois de infNFeSupl,
                        'pego ela em outro elemento
                        'no meu caso é a tag infNFe
                        nodoAntes = xAss.GetElementsByTagName("infNFe").Item(0)
                        'uso a função insertAfter
                        xAss.DocumentElement.InsertAfter(novaTag, nodoAntes)

                        ' The block was parsed without a namespace, so it carries an empty default
                        ' namespace declaration. Removing that text and reloading puts the block
                        ' into the document's namespace.
                        Dim strXml As String = xAss.InnerXml.Replace("xmlns = """, "")
                        strXml = Replace(strXml, " xmlns=""""", "")

                        xAss = Nothing
                        xAss = New Xml.XmlDocument
                        xAss.LoadXml(strXml)

                    End If
                    ' When bSoGerarXML is True, the signed XML is only returned through strXMLRet
                    ' and nothing is sent.
                    If Not bSoGerarXML Then
                        strXMLRet = xAss.InnerXml
                        Dim bRetorno As Boolean = Me.ProcEnvioSefaz2(xAss)
                        mdlGeral.GeraLog("VelleTo", "Executado ProcEnvioSefaz2(bRetorno) = " & bRetorno, "NFeAutorizacao", "EnviarSefaz2", False, True, False, False)
                        EnviarSefaz2 = bRetorno
                        Exit Function
                    Else
                        strXMLRet = xAss.InnerXml
                    End If
                End If

                EnviarSefaz2 = Not bErros
            Catch ex As Exception
                mdlGeral.GeraLog("VelleTo", "Erro: " & ex.Message & " /" & ex.StackTrace, "NFeAutorizacao", "EnviarSefaz2", False, False, False, True)
                Me.GetErros = ex.Message
                EnviarSefaz2 = False
            End Try
        End Function
        ''' <summary>
        ''' Wraps the signed documents in an enviNFe envelope and sends it through a web service
        ''' type named in ConfigServico.IWebService. That type is instantiated with the
        ''' configuration and the certificate as constructor arguments.
        ''' </summary>
        Private Sub ProcEnvioSefaz()
            Try
                Dim enviNFe As New enviNFe
                enviNFe.versao = Me.ConfigServico.Versao
                ' The lot number is zero-padded to 15 digits, e.g. 42 becomes 000000000000042.
                enviNFe.idLote = numLoteEnv.ToString("000000000000000")
                ' indSinc is written as the numeric value of the enum.
                enviNFe.indSinc = CInt(indSinc).ToString

                Dim xmlSincrono = Funcoes.FuncoesNFe.Serializar(enviNFe, Nothing)

                ' Each signed document's root is imported into the envelope, because nodes from
                ' another XmlDocument cannot be appended directly.
                For Each x As Xml.XmlDocument In lstXmlAssinado
                    Dim node As Xml.XmlNode
                    node = xmlSincrono.ImportNode(x.DocumentElement, True)
                    xmlSincrono.DocumentElement.AppendChild(node)
                Next
                Dim ws As IWebService = CType(Activator.CreateInstance(System.Type.[GetType](Me.ConfigServico.IWebService), Me.ConfigServico, Me.CertDigital), IWebService)
                ' A TimeoutWS of 0 falls back to 20000.
                ws.Timeout = If((Me.ConfigServico.TimeoutWS = 0), 20000, Me.ConfigServico.TimeoutWS)

                Me.RetornoSefaz = ws.NFeAutorizacao(xmlSincrono)
                Me.XmlRetornoSefaz = ws.XmlRetornoSefaz
                Me.GetErros = ws.GetErros
            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Same envelope as ProcEnvioSefaz, but for one document, using ConfigServicoWs and
        ''' WebRequestWSNew with the NFeAutorizacao4 service. Success is defined only as a
        ''' non-Nothing typed reply.
        ''' </summary>
        Public Function ProcEnvioSefaz2(xmlAssinado As Xml.XmlDocument) As Boolean
            Dim bRetorno As Boolean = False

            Try
                Dim enviNFe As New enviNFe
                enviNFe.versao = Me.ConfigServicoWs.Versao
                enviNFe.idLote = numLoteEnv.ToString("000000000000000")
                enviNFe.indSinc = CInt(indSinc).ToString

                Dim xmlSincrono = Funcoes.FuncoesNFe.Serializar(enviNFe, Nothing)

                Dim node As Xml.XmlNode
                node = xmlSincrono.ImportNode(xmlAssinado.DocumentElement, True)
                xmlSincrono.DocumentElement.AppendChild(node)

                ' ws is typed Object, so Timeout, NFeAutorizacao and XmlRetornoSefaz are bound at
                ' run time.
                Dim ws As Object = New WebService.WebRequestWSNew(Me.ConfigServicoWs, Me.CertDigital, "NFeAutorizacao4")
                ws.Timeout = If((Me.ConfigServicoWs.TimeoutWS = 0), 20000, Me.ConfigServicoWs.TimeoutWS)

                mdlGeral.GeraLog("VelleTo", "URL Sefaz: " & Me.ConfigServicoWs.Url, "NFeAutorizacao", "ProcEnvioSefaz2", False, True, False, False)
                mdlGeral.GeraLog("VelleTo", "XMLSoap: " + xmlSincrono.InnerXml, "NFeAutorizacao", "ProcEnvioSefaz2", False, True, False, False)
                Me.RetornoSefaz = ws.NFeAutorizacao(xmlSincrono)

                If Not RetornoSefaz Is Nothing Then
                    ' Any exception while reading or logging the raw reply is ignored, so a typed
                    ' reply still counts as success.
                    Try
                        Me.XmlRetornoSefaz = ws.XmlRetornoSefaz
                        mdlGeral.GeraLog("VelleTo", "ProcEnvioSefaz2: " & Me.XmlRetornoSefaz.InnerXml, "NFeAutorizacao", "ProcEnvioSefaz2", False, True, False, False)
                    Catch ex As Exception
                    End Try

                    bRetorno = True
                    Return bRetorno
                Else
                    mdlGeral.CriarArquivoLog("Retorno do WS FALSE. Não foi possivel transmitir...", "", "", False, False, False)
                    bRetorno = False
                End If

                Return bRetorno
            Catch ex As Exception
                mdlGeral.CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "ProcEnvioSefaz2", "NFeAutorizacao", False, False, False)
                Me.GetErros = ex.Message
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Queries the taxpayer registry for a state by CNPJ, CPF or state registration, using
    ''' ConfigServico.
    ''' </summary>
    Public Class NFeConsultaCadastro
        Inherits BaseEnvioSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.retConsCad)

        Dim UF As String = String.Empty
        Dim numDoc As String = String.Empty
        ''' <summary>
        ''' Document type decides which field of infConsEnv receives numDoc; CNPJ is the default.
        ''' </summary>
        Dim tipoDoc As TypeDoc = TypeDoc.CNPJ

        Public Sub New(UF As String, numDoc As String, tipoDoc As TypeDoc)
            Me.UF = UF
            Me.numDoc = numDoc
            Me.tipoDoc = tipoDoc
            Me.RetornoSefaz = Nothing
            Me.GetErros = String.Empty
        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty

                If Me.ValidaDados(erros) Then
                    Me.GetErros = erros
                Else
                    Me.ProcEnvioSefaz()
                End If

            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                Dim infConsEnv = New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.infConsEnv
                infConsEnv.xServ = "CONS-CAD"
                infConsEnv.UF = Me.UF

                Select Case tipoDoc
                    Case TypeDoc.CNPJ
                        infConsEnv.CNPJ = numDoc
                    Case TypeDoc.CPF
                        infConsEnv.CPF = numDoc
                    ' Any type other than CNPJ or CPF is sent as a state registration (IE).
                    Case Else
                        infConsEnv.IE = numDoc
                End Select

                Dim xmlSincrono = Funcoes.FuncoesNFe.Serializar(New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.ConsCad With {.versao = Me.ConfigServico.Versao, .infCons = infConsEnv}, Nothing)

                Dim ws As IWebService = CType(Activator.CreateInstance(System.Type.[GetType](Me.ConfigServico.IWebService), Me.ConfigServico, Me.CertDigital), IWebService)
                ws.Timeout = If((Me.ConfigServico.TimeoutWS = 0), 20000, Me.ConfigServico.TimeoutWS)

                Me.RetornoSefaz = ws.NFeConsultaCadastro(xmlSincrono)
                Me.XmlRetornoSefaz = ws.XmlRetornoSefaz

                ' XmlRetornoSefaz was already assigned just above, so this only reassigns the same
                ' value when a reply came back without errors.
                If Not Me.RetornoSefaz Is Nothing AndAlso ws.GetErros.Length = 0 Then
                    Me.XmlRetornoSefaz = ws.XmlRetornoSefaz
                End If

                ' The web service's error text replaces GetErros even when a reply was returned.
                Me.GetErros = ws.GetErros

            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Queries GTIN product data using ConfigServicoWs and the ccgConsGtin service, following the
    ''' same validate-then-send flow as the other classes.
    ''' </summary>
    Public Class NFeConsulaGTIN
        Inherits BaseEnvioSefaz(Of VelleTo.NFeLib.Notas.BaseNF.Servicos.ConsultaGTIN.retConsGTIN)

        Dim codGTIN As String = String.Empty

        Public Sub New(gtin As String)
            Me.codGTIN = gtin
            Me.RetornoSefaz = Nothing
            Me.GetErros = String.Empty
        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty

                If Me.ValidaDados(erros) Then
                    Me.GetErros = erros
                Else
                    Me.ProcEnvioSefaz()
                End If

            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                ' Lets the UI thread process pending messages before the blocking web service
                ' call.
                Application.DoEvents()
                ' The request carries only the configured version and the GTIN code given to the
                ' constructor.
                Dim xmlSincrono = Funcoes.FuncoesNFe.Serializar(New Notas.BaseNF.Servicos.ConsultaGTIN.consGTIN With {.versao = Me.ConfigServicoWs.Versao, .GTIN = Me.codGTIN}, Nothing)
                Dim ws As Object = New WebService.WebRequestWSNew(Me.ConfigServicoWs, Me.CertDigital, "ccgConsGtin")
                ' A TimeoutWS of 0 falls back to 20000, as in the other send paths.
                ws.Timeout = If((Me.ConfigServicoWs.TimeoutWS = 0), 20000, Me.ConfigServicoWs.TimeoutWS)

                Me.RetornoSefaz = ws.NFeConsultaGTIN(xmlSincrono)
                Me.XmlRetornoSefaz = ws.XmlRetornoSefaz

                If Not Me.RetornoSefaz Is Nothing AndAlso ws.GetErros.Length = 0 Then
                    Me.XmlRetornoSefaz = ws.XmlRetornoSefaz
                End If

                Me.GetErros = ws.GetErros

            Catch ex As Exception
                Me.GetErros = ex.Message
            End Try
        End Sub
    End Class
End Namespace
