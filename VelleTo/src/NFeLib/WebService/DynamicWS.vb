' Builds a SOAP 1.2 client at run time from a WSDL text, compiles it, and calls one web method
' through reflection with an XML document, turning the reply into a typed object. The constructor
' gets the WSDL, class name and method name from SefazXmlWsdl.Servico and passes the WSDL to
' CreateAssembly, which stores the compiled results in assemblyWS. Every public service method
' funnels into EnviarSefaz, which creates the proxy and sets its URL, timeout, SOAP version,
' optional header and client certificate. It then runs mEnvioSefaz on a separate thread and polls
' once a second; the two share objEnvioSefaz, objRetornoWS and iTipoRetTr. Errors are caught and
' their message kept in msgErros for GetErros.
Imports System
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Net
Imports System.Reflection
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Services.Description
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports VelleTo.NFeLib.Classes
Imports System.Text

Namespace NFeLib.WebService

    Public Class DynamicWS
        Implements IWebService

        ''' <summary>
        ''' Milliseconds. EnviarSefaz clamps this to 6000..14000 and writes the clamped value back
        ''' here, so it stays clamped until Timeout is set again.
        ''' </summary>
        Private m_timeout As Integer = 30000
        Private nfeConfig As ConfigServWeb
        Private certDig As X509Certificate2
        ''' <summary>
        ''' Stays Nothing unless CreateAssembly compiles without errors; EnviarSefaz returns Nothing
        ''' while it is unset.
        ''' </summary>
        Private assemblyWS As CompilerResults
        Private msgErros As String = String.Empty
        ''' <summary>
        ''' Supplies the WSDL text to CreateAssembly, the class name to CreateInstance in
        ''' EnviarSefaz and the method name to mEnvioSefaz.
        ''' </summary>
        Private servico As SefazXmlWsdl = Nothing
        ''' <summary>
        ''' Created anew on each EnviarSefaz call and read by mEnvioSefaz on the worker thread.
        ''' </summary>
        Private objEnvioSefaz As Object
        ''' <summary>
        ''' Written by the worker thread; the poll loop in EnviarSefaz waits for it to become
        ''' non-Nothing.
        ''' </summary>
        Private objRetornoWS As Object
        ''' <summary>
        ''' Status shared with the worker: 0 is reset before the thread starts, 1 means a reply
        ''' arrived, 9 means the invoke threw, and 999 means the poll loop ran out of time.
        ''' </summary>
        Private iTipoRetTr As Integer

        ''' <summary>
        ''' Versao do Layout da SEFAZ
        ''' </summary>
        Private VersaoLayoutNFCe As String

        ''' <summary>
        ''' The constructor never throws. If the description lookup or compilation fails, assemblyWS
        ''' stays Nothing, every service call returns Nothing, and the reason is in GetErros.
        ''' </summary>
        ''' <summary>
        ''' As NFeLib creates it from ConfigGeral.IWebService: the 4.00 layout.
        ''' </summary>
        Public Sub New(nfeConfig As ConfigServWeb, certificadoDigital As X509Certificate2)
            ' Under "4.00", EnviarSefaz always turns cabecMsg off, so this constructor never sends
            ' the header object.
            Me.New(nfeConfig, certificadoDigital, "4.00")
        End Sub

        Public Sub New(nfeConfig As ConfigServWeb, certificadoDigital As X509Certificate2, VersaoLayout As String)
            Try
                Dim pStr As String = nfeConfig.Url
                Me.nfeConfig = nfeConfig
                Me.VersaoLayoutNFCe = VersaoLayout

                Me.certDig = certificadoDigital

                Me.servico = SefazXmlWsdl.Servico(nfeConfig.NomeClasse, nfeConfig.NomeMetodo)

                ' ServiceDescription.Read in CreateAssembly takes a stream, so the WSDL string is
                ' wrapped as UTF-8 bytes.
                Dim requestStream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(servico.Wsdl))

                Me.CreateAssembly(requestStream)

            Catch ex As Exception
                ' Reached when, for example, nfeConfig is Nothing and reading Url throws;
                ' assemblyWS then stays Nothing.
                msgErros = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Seta o valor do timeout para o WebService
        ''' </summary>
        Public WriteOnly Property Timeout As Integer Implements IWebService.Timeout
            Set(value As Integer)
                ' Takes effect on the next EnviarSefaz call, where 30000 becomes 14000 and 2000
                ' becomes 6000.
                m_timeout = value
            End Set
        End Property

        Public ReadOnly Property GetErros() As String Implements IWebService.GetErros
            Get
                ' Holds only the latest message; a later successful call does not clear it.
                Return msgErros
            End Get
        End Property

#Region "Webservice Autorizacao"
        ''' <summary>
        ''' The only service method that passes objRetCont through. When EnviarSefaz returns Nothing
        ''' after a timeout or connection error, the status object it filled in is returned instead.
        ''' </summary>
        Public Function NFeAutorizacao(ByVal xmlDoc As XmlDocument, Optional ByVal objRetCont As Object = Nothing) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe Implements IWebService.NFeAutorizacao
            Try
                Dim retorno As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe = Nothing

                CriarArquivoLog("xmlDoc: " & xmlDoc.InnerXml, "NFeAutorizacao", "DynamicWS", False, False, False)

                ' The named argument passes the local objRetCont by reference, so the new
                ' retEnviNFe that EnviarSefaz creates comes back into it.
                retorno = EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe)(xmlDoc, objRetCont:=objRetCont)

                If retorno Is Nothing Then
                    ' If assemblyWS is Nothing, objRetCont is still the caller's value, which is
                    ' Nothing by default, so the result is Nothing.
                    retorno = DirectCast(objRetCont, LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe)
                End If

                Return retorno
            Catch ex As Exception
                CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "NFeAutorizacao", "DynamicWS", False, False, False)
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "Webservice RetAutorizacao"
        Public Function NFeRetAutorizacao(ByVal xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe Implements IWebService.NFeRetAutorizacao
            Try
                ' Passes no objRetCont, so after a timeout or connection error the caller only
                ' gets Nothing.
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "Webservice ConsultaProtocolo"
        Public Function NFeConsultaProtocolo(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe Implements IWebService.NFeConsultaProtocolo
            Try
                ' Same path as the other services: the request goes through EnviarSefaz with
                ' header and deserialization at their defaults.
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "Webservice RecepcaoEvento"
        Public Function RecepcaoEvento(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento Implements IWebService.RecepcaoEvento
            Try
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "Webservice Inutilizacao"
        ''' <summary>
        ''' Executar o webservice "NFeInutilizacao"
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe</returns>
        Public Function NFeInutilizacao(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe Implements IWebService.NFeInutilizacao
            Try
                ' Errors thrown outside EnviarSefaz's own Try land here and become Nothing plus a
                ' message in GetErros.
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "Webservice StatusServico"
        ''' <summary>
        ''' Executar o webservice "NFeStatusServico"
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ</returns>
        Public Function NFeStatusServico(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ Implements IWebService.NFeStatusServico
            Try
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "NFeDownloadNF"
        ''' <summary>
        ''' Executar o webservice "NFeDownloadNF"
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe</returns>
        Public Function NFeDownloadNF(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe Implements IWebService.NFeDownloadNF
            Try
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region 'Fim NFeDownloadNF

#Region "NFeDistribuicaoDFe"
        ''' <summary>
        ''' Executar o webservice "NFeDistribuicaoDFe"
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.retDistDFeInt</returns>
        Public Function NFeDistribuicaoDFe(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.retDistDFeInt Implements IWebService.NFeDistribuicaoDFe
            Try
                ' deserializar False returns the raw reply instead of running DeserializarNFe;
                ' cabecMsg False skips the header whatever the layout.
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.retDistDFeInt)(xmlDoc, True, False)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function
#End Region 'Fim NFeDistribuicaoDFe

#Region "Webservice ConsultaCadastro"

        ''' <summary>
        ''' Executar o webservice "ConsultaCadastro"
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.retConsCad</returns>
        Public Function NFeConsultaCadastro(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.retConsCad Implements IWebService.NFeConsultaCadastro
            Try
                ' The generic argument fixes which type DeserializarNFe targets.
                Return EnviarSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.retConsCad)(xmlDoc)
            Catch ex As Exception
                msgErros = ex.Message
                Return Nothing
            End Try
        End Function

#End Region

#Region "Funcoes"

        ''' <summary>
        ''' Set to Nothing at the start of each EnviarSefaz call and to a copy of the raw reply when
        ''' one arrives, so after a failure it stays Nothing.
        ''' </summary>
        Private m_XmlRetornoSefaz As XmlDocument

        Public Property XmlRetornoSefaz() As XmlDocument Implements IWebService.XmlRetornoSefaz
            Get
                Return m_XmlRetornoSefaz
            End Get
            Set(ByVal value As XmlDocument)
                m_XmlRetornoSefaz = value
            End Set
        End Property

        ''' <summary>
        ''' Executar o webservices de cada método
        ''' </summary>
        ''' <param name="xmlDoc">XmlDocument</param>
        ''' <returns>Retorno do webservice do tipo T</returns>
        Private Function EnviarSefaz(Of T As {Class, New})(ByVal xmlDoc As XmlDocument, Optional ByVal deserializar As Boolean = True, Optional ByVal cabecMsg As Boolean = True, Optional ByRef objRetCont As Object = Nothing) As T
            Try
                ' Sets the process-wide ServicePointManager setting, so it also affects other HTTP
                ' connections in the same process.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                XmlRetornoSefaz = Nothing
                CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... Início!", "", "", False, False, False)

                If Me.assemblyWS IsNot Nothing Then

                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... NomeClasse", "", "", False, False, False)
                    ' Returns Nothing if the generated assembly has no class by that name; the
                    ' next SetPropertyValue then throws and the outer Catch handles it.
                    objEnvioSefaz = Me.assemblyWS.CompiledAssembly.CreateInstance(Me.servico.NomeClasse)

                    'Atribuir a URL do serviço
                    SetPropertyValue(objEnvioSefaz, "Url", nfeConfig.Url)
                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... URL", "", "", False, False, False)

                    'Seta o tempo de timeout para a conexao.
                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... Timeout", "", "", False, False, False)
                    ' Example: a Timeout of 30000 leaves these two lines as 14000, and 2000
                    ' becomes 6000.
                    If m_timeout < 6000 Then m_timeout = 6000
                    If m_timeout > 14000 Then m_timeout = 14000
                    SetPropertyValue(objEnvioSefaz, "Timeout", m_timeout)

                    'Seta o versão do soap
                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... SoapProtocolo", "", "", False, False, False)
                    ' Must match the "Soap12" protocol used when the proxy was generated.
                    SetPropertyValue(objEnvioSefaz, "SoapVersion", Protocols.SoapProtocolVersion.Soap12)

                    ' Versão 4.00 não utiliza mais a tag cabecMsg
                    If VersaoLayoutNFCe = "4.00" Then
                        ' Overrides the caller's argument, so under layout "4.00" even the default
                        ' True sends no header.
                        cabecMsg = False
                    End If
                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... Cabeçalho: " & cabecMsg.ToString(), "", "", False, False, False)

                    If cabecMsg Then
                        'Informações de Cabeçalho da Classe
                        Dim objCabecMsg As Object = Me.assemblyWS.CompiledAssembly.CreateInstance("nfeCabecMsg")
                        ' nfeCabecMsg must be a generated class with public properties cUF and
                        ' versaoDados; otherwise SetPropertyValue throws.
                        SetPropertyValue(objCabecMsg, "cUF", nfeConfig.CodUF)
                        SetPropertyValue(objCabecMsg, "versaoDados", nfeConfig.Versao)
                        SetPropertyValue(objEnvioSefaz, "nfeCabecMsgValue", objCabecMsg)
                    End If

                    'Instanciar o certificado digital
                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... Instanciar certificado digital(" & certDig.Subject & ")", "", "", False, False, False)
                    ' ClientCertificates and Add are reached by late binding because the proxy
                    ' type is only known at run time; the certificate goes into the proxy's
                    ' certificate collection.
                    Dim objCertNFe As Object = objEnvioSefaz.GetType.InvokeMember("ClientCertificates", BindingFlags.GetProperty, Nothing, objEnvioSefaz, New Object() {})
                    objCertNFe.GetType.InvokeMember("Add", BindingFlags.InvokeMethod, Nothing, objCertNFe, New Object() {certDig})

                    CriarArquivoLog("Thread envio XML(" & xmlDoc.InnerXml & ")", "", "", False, False, False)

                    Dim iTimeout As Integer
                    ' Resets the shared state so the poll loop cannot see the previous call's
                    ' reply or status.
                    iTipoRetTr = 0
                    objRetornoWS = Nothing

                    ' mEnvioSefaz takes the XmlDocument passed to Start as its single argument.
                    Dim thread As New Threading.Thread(AddressOf Me.mEnvioSefaz)
                    thread.Start(xmlDoc)

                    While objRetornoWS Is Nothing

                        ' Example: with m_timeout 14000 the limit is 14000/1000 + 1 = 15 passes of
                        ' about one second; with 6000 it is 7. The proxy's own timeout is shorter,
                        ' so a slow server usually makes the worker report 9 first.
                        If iTimeout >= ((m_timeout / 1000) + 1) Then
                            'Abortar a thread antes do controle de retorno do VB
                            CriarArquivoLog("TimeOut da thread esgotado. A thread vai ser abortada!", "", "", False, False, False)
                            ' Set before aborting so that the code after the loop reports the
                            ' time-out case.
                            iTipoRetTr = 999
                            thread.Abort()
                            Exit While
                        End If

                        'Exibir mensagem de erro parametrizada
                        If iTipoRetTr = 9 Then
                            ' The worker signalled an exception, so polling stops without waiting
                            ' for the time limit.
                            CriarArquivoLog("Ocorreu um erro ao tentar conexão com o WS!", "", "", False, False, False)

                            'Abortar a thread antes do controle de retorno do VB
                            thread.Abort()
                            Exit While
                        End If

                        iTimeout = iTimeout + 1
                        ' A reply is noticed only after the current one-second sleep ends.
                        Threading.Thread.Sleep(1000)
                    End While

                    ' Replaces the caller's object with a new retEnviNFe whatever T is; this is
                    ' what NFeAutorizacao gets back by reference.
                    objRetCont = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe

                    CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... retorno => OK", "", "", False, False, False)
                    If objRetornoWS IsNot Nothing Then
                        ' The generated method's return value is cast as XmlNode; its OuterXml is
                        ' copied into a new XmlRetornoSefaz document.
                        Dim nodeRetorno As XmlNode = DirectCast(objRetornoWS, XmlNode)
                        XmlRetornoSefaz = New XmlDocument()
                        XmlRetornoSefaz.LoadXml(nodeRetorno.OuterXml)
                        CriarArquivoLog("Depuração EnviarSefaz/DynamicWS... retorno => " & nodeRetorno.OuterXml, "", "", False, False, False)

                        If deserializar Then
                            'Deserializar o retorno do webservice de acordo com o seu tipo
                            Try
                                ' The normal path: the reply XML parsed directly as T.
                                Return Funcoes.FuncoesNFe.DeserializarNFe(Of T)(nodeRetorno.OuterXml)
                            Catch o As Exception

                                ' Tratamento de serialização para rejeições de bloqueio
                                Dim TmpRetLote As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe = Funcoes.FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe)(nodeRetorno.OuterXml)
                                ' Fallback: the reply is parsed as retConsReciNFe and only cStat
                                ' and xMotivo are copied into a retEnviNFe; if this parse throws
                                ' too, the outer Catch sets 9003 on objRetCont.
                                Dim TmpRetEnv As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe = New LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe() With {.cStat = CStr(TmpRetLote.cStat), .xMotivo = TmpRetLote.xMotivo}
                                ' The retEnviNFe is serialized and read back as T, so when T is
                                ' retEnviNFe the result holds only those two fields.
                                Return Funcoes.FuncoesNFe.DeserializarNFe(Of T)(Funcoes.FuncoesNFe.Serializar(TmpRetEnv, Nothing).InnerXml)
                            End Try
                        Else
                            Return CType(CType(XmlRetornoSefaz, Object), T)
                        End If
                    Else

                        ' Only the worker-error (9) and time-out (999) cases set cstat and
                        ' xmotivo; cUf and tpamb are copied from the configuration in both cases.
                        Select Case iTipoRetTr
                            Case 9
                                objRetCont.cstat = 9003
                                objRetCont.xmotivo = "Serviço fora de operação ou erro na conexão"
                            Case 999
                                objRetCont.cstat = 9016
                                objRetCont.xmotivo = "Contingencia - Timeout CydeRo excedido"
                        End Select
                        objRetCont.cUf = nfeConfig.CodUF
                        objRetCont.tpamb = nfeConfig.TpAmb

                        ' Nothing tells NFeAutorizacao to return objRetCont instead.
                        Return Nothing

                    End If
                Else
                    ' Leaves objRetCont and msgErros untouched, so the construction error stays
                    ' readable in GetErros.
                    Return Nothing
                End If

            Catch ex As Exception

                ' An exception after the new retEnviNFe was assigned marks that object with 9003;
                ' one raised earlier marks the caller's object, if one was passed.
                If objRetCont IsNot Nothing Then
                    objRetCont.cstat = 9003
                    objRetCont.xmotivo = "Serviço fora de operação ou erro na conexão"
                    objRetCont.cUf = nfeConfig.CodUF
                    objRetCont.tpamb = nfeConfig.TpAmb
                End If

                CriarArquivoLog("Erro ao tentar enviar o xml ao sefaz => " & ex.Message & " / " & ex.StackTrace, "EnviarSefaz", "DynamicWS", False, False, False)

                msgErros = ex.Message
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Runs on the worker thread. It looks up the method by name on the proxy's run-time type
        ''' and invokes it with the document as its only argument. A Nothing reply leaves iTipoRetTr
        ''' at 0, so the poller waits until the time limit.
        ''' </summary>
        Private Sub mEnvioSefaz(xmlDoc As XmlDocument)

            Try
                Dim instr As MethodInfo = objEnvioSefaz.GetType().GetMethod(servico.NomeMetodo)
                ' objRetornoWS is assigned before the flag, and the poll loop checks objRetornoWS,
                ' so the loop ends as soon as this assignment lands.
                objRetornoWS = instr.Invoke(objEnvioSefaz, New Object() {xmlDoc})

                If objRetornoWS IsNot Nothing Then
                    iTipoRetTr = 1
                End If

            Catch ex As Exception
                CriarArquivoLog("mEnvioSefaz Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                CriarArquivoLog("servico.NomeMetodo = " & servico.NomeMetodo, "", "", False, False, False)
                CriarArquivoLog("Falha ao tentar estabelecer conexão com o WebService", "", "", False, False, False)

                ' Picked up by the poll loop on its next pass, which stops it without waiting for
                ' the time limit.
                iTipoRetTr = 9
            End Try

        End Sub

        ''' <summary>
        ''' Altera ou insere o valor de uma propriedade no objeto informado
        ''' </summary>
        ''' <param name="instance">Instância do objeto</param>
        ''' <param name="propertyName">Nome da propriedade do objeto</param>
        ''' <param name="novoValor">Novo valor para a propriedade do objeto</param>
        Private Sub SetPropertyValue(instance As Object, propertyName As String, novoValor As Object)
            ' GetProperty returns Nothing for a missing or non-public property, and SetValue then
            ' throws; every caller sits inside a Try that catches it.
            Dim property_ As PropertyInfo = instance.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
            property_.SetValue(instance, novoValor, Nothing)
        End Sub

        Private Sub CreateAssembly(requestStream As Stream)
            Try

                ' A malformed WSDL throws here; the Catch records the message and assemblyWS stays
                ' Nothing.
                Dim servDesc As ServiceDescription = ServiceDescription.Read(requestStream)

                'Cria e exporta a WSDL
                Dim importer As ServiceDescriptionImporter = New ServiceDescriptionImporter() With {
                    .ProtocolName = "Soap12"
                }
                ' Registered with no application name or base URL, so the address comes only from
                ' the Url set in EnviarSefaz.
                importer.AddServiceDescription(servDesc, Nothing, Nothing)

                importer.Style = ServiceDescriptionImportStyle.Client
                ' Makes the generated classes expose properties, which SetPropertyValue needs
                ' because it looks up properties, not fields.
                importer.CodeGenerationOptions = CodeGenerationOptions.GenerateProperties

                'Cria um proxy para a WDSL
                Dim nmspace As CodeNamespace = New CodeNamespace()
                Dim unit1 As CodeCompileUnit = New CodeCompileUnit()
                unit1.Namespaces.Add(nmspace)

                ' Import adds the generated client classes to nmspace; any nonzero warning flags
                ' stop compilation, and the flag names go to msgErros.
                Dim warning As ServiceDescriptionImportWarnings = importer.Import(nmspace, unit1)
                If (warning = 0) Then

                    ' Code Generation
                    Dim provider1 As CodeDomProvider = CodeDomProvider.CreateProvider("CSharp")

                    ' The generated C# code is compiled against these four framework assemblies,
                    ' which cover the types the proxy uses.
                    Dim parameter As CompilerParameters = New CompilerParameters(New String() {"System.dll", "System.Xml.dll", "System.Web.Services.dll", "System.Data.dll"})

                    Dim results As CompilerResults = provider1.CompileAssemblyFromDom(parameter, unit1)
                    If results.Errors.HasErrors Then
                        assemblyWS = Nothing
                        ' Only the first compiler error is kept for GetErros.
                        msgErros = results.Errors(0).ToString()
                    Else
                        assemblyWS = results
                    End If
                Else
                    assemblyWS = Nothing
                    msgErros = warning.ToString()
                End If

            Catch ex As Exception
                msgErros = ex.Message
            End Try
        End Sub

#End Region

    End Class

End Namespace
