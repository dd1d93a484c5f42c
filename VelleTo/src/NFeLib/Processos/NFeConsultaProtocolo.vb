' Queries the tax service for the current situation of one NF-e, given its access key. The
' constructor stores the key and clears the inherited reply and error text. EnviarSefaz runs
' ValidaDados and calls ProcEnvioSefaz only when it returns False. ProcEnvioSefaz serializes a
' consSitNFe request and sends it through a WebRequestWSNew bound to the "NFeConsultaProtocolo4"
' service. It then copies the parsed reply, the raw reply XML and the error text into the base
' class, and an exception at either level becomes the GetErros message.
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Namespace NFeLib.Processos

    Public Class NFeConsultaProtocolo
        Inherits BaseEnvioSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe)

        Private chaveNFe As String = String.Empty


        Public Sub New(chaveNFe As String)
            MyBase.New()
            Me.chaveNFe = chaveNFe
            MyBase.RetornoSefaz = Nothing
            MyBase.GetErros = String.Empty
        End Sub


        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty
                ' When ValidaDados returns True it has found problems, so its text becomes the
                ' error and no request is made.
                If ValidaDados(erros) Then
                    MyBase.GetErros = erros
                Else
                    ProcEnvioSefaz()
                End If
            Catch e As Exception
                MyBase.GetErros = e.Message()
            End Try

        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                Application.DoEvents()
                Dim xmlDoc As XmlDocument = FuncoesNFe.Serializar(New LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.consSitNFe() With {.versao = ConfigServicoWs.Versao, .tpAmb = ConfigServicoWs.TpAmb, .xServ = "CONSULTAR", .chNFe = chaveNFe}, Nothing)
                Dim webRequestObject As Object = New WebRequestWSNew(ConfigServicoWs, CertDigital, "NFeConsultaProtocolo4")
                ' A configured TimeoutWS of 0 falls back to 20000.
                webRequestObject.Timeout = If(ConfigServicoWs.TimeoutWS = 0, 20000, ConfigServicoWs.TimeoutWS)
                MyBase.RetornoSefaz = webRequestObject.NFeConsultaProtocolo(xmlDoc)
                MyBase.XmlRetornoSefaz = webRequestObject.XmlRetornoSefaz
                If MyBase.RetornoSefaz IsNot Nothing Then
                    If webRequestObject.GetErros.Length = 0 Then MyBase.XmlRetornoSefaz = webRequestObject.XmlRetornoSefaz
                End If
                MyBase.GetErros = CStr(webRequestObject.GetErros)
            Catch e As Exception
                MyBase.GetErros = e.Message()
            End Try
        End Sub

    End Class

End Namespace
