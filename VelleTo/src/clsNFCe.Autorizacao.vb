' Sends an NFC-e document for synchronous authorization and, once the result is accepted, returns
' the sent NFe and its protocol joined in an nfeProc envelope. Each pass starting at
' Retorno_Inicio does the same steps in order: it loads and date-checks the certificate, cleans
' the XML, refreshes the emission offsets, builds an NFeAutorizacao and calls EnviarSefaz2.
' ValidaRetornoWS turns the response into icStat2. ValidaRejeicao then chooses to restart the
' pass, query the key again at Retorno_Consulta, or go on. A send that fails, or returns code 108,
' goes to Retorno_Erro_WS, which may query the key and rejoin the success path at
' Confirma_Retorno_WS.
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports VelleTo.NFeLib
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.Processos
Imports System.Security.Cryptography.X509Certificates
Imports mdlGeral
Imports System.Web.Services.Protocols
Imports LinearEstruturaXML.NFE.BaseNF

Partial Public Class clsNFCe

    ''' <summary>
    ''' strXml is ByRef and comes back rewritten. strRetorno receives the response object and
    ''' strRetXml the response XML or the finished nfeProc. The result is True only when
    ''' ValidacStatAut accepts the final icStat2. The strLayoutNFCe argument is replaced by the
    ''' version read from the document itself.
    ''' </summary>
    Public Function wsAutorizacao(ByRef strXml As String, ByRef strRetorno As Object, strUF As String, Optional strModelo As String = "65", Optional clsEmp As Object = Nothing, Optional ByRef strRetXml As String = "", Optional ByRef strErros As String = "", Optional xmlTagLinear As String = "", Optional bGerarQrCodeXML As Boolean = False, Optional bSoAssinarXML As Boolean = False, Optional ByVal strLayoutNFCe As String = "4.00", Optional configuraServico As Func(Of Object) = Nothing, Optional ByVal urlQrcode As String = "") As Boolean
        Dim icStat As Integer
        Dim proxy As Object
        Dim retEnvio As Object
        Dim respXml As String = ""
        Dim respValidade As Object
        Dim xmlDoc As XmlDocument
        Dim xmlNFeProc As XmlDocument
        Dim xmlProtNFe As XmlDocument
        Dim retCStat As Object
        Dim sChave As String
        Dim icStat2 As Integer
        Dim certificado As Object
        Dim sMsg_cStat As String = ""
        Dim dhEmi As String = ""
        Dim nodeDel As XmlNode
        ' Tentativa is declared above Retorno_Inicio, so a restart does not set it back to 1. It
        ' is passed to each ValidaRejeicao call.
        Dim Tentativa As Integer = 1

' Every jump back here clears the outputs and loads the certificate again, so each attempt starts
' from the current strXml.
Retorno_Inicio:

        certificado = Nothing
        retEnvio = Nothing
        ' Any object the caller passed in strRetorno is discarded here.
        strRetorno = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe
        strErros = ""
        strRetXml = ""

        CriarLog("Autorizacao XML", "", "", True, False, False)

        Try
            If Not (strRetorno Is Nothing) And bSoAssinarXML = True Then
                If Not strRetorno.cStat Is Nothing Then
                    ValidaRetornoWS(strLayoutNFCe, clsEmp, strRetorno, icStat2, sMsg_cStat)
                End If
            End If

            If strRetorno Is Nothing Then
                strRetorno = Nothing
                strRetorno = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe
            End If

            ' When cert_tipo is 1 the certificate is looked up by serial. Any other value loads it
            ' through CertificadoBanco with AppPath.
            If clsEmp.cert_tipo = 1 Then
                certificado = NFeLib.Funcoes.CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
            Else
                certificado = NFeLib.Funcoes.CertificadoDigital.CertificadoBanco(clsEmp, AppPath, False)
            End If

            retEnvio = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe

            ' Without a certificate the method stops at once with cStat 9007 and its message.
            ' strErros stays empty in this case.
            If certificado Is Nothing Then
                strRetorno.cStat = 9007
                strRetorno.xMotivo = "Certificado Digital - Inválido ou não inserido"
                CriarArquivoLog("Existe um problema com o certificado digital. Ele é inválido ou não foi possível se conectar ao arquivo.", "", "", False, False, False)
                strErros = ""
                Return False
            End If

            ' Valida certificado digital
            respValidade = NFeLib.Funcoes.CertificadoDigital.ValidadeCert(clsEmp, AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx")

            ' The expiry check runs only when ValidadeCert returns a date. An empty or non-date
            ' answer skips it, and the send goes ahead.
            If Not String.IsNullOrEmpty(respValidade) And IsDate(respValidade) Then
                If respValidade < Date.Now Then
                    'Notifica que o certificado digital está vencido
                    strRetorno.cStat = 9008
                    strRetorno.xMotivo = "Certificado Digital - Expirado, data: " & respValidade
                    strErros = strRetorno.xMotivo
                    CriarArquivoLog("Certificado Digital expirado, data: " & respValidade, "clsNFCe", "wsAutorizacao", False, False, False)
                    Return False
                End If
            End If

            ' These are module-level fields, so each call overwrites them with the current
            ' company's CSC, token and UF.
            mdlGeral.NFCe_CSC = clsEmp.CSC
            mdlGeral.NFCe_ID_Token = clsEmp.idToken
            mdlGeral.NFCe_UF = clsEmp.uf

            ' Removing the default namespaces in the text lets the unqualified "//Signature",
            ' "//infNFeSupl" and xmlDoc("NFe") lookups below match. No namespace manager is used
            ' for them.
            strXml = Replace(strXml, "xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strXml = Replace(strXml, "xmlns=""http://www.w3.org/2000/09/xmldsig#""", "")

            xmlDoc = New XmlDocument
            xmlDoc.LoadXml(strXml)
            ' Reads the second attribute of NFe's first child, so it relies on Id coming before
            ' versao. For <infNFe Id="NFe…" versao="4.00"> this gives "4.00".
            strLayoutNFCe = xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(1).InnerText

            ' DEFINE O WEBSERVICE QUE SERÁ UTILIZADO: PRODUÇÃO OU HOMOLOGAÇÃO
            '            [1 - Produção | 2 - Homologação]
            '            esta funcao ja retorna a URL do servico (juntando as informacoes acima + o numero do servico)
            If configuraServico Is Nothing Then
                ' Without a delegate, the timeout and environment are written into the shared
                ' ConfigWsUrls settings before the proxy is built. With a delegate, any failure is
                ' replaced by a generic exception that the outer Catch logs before returning
                ' False.
                NFeLib.WebService.ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(Me._TimeOutTransmissao)
                NFeLib.WebService.ConfigWsUrls.TipoAmbienteNFCe = Convert.ToInt32(Me._TipoAmbiente)
                proxy = NFeLib.WebService.ConfigWsUrls.ConfigServico("1", strUF, Me._TipoAmbiente, strModelo, TipoServico.NFeAutorizacao)
            Else
                Try
                    proxy = configuraServico()
                Catch exConfigWs As Exception
                    Throw New Exception("Não foi possível carregar as informações de serviço (ConfiguraServico)")
                End Try
            End If

            Try
                ' Drops an existing signature and supplementary block, so EnviarSefaz2 receives
                ' the bare NFe. RemoveChild works only on direct children of NFe. Any exception
                ' here is swallowed, and the steps after the failing one are skipped.
                nodeDel = xmlDoc.SelectSingleNode("//Signature")
                If Not nodeDel Is Nothing Then xmlDoc.GetElementsByTagName("NFe").Item(0).RemoveChild(nodeDel)

                nodeDel = xmlDoc.SelectSingleNode("//infNFeSupl")
                If Not nodeDel Is Nothing Then xmlDoc.GetElementsByTagName("NFe").Item(0).RemoveChild(nodeDel)

                xmlDoc("NFe").SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe")
            Catch ex As Exception

            End Try

            Try
                ' Keeps the first 19 characters, the local date-time without offset, and appends
                ' the machine's current UTC offset. A stamp ending "-02:00" becomes the same stamp
                ' ending "-03:00" on a machine at -03:00. dhEmi is changed first, so a missing
                ' dhCont throws only after dhEmi has already been updated.
                dhEmi = Mid(xmlDoc.GetElementsByTagName("dhEmi").Item(0).ChildNodes.Item(0).InnerText, 1, 19) & Date.Now.ToString("zzz")
                xmlDoc.GetElementsByTagName("dhEmi").Item(0).ChildNodes.Item(0).InnerText = dhEmi

                dhEmi = Mid(xmlDoc.GetElementsByTagName("dhCont").Item(0).ChildNodes.Item(0).InnerText, 1, 19) & Date.Now.ToString("zzz")
                xmlDoc.GetElementsByTagName("dhCont").Item(0).ChildNodes.Item(0).InnerText = dhEmi
            Catch ex As Exception

            End Try

            ' Writing the document out and parsing it again turns the xmlns attribute set above
            ' into a real namespace for every element.
            strXml = xmlDoc.InnerXml

            xmlDoc = Nothing
            xmlDoc = New XmlDocument
            xmlDoc.LoadXml(strXml)

            ' cria objeto NFeAutorizacao
            Dim oAutorizacao As New NFeAutorizacao(xmlDoc, Servicos.Autorizacao.ProcEnvNFe.Sincrono, 1)
            ' define o certificado 
            oAutorizacao.CertDigital = certificado
            ' envia os dados do webservice
            oAutorizacao.ConfigServicoWs = proxy
            ' Declara a versão da NFCe
            oAutorizacao.VersaoLayoutNFCe = strLayoutNFCe

            ' With no service object the consultation address comes from the till's list, in the
            ' environment of the service in use.
            Dim urlChave As String
            If Not _sefazServiceBanco Is Nothing Then
                urlChave = _sefazServiceBanco.GetUrl(0, clsEmp.uf)
            Else
                urlChave = New clsPlugin().RetUrl_NFCe(RetORgaoAmbiente.CONSULTA, UCase(clsEmp.uf), proxy.TpAmb, strLayoutNFCe)
            End If

            ' On True the response is read from RetornoSefaz. On False control goes to the error
            ' branch. respXml is later parsed for an NFe element and imported into nfeProc.
            If oAutorizacao.EnviarSefaz2(bGerarQrCodeXML, proxy, respXml, bSoAssinarXML, urlQrcode, urlChave) Then
                strRetXml = respXml

                GeraLog("VelleTo", "Iniciando validação de Retorno do WS", "clsNFCe", "wsAutorizacao", False, True, False, False)
                Try
                    ' An exception from reading or validating the response is ignored. icStat2
                    ' then keeps its earlier value, which is 0 on the first pass.
                    retEnvio = oAutorizacao.RetornoSefaz

                    'Validações do WS
                    ValidaRetornoWS(strLayoutNFCe, clsEmp, retEnvio, icStat2, sMsg_cStat)
                Catch ex As Exception
                End Try
                GeraLog("VelleTo", "ValidaRetornoWS - icStat = " & icStat2 & " / " & sMsg_cStat, "clsNFCe", "wsAutorizacao", False, True, False, False)

                ' The key is the infNFe Id without its first three characters. "NFe" followed by
                ' 44 digits gives the 44 digits.
                sChave = Mid(xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(0).InnerText, 4)

                icStat = 0
                ' Here a result of 1 or 2 restarts the whole pass. Any other value continues.
                icStat = ValidaRejeicao(icStat2, Tentativa, sChave, retEnvio, xmlDoc, strXml)

                ' For codes 703 and 704 the key is queried with model "65" and layout "4.00",
                ' whatever was passed in. On cStat 217 the seventh element under infNFe's first
                ' child gets RetDataNowNFCe(). strXml is rewritten, so a restart sends that value.
                If icStat2 = 704 Or icStat2 = 703 Then
                    'Alterando a data/hora de emissão
                    Dim sMsg As String = ""
                    Dim consultaChave As New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
                    wsConsultaChave(clsEmp, consultaChave, clsEmp.uf, sChave, "65", sMsg, "4.00")
                    If consultaChave.cStat = 217 Then
                        xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).ChildNodes.Item(0).ChildNodes.Item(6).InnerText = RetDataNowNFCe()
                        strXml = xmlDoc.InnerXml
                    End If
                End If

                ' This method sets no retry limit itself. Whether it stops depends only on what
                ' ValidaRejeicao returns.
                If icStat = 1 Or icStat = 2 Then
                    ' Reinicia
                    oAutorizacao = Nothing
                    GoTo Retorno_Inicio
                End If

                If (bSoAssinarXML = True Or (icStat2 = 225 Or icStat2 = 215 Or icStat2 = 703 Or icStat2 = 704)) Then
                    Dim xmlRetorno As New XmlDocument

                    ' If respXml is not well-formed XML, LoadXml throws, and the outer Catch
                    ' returns False.
                    xmlRetorno.LoadXml(strRetXml)

                    GeraLog("VelleTo", "Retorno dados Sefaz: " & icStat2, "clsNFCe", "wsAutorizacao", False, True, False, False)

                    If icStat2 = 225 Or icStat2 = 215 Or icStat2 = 703 Or icStat2 = 704 Then
                        'Caso seja erro de validação irá realizar uma consulta da chave, para verificar se realmente ela foi enviada (pois pode ter sido feito via site)
                        sChave = Mid(xmlRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(0).InnerText, 4)

' Each query round waits 800 ms before calling wsConsultaChave. ValidaRejeicao returning 1 below
' loops back here.
Retorno_Consulta:
                        Dim strMsgConsultaChave As String = ""

                        System.Threading.Thread.Sleep(800)
                        GeraLog("VelleTo", "Iniciando consulta de Chave " & sChave, "clsNFCe", "wsAutorizacao", False, False, False, False)
                        retCStat = Nothing
                        retCStat = New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
                        wsConsultaChave(clsEmp, retCStat, clsEmp.uf, sChave, "65", strMsgConsultaChave, "4.00")

                        ' icStat2 now holds the query's code instead of the send's code.
                        icStat2 = retCStat.cstat
                        GeraLog("VelleTo", "Consulta de Chave efetuada, retEnvio2.cstat = " & retCStat.cstat & " / icStat = " & icStat2, "clsNFCe", "wsAutorizacao", False, False, False, False)

                        ' For 100 or 150 the query result replaces retEnvio, so
                        ' Confirma_Retorno_WS validates and builds the protocol from it. The
                        ' thirteenth element under infNFe's first child is set to the key's 35th
                        ' character.
                        If retCStat.cstat = 100 Or retCStat.cstat = 150 Then
                            'Transmitida, assim será atualizado o xml de retorno corretamente
                            xmlDoc.LoadXml(strRetXml)
                            xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(0).InnerText = sChave
                            retCStat.protNFe.infProt.chNFe = sChave
                            xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).ChildNodes.Item(0).ChildNodes.Item(12).InnerText = Mid(sChave, 35, 1)
                            retEnvio = retCStat
                            retEnvio.cStat = retCStat.cstat
                        ElseIf retCStat.cstat = 101 And strMsgConsultaChave <> "" Then
                            xmlDoc.LoadXml(strMsgConsultaChave)
                            strRetXml = strMsgConsultaChave
                            xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(0).InnerText = sChave
                            xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).ChildNodes.Item(0).ChildNodes.Item(12).InnerText = Mid(sChave, 35, 1)
                            retCStat.protNFe.infProt.chNFe = sChave
                            retEnvio = retCStat
                            retEnvio.cStat = retCStat.cstat
                        Else
                            ' Code 526 skips ValidaRejeicao entirely, and retEnvio stays as it
                            ' was.
                            If retCStat.cstat <> 526 Then
                                icStat = 0
                                icStat = ValidaRejeicao(icStat2, Tentativa, sChave, retCStat, xmlDoc, strXml)
                                If icStat = 1 Then GoTo Retorno_Consulta 'Tentará consultar
                                If icStat = 2 Then GoTo Retorno_Inicio ' Reinicia
                            End If
                        End If
                    End If
                End If

                GeraLog("VelleTo", "Enviou dados para o Sefaz: " & retEnvio.cStat & " / " & retEnvio.xMotivo, "clsNFCe", "wsAutorizacao", False, True, False, False)

                ' If RetornoSefaz is set at this point, the error branch skips its body, and the
                ' method ends at the final Return False.
                If retEnvio.cStat = 108 Then
                    'Sefaz do estado paralisada, segue como falha na transmissão
                    GoTo Retorno_Erro_WS
                End If

' Reached from the normal path and from the error branch after a key query finds the note
' transmitted. icStat2 is worked out again from strRetorno.
Confirma_Retorno_WS:
                If Not retEnvio Is Nothing Then
                    strRetorno = retEnvio
                End If

                ValidaRetornoWS(strLayoutNFCe, clsEmp, strRetorno, icStat2, sMsg_cStat)

                GeraLog("VelleTo", "Validou Retorno Sefaz // icStat( " & icStat2 & ") / sxMotivo (" & sMsg_cStat & ")", "clsNFCe", "wsAutorizacao", False, True, False, False)

                If ValidacStatAut(icStat2) Then

                    xmlNFeProc = New XmlDocument
                    ' The envelope is created in the NFe namespace, with versao taken from the
                    ' proxy.
                    Dim xElem As XmlElement = xmlNFeProc.CreateElement("nfeProc", "http://www.portalfiscal.inf.br/nfe")
                    xmlNFeProc.AppendChild(xElem)
                    xElem.SetAttribute("versao", proxy.Versao)

                    Dim docImportNode As XmlNode

                    ' importa o nó doc, incluindo as informações filhas
                    xmlDoc.LoadXml(strRetXml)
                    ' The NFe element is taken from strRetXml, not from xmlDoc's earlier edits.
                    ' Changes made only to xmlDoc before this point are lost when it reloads.
                    docImportNode = xmlNFeProc.ImportNode(xmlDoc.DocumentElement, True)
                    xmlNFeProc.DocumentElement.AppendChild(docImportNode)

                    ' importa o nó protNFe
                    xmlProtNFe = New XmlDocument
                    xmlProtNFe = FuncoesNFe.Serializar(retEnvio.protNFe, Nothing)

                    ' The infProt Id is "NFe" plus the protocol number. nProt 123 gives "NFe123".
                    xmlProtNFe("protNFe")("infProt").SetAttribute("Id", "NFe" & retEnvio.protNFe.infProt.nProt)

                    docImportNode = xmlNFeProc.ImportNode(xmlProtNFe.DocumentElement, True)
                    xmlNFeProc.DocumentElement.AppendChild(docImportNode)

                    'GESTAO ONLINE
                    If Trim(xmlTagLinear) <> "" Then
                        xmlProtNFe.LoadXml(xmlTagLinear)

                        docImportNode = xmlNFeProc.ImportNode(xmlProtNFe.DocumentElement, True)
                        xmlNFeProc.DocumentElement.AppendChild(docImportNode)
                    End If

                    ' atribui o xml protocolado para a variavel de retorno
                    strRetXml = xmlNFeProc.InnerXml

                    ' Text replacement drops an empty xmlns from the protNFe tag, so protNFe is
                    ' read in nfeProc's namespace. It matches only the exact text 'protNFe
                    ' versao="<Versao>" xmlns=""'. For example, 'protNFe versao="4.00" xmlns=""'
                    ' becomes 'protNFe versao="4.00"'.
                    strRetXml = Replace(strRetXml, "protNFe versao=""" & proxy.Versao & """ xmlns=""""", "protNFe versao=""" & proxy.Versao & """")

                    GeraLog("VelleTo", "Confirmando retorno sefaz = True", "clsNFCe", "wsAutorizacao", False, True, False, False)

                    Return True
                Else
                    GeraLog("VelleTo", "icStat INVÁLIDO!!!", "clsNFCe", "wsAutorizacao", False, True, False, False)
                    ' On rejection the caller gets the serialized protNFe of the send response in
                    ' strRetXml. A retEnvio taken from a key query is replaced by RetornoSefaz
                    ' here.
                    If Not oAutorizacao.RetornoSefaz Is Nothing Then
                        retEnvio = oAutorizacao.RetornoSefaz

                        xmlProtNFe = New XmlDocument
                        xmlProtNFe = FuncoesNFe.Serializar(retEnvio.protNFe, Nothing)

                        strRetXml = xmlProtNFe.InnerXml
                    End If

                    GeraLog("VelleTo", "Não conseguiu enviar os dados para a sefaz: " & strRetXml, "clsNFCe", "wsAutorizacao", False, True, False, False)

                    Return False
                End If
            Else

Retorno_Erro_WS:
                ' This body runs only when the send left no response object. The caller gets
                ' strRetorno as Nothing and the GetErros text after a three-second pause.
                If oAutorizacao.RetornoSefaz Is Nothing Then
                    strRetorno = Nothing

                    System.Threading.Thread.Sleep(3000)

                    strErros = oAutorizacao.GetErros 'segmento indisponível, Fora do horário de operação. O serviço é prestado de 7:00h às 22:00h (horário de Brasília).  Desculpe o transtorno.
                    strRetXml = respXml
                    CriarArquivoLog("Validar transmissão da chave em erro (Retorno ws false)...", "", "", False, False, False)
                    ' The key is queried only when IsConnected is True and no error text was
                    ' reported. The query writes its message into strRetXml.
                    If IsConnected("") And strErros.Trim = "" Then
                        'Verifica se a chave foi enviada
                        retEnvio = New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
                        sChave = Mid(xmlDoc.GetElementsByTagName("NFe").Item(0).ChildNodes.Item(0).Attributes.Item(0).InnerText, 4)
                        wsConsultaChave(clsEmp, retEnvio, clsEmp.uf, sChave, 65, strRetXml, strLayoutNFCe)
                        If Not retEnvio Is Nothing Then
                            CriarArquivoLog("Validando Retorno Consulta Chave retEnvio.cstat = " & retEnvio.cstat, "", "", False, False, False)
                            ' Only cStat 100 is examined here. In this branch a ValidaRejeicao
                            ' result of 1 restarts the pass rather than querying again.
                            If retEnvio.cstat = 100 Then
                                ValidaRetornoWS(strLayoutNFCe, clsEmp, retEnvio, icStat2, sMsg_cStat)
                                CriarArquivoLog("Validando RetornoWS icStat = " & icStat2 & " / strErros: " & strErros, "", "", False, False, False)
                                icStat = 0
                                'Validações do WS
                                icStat = ValidaRejeicao(icStat2, Tentativa, sChave, retEnvio, xmlDoc, strXml)
                                If icStat = 1 Then
                                    ' Reinicia
                                    oAutorizacao = Nothing
                                    GoTo Retorno_Inicio
                                End If
                                ' For an authorized code with no errors, strRetXml is set back to
                                ' the sent document and control rejoins the normal path to build
                                ' nfeProc.
                                If (icStat2 = 100 Or icStat2 = 150) And strErros.Trim = "" Then
                                    'TRANSMITIDA, VALIDA O UTILIZADO NOS TESTES
                                    strRetXml = respXml
                                    CriarArquivoLog("Sefaz gerou erro na transmissão, porem a chave foi transmitida...", "", "", False, False, False)
                                    GoTo Confirma_Retorno_WS
                                End If
                            End If
                        Else
                            CriarArquivoLog("Não foi possível ter retorno da chave.", "", "", False, False, False)
                        End If
                    Else
                        If strErros.Trim = "" Then
                            CriarArquivoLog("Não foi possível validar a chave", "", "", False, False, False)
                        Else
                            CriarArquivoLog("Não foi possível validar a chave, sem acesso a INTERNET.", "", "", False, False, False)
                        End If
                    End If

                    ' strXml goes back to the caller in the same namespace-free form that each
                    ' pass produces at its start.
                    strXml = Replace(strXml, "xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
                    strXml = Replace(strXml, "xmlns=""http://www.w3.org/2000/09/xmldsig#""", "")

                    If strErros.Trim <> "" Then
                        GeraLog("VelleTo", "EnviarSefaz2 Erro: " & strErros, "clsNFCe", "wsAutorizacao", False, True, False, False)
                    End If

                    Return False
                End If
            End If

        Catch ex As Exception
            ' Any exception ends here, including one from the service delegate or from parsing a
            ' response. The method returns False, and strRetorno keeps whatever it last held.
            GeraLog("VelleTo", "EnviarSefaz2 Erro: " & strErros, "clsNFCe", "wsAutorizacao", False, True, False, False)
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
            Return False
        End Try

        Return False
    End Function


End Class
