' Holds the endpoint settings for one SEFAZ service. ConfigServico gets the URL entry from
' UrlsServWeb for the environment, model, UF and issuance type. It then fills in the timeout and
' the UF name and numeric code.
Imports VelleTo.NFeLib.Funcoes

Namespace NFeLib.WebService
    Public Class ConfigWsUrls

        Public Property CodUF As String
        Public Property Uf As String
        Public Property TimeoutWS As Integer
        Public Property IWebService As String
        Public Property Servico As String
        Public Property Versao As String
        Public Property Url As String
        Public Property SefazAut As String
        Public Property ModeloDoc As String
        Public Property TpAmb As String
        ''' <summary>
        ''' Shared, so one value in seconds applies to every configuration built afterwards.
        ''' </summary>
        Public Shared Property TimeOutTransmissao As Integer
        Public Shared Property TipoAmbienteNFCe As String

        Public Shared Function ConfigServico(tipoEmissao As String, uf As String, tpAmb As String, modNF As String, servico As TipoServico) As ConfigWsUrls
            Dim urlServWeb As New UrlsServWeb(tpAmb, modNF)


            ' This lookup is outside the Try block, so its failures propagate to the caller
            ' instead of being logged.
            Dim config As ConfigWsUrls = urlServWeb.UrlServico(uf, tipoEmissao, servico.ToString)

            Try

                ' 0 gives 14000 ms; a setting of 30 gives 30 × 1000 = 30000 ms.
                If (TimeOutTransmissao = 0) Then
                    config.TimeoutWS = 14000
                Else
                    config.TimeoutWS = (Convert.ToInt32(TimeOutTransmissao) * 1000)
                End If

                config.Uf = uf
                ' The numeric code is the Estado enum value named by uf. An unknown name throws,
                ' which is logged before Nothing is returned.
                config.CodUF = CInt(System.Enum.Parse(GetType(Estado), uf)).ToString

                Return config

            Catch ex As Exception
                mdlGeral.CriarLog("Erro ao carregar configuração do serviço: " & ex.Message & " \\ " & ex.StackTrace, "ConfigWsUrls", "ConfigServico", False, False, False)
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
