' Asks SEFAZ for the processing result of a batch sent earlier, identified by its receipt number.
' The constructor normalizes the receipt. EnviarSefaz checks the base data and then has
' ProcEnvioSefaz build and serialize a consReciNFe. It posts that to the authorization-return
' service and stores the response, raw XML and errors on the base class.
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao
Imports LinearEstruturaXML.NFE.BaseNF.Validacao

Namespace NFeLib.Processos
    ''' <summary>
    ''' Classe utilizada para fazer a solicitação de retorno de recibo
    ''' </summary>
    Public Class NFeRetAutorizacao : Inherits BaseEnvioSefaz(Of retConsReciNFe)

        Private numRecRetEnviNFe As String = "0"

        ''' <summary>
        ''' An empty, "0" or non-numeric receipt is replaced by "1"; for example "abc" becomes "1"
        ''' while "4512" is kept as given.
        ''' </summary>
        Public Sub New(numeroRecibo As String)
            If System.String.IsNullOrEmpty(numeroRecibo) Then
                numRecRetEnviNFe = "1"
            ElseIf (numeroRecibo = "0") Then
                numRecRetEnviNFe = "1"
            ElseIf (IsNumeric(numeroRecibo) = False) Then
                numRecRetEnviNFe = "1"
            Else
                numRecRetEnviNFe = numeroRecibo
            End If

            RetornoSefaz = Nothing
            GetErros = String.Empty
        End Sub

        ''' <summary>
        ''' Shadows hides the base EnviarSefaz, so a call made through a base-typed reference runs
        ''' the base method instead. Returns False only when ValidaDados reports problems; after an
        ''' exception it returns True with the message in GetErros.
        ''' </summary>
        Public Shadows Function EnviarSefaz() As Boolean
            Try
                Dim sErros As String = String.Empty
                If (ValidaDados(sErros) = True) Then
                    GetErros = sErros
                    Return False
                End If

                ProcEnvioSefaz(numRecRetEnviNFe)

                Return True

            Catch e As Exception
                GetErros = e.Message
                Return True
            End Try
        End Function

        Private Sub ProcEnvioSefaz(numeroRecibo As String)
            Try
                Dim consReciNFe As New consReciNFe() With {
                    .nRec = numeroRecibo,
                    .tpAmb = ConfigServico.TpAmb,
                    .versao = ConfigServico.Versao
                }

                Dim xmlContent = FuncoesNFe.Serializar(consReciNFe, Nothing)

                ' Uses WebRequestWS with ConfigServico.NomeClasse as the service name, and the
                ' same 20000 ms fallback when TimeoutWS is 0.
                Dim nfRetInutilizacao As New WebRequestWS(ConfigServico, CertDigital, ConfigServico.NomeClasse) With {
                    .Timeout = If(ConfigServico.TimeoutWS = 0, 20000, ConfigServico.TimeoutWS)
                }
                ' The result replaces RetornoSefaz, which the constructor left as Nothing.
                RetornoSefaz = nfRetInutilizacao.NFeRetAutorizacao(xmlContent)
                XmlRetornoSefaz = nfRetInutilizacao.XmlRetornoSefaz
                GetErros = nfRetInutilizacao.GetErros

            Catch e As Exception
                GetErros = e.Message
            End Try
        End Sub

    End Class
End Namespace
