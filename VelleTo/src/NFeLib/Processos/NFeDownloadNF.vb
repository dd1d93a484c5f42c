' Requests the download of one NF-e, identified by its access key and the requesting company's
' CNPJ. EnviarSefaz runs ValidaDados and, when it reports no problems, calls ProcEnvioSefaz. That
' method serializes a downloadNFe request and sends it through a WebRequestWS whose service class
' name comes from ConfigServico.NomeClasse. It then stores the parsed reply, the raw reply XML and
' the error text in the base class.
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Namespace NFeLib.Processos

    Public Class NFeDownloadNF
        Inherits BaseEnvioSefaz(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe)

        Private chaveNFe As String = String.Empty
        Private cnpjEmpresa As String = String.Empty

        Sub New(chaveNFe As String, cnpjEmpresa As String)
            MyBase.New()
            Me.chaveNFe = chaveNFe
            Me.cnpjEmpresa = cnpjEmpresa
            MyBase.RetornoSefaz = Nothing
            MyBase.GetErros = String.Empty
        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty
                ' A True result from ValidaDados means problems were found, so their text is kept
                ' and nothing is sent.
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
                Dim xmlDoc As XmlDocument = FuncoesNFe.Serializar(New LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.downloadNFe() With {.versao = ConfigServico.Versao, .tpAmb = ConfigServico.TpAmb, .xServ = "DOWNLOAD NFE", .CNPJ = cnpjEmpresa, .chNFe = chaveNFe}, Nothing)
                Dim webRequestObj As WebRequestWS = New WebRequestWS(ConfigServico, CertDigital, ConfigServico.NomeClasse)
                ' A configured TimeoutWS of 0 is replaced by 20000.
                webRequestObj.Timeout = If(ConfigServico.TimeoutWS = 0, 20000, ConfigServico.TimeoutWS)
                MyBase.RetornoSefaz = webRequestObj.NFeDownloadNF(xmlDoc)
                MyBase.XmlRetornoSefaz = webRequestObj.XmlRetornoSefaz
                ' This replaces any earlier error text with the web request's own, which is empty
                ' when the call reported nothing.
                MyBase.GetErros = webRequestObj.GetErros
            Catch e As Exception
                MyBase.GetErros = e.Message()
            End Try

        End Sub

    End Class

End Namespace
