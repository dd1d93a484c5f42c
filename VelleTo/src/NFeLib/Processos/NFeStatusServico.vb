' Checks whether the SEFAZ service is operating. EnviarSefaz first runs the base data check.
' ProcEnvioSefaz then serializes a consStatServ built from ConfigServicoWs, writes a log entry and
' calls the status service late-bound. The response, raw XML and error text land on the base
' class, and exceptions end up in GetErros.
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Status
Imports System.Runtime.InteropServices

Namespace NFeLib.Processos
    ''' <summary>
    ''' Classe utilizada para o envio de XML para a SEFAZ verificar o 
    ''' status de funcionamento da SEFAZ
    ''' </summary>
    <ComVisible(True)> _
    Public Class NFeStatusServico : Inherits BaseEnvioSefaz(Of retConsStatServ)

        Public Sub New()
            RetornoSefaz = Nothing
            GetErros = String.Empty
        End Sub

        Public Overrides Sub EnviarSefaz()
            Try
                Dim sErros As String = String.Empty
                ' A True result means ValidaDados found problems, so no request is built.
                If (ValidaDados(sErros) = True) Then
                    GetErros = sErros
                    Return
                End If

                ProcEnvioSefaz()

            Catch e As Exception
                GetErros = e.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try
                Dim nfeConsulta As New consStatServ() With {
                    .versao = ConfigServicoWs.Versao,
                    .tpAmb = ConfigServicoWs.TpAmb,
                    .cUF = ConfigServicoWs.CodUF,
                    .xServ = "STATUS"
                }

                Dim xmlContent = FuncoesNFe.Serializar(nfeConsulta, Nothing)
                ' Reads CertDigital.Subject before sending, so a missing certificate raises an
                ' exception here that is caught into GetErros.
                Call CriarArquivoLog(CertDigital.Subject, "", "", False, False, False)

                Dim clientNFe As Object = New WebService.WebRequestWSNew(Me.ConfigServicoWs, Me.CertDigital, "NFeStatusServico4")
                ' A TimeoutWS of 0 falls back to 20000 ms.
                clientNFe.Timeout = If(Me.ConfigServicoWs.TimeoutWS = 0, 20000, Me.ConfigServicoWs.TimeoutWS)
                RetornoSefaz = clientNFe.NFeStatusServico(xmlContent)
                XmlRetornoSefaz = clientNFe.XmlRetornoSefaz
                GetErros = clientNFe.GetErros

            Catch e As Exception
                GetErros = e.Message
            End Try
        End Sub

    End Class
End Namespace
