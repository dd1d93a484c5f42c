' Asks the tax service to declare a range of NF-e numbers unused for a company, model, year and
' series. GerarDadosInut builds the InutNFe structure and its Id from the constructor values.
' EnviarSefaz serializes that structure, signs the infInut element with CertDigital and validates
' the signed document against the XSD for the configured layout version, calling ProcEnvioSefaz
' only when validation returns no message. Assinar builds and signs the same way without
' validating or sending. ProcEnvioSefaz sends whatever xmlAssinado holds, so signing must come
' first.
Imports System.Text
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Namespace NFeLib.Processos

    Public Class NFeInutilizacao
        Inherits BaseEnvioSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe)

        Private cnpjEmpresa As String = String.Empty
        Private modNF As String = String.Empty
        Private ano As String = String.Empty
        ''' <summary>
        ''' The serie, numNFIni and numNFFin values go into the XML as text, but they must also
        ''' convert with CInt or CLng when the Id is built.
        ''' </summary>
        Private serie As String = String.Empty
        Private numNFIni As String = String.Empty
        Private numNFFin As String = String.Empty
        Private justificativa As String = String.Empty

        Private xmlAssDig As XmlElement = Nothing
        ''' <summary>
        ''' This holds the signed request left by EnviarSefaz or Assinar, and it is the document
        ''' that ProcEnvioSefaz sends.
        ''' </summary>
        Public xmlAssinado As XmlDocument = Nothing
        Public envInutNFe As LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.InutNFe = Nothing


        Public Sub New(cnpjEmpresa As String, modNF As String, ano As String, serie As String, numNFIni As String, numNFFin As String, justificativa As String)
            MyBase.New()
            Me.cnpjEmpresa = cnpjEmpresa
            Me.modNF = modNF
            Me.ano = ano
            Me.serie = serie
            Me.numNFIni = numNFIni
            Me.numNFFin = numNFFin
            Me.justificativa = justificativa

            MyBase.RetornoSefaz = Nothing
            MyBase.GetErros = String.Empty


        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty
                ' A True result from ValidaDados means errors were found, so nothing is built or
                ' sent.
                If (ValidaDados(erros)) Then
                    MyBase.GetErros = erros
                Else
                    GerarDadosInut()

                    Dim xml As XmlDocument = FuncoesNFe.Serializar(Me.envInutNFe, Nothing)
                    Dim vDirSchemas As String = ""
                    xmlAssDig = Nothing
                    ' The infInut element of the serialized request is signed with the configured
                    ' certificate.
                    xmlAssinado = (New CertificadoDigital).Assinar(xml, "infInut", CertDigital, xmlAssDig, False)
                    Dim versaoLeiaute As Object = ConfigServicoWs.Versao
                    ' The schema file is chosen by layout version: "3.10" reads from the 310
                    ' folder and "4.00" from the 400 folder.
                    If (versaoLeiaute = "3.10") Then
                        vDirSchemas = AppPathINI & "SchemaNFe\310\inutNFe_v3.10.xsd"
                    ElseIf (versaoLeiaute = "4.00") Then
                        vDirSchemas = AppPathINI & "SchemaNFe\400\inutNFe_v4.00.xsd"
                    End If
                    Dim erro As String = ValidaXML.Validar(Me.xmlAssinado, vDirSchemas, False)
                    ' ValidaXML returns Nothing or an empty string when the document matches the
                    ' schema, and only then is the request sent.
                    If (String.IsNullOrEmpty(erro)) Then
                        Application.DoEvents()
                        ProcEnvioSefaz()

                    Else
                        MyBase.GetErros = "ERROS NA VALIDAÇÃO DO SCHEMA XML. VERIFIQUE A MENSAGEM ABAIXO: " & erro
                    End If

                End If
            Catch ex As Exception
                MsgBox("Erro na validação => " & ex.Message & vbCrLf & ex.StackTrace)
                MyBase.GetErros = ex.Message

            End Try

        End Sub

        ''' <summary>
        ''' This produces xmlAssinado without schema validation or transmission, for callers that
        ''' need only the signed XML.
        ''' </summary>
        Public Sub Assinar()
            Try
                Dim erros As String = String.Empty
                If (ValidaDados(erros)) Then
                    MyBase.GetErros = erros
                Else
                    GerarDadosInut()

                    Dim xml As XmlDocument = FuncoesNFe.Serializar(Me.envInutNFe, Nothing)
                    xmlAssDig = Nothing
                    xmlAssinado = (New CertificadoDigital).Assinar(xml, "infInut", CertDigital, xmlAssDig, False)

                End If
            Catch ex As Exception
                MsgBox("Erro na validação => " & ex.Message & vbCrLf & ex.StackTrace)
                MyBase.GetErros = ex.Message

            End Try

        End Sub

        Private Sub GerarDadosInut()
            Try
                ' The Id is "ID" followed by the UF code, year, CNPJ, model, a 3-digit series and
                ' two 9-digit numbers. For example, serie "1", numNFIni "45" and numNFFin "50" add
                ' "001", "000000045" and "000000050".
                Dim sb As New StringBuilder
                sb.Append("ID")
                sb.Append(ConfigServicoWs.CodUF)
                sb.Append(ano)
                sb.Append(cnpjEmpresa)
                sb.Append(modNF)
                sb.Append(String.Format("{0:000}", CInt(serie)))
                sb.Append(String.Format("{0:000000000}", CLng(numNFIni)))
                sb.Append(String.Format("{0:000000000}", CLng(numNFFin)))

                'Monta a tag infInut
                Dim inf As New LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.infInutEnv() With {.Id = sb.ToString, _
                                                                                      .tpAmb = ConfigServicoWs.TpAmb, _
                                                                                      .xServ = "INUTILIZAR", _
                                                                                      .cUF = ConfigServicoWs.CodUF, _
                                                                                      .ano = ano, _
                                                                                      .CNPJ = cnpjEmpresa, _
                                                                                      .mod = modNF, _
                                                                                      .serie = serie, _
                                                                                      .nNFIni = numNFIni, _
                                                                                      .nNFFin = numNFFin, _
                                                                                      .xJust = justificativa}
                envInutNFe = New LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.InutNFe() With {.versao = ConfigServicoWs.Versao, .infInut = inf}

            Catch ex As Exception
                MsgBox(ex.StackTrace)
                MyBase.GetErros = ex.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                ' The Object type means Timeout, NFeInutilizacao and the other members are
                ' resolved at run time on a WebRequestWSNew bound to the "NFeInutilizacao4"
                ' service.
                Dim webRequestObj As Object = New WebRequestWSNew(ConfigServicoWs, CertDigital, "NFeInutilizacao4")
                webRequestObj.Timeout = If(ConfigServicoWs.TimeoutWS = 0, 20000, ConfigServicoWs.TimeoutWS)
                MyBase.RetornoSefaz = webRequestObj.NFeInutilizacao(xmlAssinado)
                MyBase.XmlRetornoSefaz = webRequestObj.XmlRetornoSefaz
                MyBase.GetErros = webRequestObj.GetErros
            Catch e As Exception
                MyBase.GetErros = e.Message()
            End Try

        End Sub


    End Class

End Namespace
