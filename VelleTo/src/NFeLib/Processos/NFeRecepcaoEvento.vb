' Builds an NF-e event (cancellation, cancellation by substitution, correction letter or recipient
' manifestation), signs it, optionally checks it against an XSD and posts it to the event
' reception web service. Call one of the preparation methods first: each one fills eventoNFe and
' pathSchema, and EnviarSefaz then serializes and signs them. The signed document is kept in
' xmlAssinado and passed to ProcEnvioSefaz. ProcEnvioSefaz wraps it in a lot and stores the
' response, raw XML and error text on the base class. Failures are reported through GetErros, not
' thrown to the caller.
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Status

Namespace NFeLib.Processos
    ''' <summary>
    ''' Classe utilizada para o envio dos XML na versão 3.00 para o Webservice da Sefaz 
    ''' para os serviços de eventos.
    ''' </summary>
    Public Class NFeRecepcaoEvento : Inherits BaseEnvioSefaz(Of retEnvEvento)
        ''' <summary>
        ''' Set by CancelamentoNFe, CCeNFe or ManifDest; each call replaces the event built by the
        ''' previous one.
        ''' </summary>
        Private eventoNFe As evento = Nothing
        ''' <summary>
        ''' XSD path under AppPathINI, chosen by the preparation method to match the event type.
        ''' </summary>
        Private pathSchema As String = String.Empty
        ''' <summary>
        ''' Starts True, and ManifDest is the only method that sets it to False.
        ''' </summary>
        Private validarSchema As Boolean = True
        ''' <summary>
        ''' Passed to Assinar and afterwards copied into XmlAssinaturaDigital on the base class.
        ''' </summary>
        Private xmlAssDig As XmlElement = Nothing

        ''' <summary>
        ''' Public so callers can read the signed event after sending; ProcEnvioSefaz builds the lot
        ''' from it.
        ''' </summary>
        Public xmlAssinado As XmlDocument = Nothing

        Public Sub New()
            RetornoSefaz = Nothing
            GetErros = String.Empty
        End Sub

        Public Sub CancelamentoNFe(seqEvento As String, chaveNFe As String, cnpjEmpresa As String,
                                   numProtAutNFe As String, motivoCanc As String, Optional chNFeRef As String = "", Optional sDataHoraNF As String = "")
            ' An empty chNFeRef selects plain cancellation. Any referenced key selects
            ' cancellation by substitution, which passes that key to GerarEventoNFe and uses a
            ' different schema file.
            If (chNFeRef = "") Then
                eventoNFe = FuncoesNFe.GerarEventoNFe(ConfigServicoWs.Versao, ConfigServicoWs.TpAmb, seqEvento, chaveNFe, ConfigServicoWs.CodUF, cnpjEmpresa, "Cancelamento",
                                                  TipoEvento.CancelamentoNFe, "", sDataHoraNF)
                pathSchema = AppPathINI & "SchemaNFe\EventoCancNFe\eventoCancNFe_v1.00.xsd"
            Else
                eventoNFe = FuncoesNFe.GerarEventoNFe(ConfigServicoWs.Versao, ConfigServicoWs.TpAmb, seqEvento, chaveNFe, ConfigServicoWs.CodUF, cnpjEmpresa, "Cancelamento",
                                                  TipoEvento.CancelamentoSubst, chNFeRef, sDataHoraNF)
                pathSchema = AppPathINI & "SchemaNFe\EventoCancSubst\eventoCancSubst_v1.00.xsd"
            End If

            ' Protocol and justification are set after generation so both cancellation branches
            ' share them.
            eventoNFe.infEvento.detEvento.nProt = numProtAutNFe
            eventoNFe.infEvento.detEvento.xJust = motivoCanc
        End Sub

        Public Sub CCeNFe(seqEvento As String, chaveNFe As String, cnpjEmpresa As String,
                                   textoCorrecao As String)
            ' Reads ConfigServico, while cancellation and sending read ConfigServicoWs.
            eventoNFe = FuncoesNFe.GerarEventoNFe(ConfigServico.Versao, ConfigServico.TpAmb, seqEvento, chaveNFe, ConfigServico.CodUF, cnpjEmpresa, "Carta de Correção",
                                                  TipoEvento.CartaCorrecao, "", "")
            eventoNFe.infEvento.detEvento.xCorrecao = textoCorrecao
            ' Fixed usage-conditions text placed in every correction letter; the caller supplies
            ' only xCorrecao.
            eventoNFe.infEvento.detEvento.xCondUso = "A Carta de Correção é disciplinada pelo § 1º-A do art. 7º do Convênio S/N, de 15 de dezembro de 1970 e pode ser utilizada para regularização de erro ocorrido na emissão de documento fiscal, desde que o erro não esteja relacionado com: I - as variáveis que determinam o valor do imposto tais como: base de cálculo, alíquota, diferença de preço, quantidade, valor da operação ou da prestação; II - a correção de dados cadastrais que implique mudança do remetente ou do destinatário; III - a data de emissão ou de saída."

            pathSchema = AppPathINI & "SchemaNFe\CCe\CCe_v1.00.xsd"
        End Sub

        Public Sub ManifDest(seqEvento As String, chaveNFe As String, cnpjEmpresa As String, tipoEvento As TipoEvento,
                                   descEvento As String)
            eventoNFe = FuncoesNFe.GerarEventoNFe(ConfigServico.Versao, ConfigServico.TpAmb, seqEvento, chaveNFe, ConfigServico.CodUF, cnpjEmpresa, descEvento,
                                                  tipoEvento, "", "")
            ' The schema file name comes from the numeric event code. Here validarSchema is set
            ' False and nothing resets it, so later events on this instance are also sent without
            ' schema validation.
            pathSchema = AppPathINI & "SchemaNFe\EventoManifDest\e" & CInt(tipoEvento).ToString & "_v1.00.xsd"
            validarSchema = False
        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim sErros As String = String.Empty
                ' ValidaDados returns True when it found problems; their text becomes GetErros and
                ' nothing is signed or sent.
                If (ValidaDados(sErros) = True) Then
                    GetErros = sErros
                    Return
                End If
                Dim xmlContent = FuncoesNFe.Serializar(eventoNFe, Nothing)
                ' Signs the infEvento element of the serialized event with the instance
                ' certificate.
                xmlAssinado = New CertificadoDigital().Assinar(xmlContent, "infEvento", Me.CertDigital, xmlAssDig, False)
                Me.XmlAssinaturaDigital = xmlAssDig

                ' Validation runs on the signed XML. If the schema check fails, xmlAssinado stays
                ' set but no request is made.
                If (validarSchema) Then
                    Dim sErrosSchema = ValidaXML.Validar(xmlAssinado, pathSchema, False)
                    ' An empty result from ValidaXML.Validar means the document passed the schema.
                    If (System.String.IsNullOrEmpty(sErrosSchema)) Then
                        ProcEnvioSefaz()
                    Else
                        GetErros = "ERROS NA VALIDAÇÃO DO SCHEMA XML. VERIFIQUE A MENSAGEM ABAIXO: " & sErrosSchema
                    End If
                Else
                    ProcEnvioSefaz()
                End If

            Catch e As Exception
                GetErros = e.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                ' Wraps the single signed event in an event lot with identifier 1.
                Dim xmlEventoNFe = FuncoesNFe.GerarLoteEventoNFe(xmlAssinado, 1)
                ' Declared As Object, so RecepcaoEvento, Timeout and the result properties are
                ' resolved late, at run time.
                Dim NFeRecepEvento As Object = New WebService.WebRequestWSNew(ConfigServicoWs, CertDigital, "NFeRecepcaoEvento4")
                ' A TimeoutWS of 0 falls back to 20000 ms.
                NFeRecepEvento.Timeout = If(ConfigServicoWs.TimeoutWS = 0, 20000, ConfigServicoWs.TimeoutWS)
                RetornoSefaz = NFeRecepEvento.RecepcaoEvento(xmlEventoNFe)

                XmlRetornoSefaz = NFeRecepEvento.XmlRetornoSefaz
                ' Overwrites GetErros with the web request's error text even when that text is
                ' empty.
                GetErros = NFeRecepEvento.GetErros

            Catch e As Exception
                GetErros = e.Message
            End Try
        End Sub

    End Class
End Namespace
