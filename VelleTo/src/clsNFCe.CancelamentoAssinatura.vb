' Implements the NFC-e service calls of clsNFCe against the SEFAZ web services: cancelling a note
' through the event reception service, downloading a note's XML, and signing a note XML with an
' optional QR code and schema check, plus two small string helpers. The cancellation, download and
' signing methods each pick the certificate the same way from the company object: cert_tipo 1
' looks it up by serial, any other value loads the one stored with the company. Results go back to
' the caller through ByRef parameters, while the function value only reports success. Cancellation
' hands the whole job to _sefazServiceBanco whenever that field is set.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Services.Description
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF.BaseNotaFiscal
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento
Imports VelleTo.NFeLib
Imports VelleTo.NFeLib.Classes
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports CyteDor
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Bson
Imports CydeRo.Entities.NFCe.Out

Partial Public Class clsNFCe

    Public Function wsCancementoNFCe(
                                 ByVal chaveNFCe As String,
                                 ByVal numProtocolo As String,
                                 ByRef strRetorno As Object,
                                 ByVal strUF As String,
                                 Optional ByVal strModelo As String = "65",
                                 Optional clsEmp As Object = Nothing,
                                 Optional ByRef strRetXml As String = "",
                                 Optional ByRef strErros As String = "",
                                 Optional ByRef strRetEv As Object = Nothing,
                                 Optional ByVal strLayoutNFCe As String = "4.00",
                                 Optional ByVal chNFeRef As String = "",
                                 Optional ByVal sDataHoraNF As String = ""
                                 ) As Boolean

        ' Logs whether the external service object is present, so the log shows which of the two
        ' cancellation paths ran.
        CriarLog("Transferindo novo SefazService = " & (Not _sefazServiceBanco Is Nothing).ToString(), "clsNFce", "wsCancementoNFCe")

        If Not _sefazServiceBanco Is Nothing Then
            ' All arguments, the ByRef ones included, are passed straight through by late binding,
            ' and the local cancellation code below is skipped entirely.
            Return CType(CObj(_sefazServiceBanco).wsCancelamentoNFCe(chaveNFCe, numProtocolo, strRetorno, strUF, strModelo, clsEmp, strRetXml, strErros, strRetEv, strLayoutNFCe,
                chNFeRef,
                sDataHoraNF), Boolean)
        End If

        CriarLog("Cancelamento XML", "", "", True)

        Try
            Dim strJust As String
            Dim oCertificado As New X509Certificate2
            Dim configServico As Object

            strJust = "NOTA FISCAL EMITIDA INDEVIDAMENTE"

            ' Starts strRetorno as an empty event return so that the certificate error paths below
            ' have an object to set cStat and xMotivo on.
            strRetorno = New retEnvEvento

            'Selecionar o certificado digital ------------------------------------------
            If clsEmp.cert_tipo = 1 Then
                ' cert_tipo 1 finds the certificate by serial; any other value builds it from the
                ' company record under AppPath.
                oCertificado = Funcoes.CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
            Else
                oCertificado = Funcoes.CertificadoDigital.CertificadoBanco(clsEmp, mdlGeral.AppPath, False) 'Certificado Digital formato A1 em Byte num campo Blob no BD
            End If

            If oCertificado Is Nothing Then
                CriarArquivoLog("Existe um problema com o certificado digital. Ele é inválido ou não foi possível se conectar ao arquivo.")
                ' A missing certificate is reported with status 9007, and the same message is
                ' copied into strErros for callers that only read the error text.
                strRetorno.cStat = 9007
                strRetorno.xMotivo = "Certificado Digital - Inválido ou não inserido"
                strErros = strRetorno.xMotivo
                Return False
            Else
                'Válida o Certificado
                Dim dValidade As Object
                ' The expiry is read through a file path built from the first 8 characters of the
                ' CNPJ, e.g. cnpj "12345678000190" gives AppPath & "\file12345678.pfx".
                dValidade = Funcoes.CertificadoDigital.ValidadeCert(clsEmp, mdlGeral.AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx")

                ' The expiry check only runs when the value is a readable date; an empty or
                ' non-date value lets the cancellation go ahead.
                If Not String.IsNullOrEmpty(dValidade) And IsDate(dValidade) Then
                    If CDate(dValidade) < DateTime.Now Then
                        strRetorno.cStat = 9008
                        strRetorno.xMotivo = "Certificado Digital - Expirado, data: " & dValidade
                        strErros = strRetorno.xMotivo
                        CriarArquivoLog("Certificado Digital expirado, data: " & dValidade, "clsNFCe", "wsCancementoNFCe")
                        Return False
                    End If
                End If
            End If

            CriarArquivoLog("Cancelamento - Inicializando configServico")

            'Configurações da conexão
            ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_TimeOutTransmissao)
            ' The timeout is set on the shared ConfigWsUrls before the endpoint configuration is
            ' built. The UF is upper-cased so that "sp" and "SP" select the same endpoint for the
            ' event reception service.
            configServico = NFeLib.WebService.ConfigWsUrls.ConfigServico("1", UCase(strUF), _TipoAmbiente, strModelo, Funcoes.TipoServico.RecepcaoEvento)

            CriarArquivoLog("Cancelamento - configServico inicializado")

            Dim nfceRecepcaoEvento As New NFeLib.Processos.NFeRecepcaoEvento

            ' Certificate, endpoint and layout version must all be set on the event process before
            ' CancelamentoNFe builds the event and EnviarSefaz sends it.
            nfceRecepcaoEvento.CertDigital = oCertificado
            nfceRecepcaoEvento.ConfigServicoWs = configServico
            nfceRecepcaoEvento.VersaoLayoutNFCe = strLayoutNFCe

            CriarArquivoLog("Cancelamento - Iniciando nfceRecepcaoEvento.CancelamentoNFe")

            If sDataHoraNF <> "" Then
                CriarArquivoLog("Cancelamento - DataHoraNF: " & sDataHoraNF)
            End If

            CriarArquivoLog("Cancelamento - Chave de referencia: " & chNFeRef)

            ' Skips the first 6 characters of the 44-digit access key and takes the next 14, which
            ' hold the issuer's CNPJ. The fixed justification text, the referenced key and the
            ' note date go into the same event.
            nfceRecepcaoEvento.CancelamentoNFe("1", chaveNFCe, chaveNFCe.Substring(6, 14), numProtocolo, strJust,
                chNFeRef,
                sDataHoraNF)

            CriarArquivoLog("Cancelamento - Iniciando envio do evento de cancelamento..")

            nfceRecepcaoEvento.EnviarSefaz()
            ' RetornoSefaz is Nothing when no parsed return came back, and that case is handled in
            ' the Else branch below.
            Dim RetornoSefaz As retEnvEvento = nfceRecepcaoEvento.RetornoSefaz
            Dim cProtEv As String
            cProtEv = ""

            ' Logs the signed event XML as an Xml-type log entry, whatever the outcome of the
            ' send.
            Util.CriarLog("XML cancelamento enviado: " & nfceRecepcaoEvento.xmlAssinado.OuterXml, "", "", False, False, False, False, TipoLog.Xml, False)

            CriarArquivoLog("Cancelamento (clsNFCe) - EnviarSefaz executado")

            If Not RetornoSefaz Is Nothing Then

                strRetorno = RetornoSefaz
                ' Only the first retEvento entry is read, so the status of a one-event batch
                ' decides the outcome.
                strRetEv = RetornoSefaz.retEvento(0).infEvento

                CriarArquivoLog("Cancelamento - strRetEv.cStat = " & strRetEv.cstat)

                Select Case strRetEv.cStat
                    Case 501

                        ' For status 501 the serialized return is still handed back in strRetXml,
                        ' but the call reports failure.
                        strRetXml = Serializar(strRetorno).InnerXml
                        CriarArquivoLog("XML de retorno de Cancelamento: " & strRetXml)
                        Return False

                    Case 135    'Evento registrado e vínculado a NF-E

                        ' For status 135 the result is a procEventoNFe that wraps the signed event
                        ' followed by the SEFAZ return. XML declarations are stripped from the
                        ' joined text so that none sits inside the wrapper.
                        strRetXml = Serializar(strRetorno).InnerXml

                        cProtEv = "<procEventoNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">"
                        cProtEv = cProtEv & Serializar(nfceRecepcaoEvento.xmlAssinado).InnerXml & strRetXml & "</procEventoNFe>"
                        cProtEv = Replace(cProtEv, "<?xml version=""1.0"" encoding=""utf-8""?>", "")

                        strRetXml = cProtEv
                        CriarArquivoLog("Cancelamento - XML de retorno de Cancelamento: " & strRetXml)
                        Return True

                    Case 573
                        Dim evProc As String
                        evProc = Serializar(nfceRecepcaoEvento.xmlAssinado).InnerXml
                        ' For status 573 the note is looked up by key with model 65 and the
                        ' company's own UF. On success strRetorno and strRetEv become the lookup
                        ' result, and the first procEventoNFe event is wrapped in a fresh
                        ' procEventoNFe.
                        If wsConsultaChave(clsEmp, strRetorno, clsEmp.uf, chaveNFCe, 65, strRetXml, strLayoutNFCe) Then
                            strRetXml = Serializar(strRetorno.procEventoNFe(0).evento).InnerXml

                            evProc = Serializar(strRetorno).InnerXml
                            cProtEv = "<procEventoNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">"
                            cProtEv = cProtEv & evProc & "</procEventoNFe>"
                            cProtEv = Replace(cProtEv, "<?xml version=""1.0"" encoding=""utf-8""?>", "")
                            strRetXml = cProtEv

                            CriarArquivoLog("Cancelamento - XML de retorno de Cancelamento: " & strRetXml)

                            strRetEv = strRetorno
                            Return True
                        End If

                End Select

            Else
                ' With no parsed return, the event process's collected error text is the only
                ' diagnostic passed back.
                strErros = nfceRecepcaoEvento.GetErros
                CriarArquivoLog("Cancelamento - Erro de Retorno: " & strErros)
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including a key shorter than 20 characters at the Substring call, is
            ' logged with its stack trace and reported as False.
            CriarArquivoLog("Erro wsCancementoNFCe: " & ex.Message & " / " & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Declared As Object but gives back the Boolean values True or False. strRetorno receives the
    ''' parsed download return and strRetXml the raw return XML.
    ''' </summary>
    Public Function wsDownloadXML(ByVal chaveNFCe As String,
                                 ByVal cnpjEmpresa As String,
                                 ByRef strRetorno As retDownloadNFe,
                                 ByVal strUF As String,
                                 Optional ByVal strModelo As String = "65",
                                 Optional rsEmp As Object = Nothing,
                                 Optional ByRef strRetXml As String = "",
                                 Optional ByRef strErros As String = "") As Object

        Dim oCertificado As New X509Certificate2

        'Busca o certificado deste CNPJ emitente registrado no Banco.
        If rsEmp.cert_tipo = 1 Then
            oCertificado = Funcoes.CertificadoDigital.BuscaCertificado(rsEmp.cert_serial)
        Else
            oCertificado = Funcoes.CertificadoDigital.CertificadoBanco(rsEmp, mdlGeral.AppPath, False) 'Certificado Digital formato A1 em Byte num campo Blob no BD
        End If

        Dim retDownload As New retDownloadNFe
        Dim configServico As ConfigServWeb

        ' The endpoint is chosen from the UF and model for the NF-e download service.
        configServico = ConfigServWeb.ConfigServico(strUF, strModelo, TipoServico.NfeDownloadNF)

        Dim nfeDownload As New NFeLib.Processos.NFeDownloadNF(chaveNFCe, cnpjEmpresa)
        nfeDownload.CertDigital = oCertificado
        nfeDownload.ConfigServico = configServico

        nfeDownload.EnviarSefaz()
        Dim rDownload As retDownloadNFe
        rDownload = nfeDownload.RetornoSefaz
        ' strRetorno and strErros are filled before the Nothing check, so a failed download still
        ' hands back the error text.
        strRetorno = rDownload
        strErros = nfeDownload.GetErros
        If rDownload Is Nothing Then Return False
        strRetXml = nfeDownload.XmlRetornoSefaz.InnerXml

        Return True

    End Function

    ''' <summary>
    ''' Signs the infNFe element of a note with the company certificate. When asked, it adds an
    ''' infNFeSupl block holding the QR code and then validates the result against the XSD that
    ''' matches the layout version. The signed XML is returned in RetXML only when every step
    ''' succeeds.
    ''' </summary>
    Public Function AssinarValidar(ByVal strXml As String,
                                   ByRef GetErros As String,
                                   ByRef RetXML As String,
                                   clsEmp As Object,
                                   Optional ByVal bValidaXML As Boolean = True,
                                   Optional ByVal bGerarQRCode As Boolean = False) As Boolean

        Dim bErro As Boolean = False
        Dim oCertificado As New X509Certificate2
        Dim assinatura As Funcoes.CertificadoDigital = Nothing
        Dim docXml As New XmlDocument
        Dim signedDocXml As XmlDocument = Nothing
        Dim arquivoXSD As String = ""
        Dim cVersao As String = ""

        Try
            'Busca o certificado deste CNPJ emitente Registrado no Banco
            If clsEmp.cert_tipo = 1 Then
                oCertificado = Funcoes.CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
            Else
                oCertificado = Funcoes.CertificadoDigital.CertificadoBanco(clsEmp, mdlGeral.AppPath, False) 'Certificado Digital formato A1 em Byte num campo Blob no BD
            End If

            docXml.LoadXml(strXml)
            ' Setting xmlns through SetAttribute does not move the existing nodes into that
            ' namespace, so the text is serialized and parsed again below; after the reparse every
            ' element belongs to the NF-e namespace before signing.
            docXml("NFe").SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe")
            strXml = docXml.InnerXml

            docXml = Nothing
            docXml = New XmlDocument
            docXml.LoadXml(strXml)

            ' The version is read from the second attribute of the first child of NFe. "4.00"
            ' selects the 4.00 schema, and every other value falls back to the 3.10 schema.
            cVersao = docXml.GetElementsByTagName("NFe").Item(0).ChildNodes(0).Attributes().Item(1).InnerText
            If cVersao = "4.00" Then
                arquivoXSD = AppPathINI & "SchemaNFe\400\nfe_v4.00.xsd"
            Else
                arquivoXSD = AppPathINI & "SchemaNFe\310\nfe_v3.10.xsd"
            End If

            assinatura = New Funcoes.CertificadoDigital
            ' Assinar signs the element named infNFe and returns a new signed document; docXml
            ' itself is still used below for the digest.
            signedDocXml = assinatura.Assinar(docXml, _
                                             "infNFe", _
                                             oCertificado, _
                                             Nothing, _
                                             False)

            'Gerar o QRCODE
            If bGerarQRCode Then

                Dim digestvalue As String

                ' The digest fed to the QR code is computed from the inner XML of the NFe element
                ' in docXml.
                digestvalue = mdlGeral.GerarDigestValueXML(docXml.GetElementsByTagName("NFe").Item(0).InnerXml)

                Dim plug As New clsPlugin
                Dim urlConsulta As String = ""
                Dim urlQrCode As String = ""
                Dim QRCode As String = ""
                If Not _sefazServiceBanco Is Nothing Then
                    ' When the external service object exists, its GetUrl supplies both URLs (0
                    ' for the consultation URL, 1 for the QR code base). Otherwise the plugin
                    ' resolves them from the UF and layout version.
                    urlConsulta = CObj(_sefazServiceBanco).GetUrl(0, UCase(clsEmp.UF))
                    urlQrCode = CObj(_sefazServiceBanco).GetUrl(1, UCase(clsEmp.UF))
                Else
                    urlConsulta = plug.RetUrl_NFCe(RetORgaoAmbiente.CONSULTA, UCase(clsEmp.UF), 1, cVersao)
                    urlQrCode = plug.RetUrl_NFCe(RetORgaoAmbiente.SEFAZ, UCase(clsEmp.UF), 1, cVersao)
                End If

                ' The QR code text combines the signed XML, the digest, the company's CSC and
                ' token, and the QR base URL.
                QRCode = mdlGeral.GerarEndQRCode(signedDocXml.InnerXml, digestvalue, cVersao, clsEmp.CSC, clsEmp.IdToken, urlQrCode)

                Dim newDoc As New System.Xml.XmlDocument

                'Adiciona o QRCODE no XML
                If cVersao = "3.10" Then
                    mdlGeral.cAux = "<infNFeSupl><qrCode><![CDATA[" & QRCode & "]]></qrCode></infNFeSupl>"
                ElseIf cVersao = "4.00" Then
                    ' Layout 4.00 also carries urlChave with the consultation URL, while 3.10
                    ' carries only the qrCode. The fragment is built in the shared mdlGeral.cAux
                    ' field.
                    mdlGeral.cAux = "<infNFeSupl><qrCode><![CDATA[" & QRCode & "]]></qrCode><urlChave>" & urlConsulta & "</urlChave></infNFeSupl>"
                End If

                newDoc.LoadXml(mdlGeral.cAux)

                Dim qrNode As XmlNode = signedDocXml.ImportNode(newDoc.DocumentElement, True)
                ' The imported node is first appended to the root. InsertAfter then moves that
                ' same node so it sits directly after infNFe.
                signedDocXml.DocumentElement.AppendChild(qrNode)

                Dim infxml As XmlNode = signedDocXml.GetElementsByTagName("infNFe").Item(0)
                signedDocXml.DocumentElement.InsertAfter(qrNode, infxml)

                Dim cXML As String
                ' The two replacements strip namespace declarations such as xmlns="" that the
                ' imported fragment picks up, and the cleaned text is parsed into a new document.
                cXML = signedDocXml.InnerXml.Replace("xmlns = """, "")
                cXML = Replace(cXML, " xmlns=""""", "")

                signedDocXml = Nothing
                signedDocXml = New XmlDocument
                signedDocXml.LoadXml(cXML)

            End If

            'Validar o arquivo ------------------------------------------------------------------------------
            If bValidaXML Then
                Dim cErros As String

                ' Validar returns an empty string when the document matches the schema; any text
                ' is treated as errors, prefixed and returned through GetErros.
                cErros = Funcoes.ValidaXML.Validar(signedDocXml, arquivoXSD, False)
                If Not String.IsNullOrEmpty(cErros) Then
                    GetErros = "ERROS NA VALIDAÇÃO DO SCHEMA XML. VERIFIQUE A MENSAGEM ABAIXO: " & cErros
                    bErro = True
                    Return False
                Else
                    bErro = False
                End If

            End If

            If Not bErro Then
                ' RetXML receives the signed document only here, so on any failure the caller's
                ' RetXML is left as it was.
                RetXML = signedDocXml.InnerXml
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Exceptions such as a missing NFe element or a certificate failure end the method
            ' with False after logging; GetErros is not set on this path.
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, True)
            Return False
        End Try

    End Function

    Public Function RetDataNowNFCe() As String
        ' The literal T separates date and time, and zzz appends the local UTC offset as +hh:mm or
        ' -hh:mm, with seconds as the smallest unit.
        Return DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
    End Function

    Public Function VersaoDLL() As String

        ' Returns the version string supplied by mdlGeral.RetVersaoDLL.
        Return mdlGeral.RetVersaoDLL

    End Function

End Class
