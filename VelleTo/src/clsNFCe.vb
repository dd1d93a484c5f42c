' Sends a request to the tax authority web service to void an unused range of NFC-e numbers, and
' returns its result as a processed XML document. The public field `_sefazServiceBanco` can take
' over the whole request. Otherwise the method loads the company certificate and stops if it has
' expired. It then sets the shared `ConfigWsUrls` values, sends an `NFeInutilizacao` request and
' joins the signed request with the response. The two small functions at the end pass straight
' through to the `CertificadoDigital` helpers.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports VelleTo.NFeLib.Servicos
Imports VelleTo.NFeLib.Processos
Imports LinearEstruturaXML.Estruturas
Imports LinearEstruturaXML.NFE.BaseNF

Partial Public Class clsNFCe

    ''' <summary>
    ''' When this object is set, `wsInutNFCe` passes every argument to it through late binding, and
    ''' none of the local steps run.
    ''' </summary>
    Public _sefazServiceBanco As Object
    ''' <summary>
    ''' Read as a string and converted with `Convert.ToInt32`. A non-numeric value throws, and the
    ''' `Catch` in `wsInutNFCe` logs it and returns False.
    ''' </summary>
    Dim _TipoAmbiente As String

    ''' <summary>
    ''' Returns True only after the request is sent with no errors. `strRetXml` ends up holding the
    ''' wrapped XML, the error text or the certificate message.
    ''' </summary>
    Public Function wsInutNFCe(clsEmp As Object,
                               ByRef strRetorno As Servicos.Inutilizacao.retInutNFe,
                               strModelo As String,
                               strSerie As String,
                               strAno As String,
                               intNumINI As String,
                               intNumFIM As String,
                               Optional ByRef strRetXml As String = "",
                               Optional sMotivoInut As String = "Falha na Sequencia de Numeracao",
                               Optional strLayoutNFCe As String = "4.00") As Boolean
        If _sefazServiceBanco IsNot Nothing Then
            Return _sefazServiceBanco.wsInutNFCe(clsEmp,
                        strRetorno,
                        strModelo,
                        strSerie,
                        strAno,
                        intNumINI,
                        intNumFIM,
                        strRetXml,
                        sMotivoInut,
                        strLayoutNFCe)
        End If

        Try

            Dim _CertDigital As New X509Certificate2

            ' A `cert_tipo` of 1 looks the certificate up by serial number. Any other value loads
            ' it through `CertificadoBanco` with `AppPath`.
            If clsEmp.cert_tipo = 1 Then
                _CertDigital = NFeLib.Funcoes.CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
            Else
                _CertDigital = NFeLib.Funcoes.CertificadoDigital.CertificadoBanco(clsEmp, AppPath, False)
            End If

            If _CertDigital Is Nothing Then
                CriarArquivoLog("Existe um problema com o certificado digital. Ele é inválido ou não foi possível se conectar ao arquivo.", "", "", False, False, False)
                strRetXml = "Certificado digital inválido ou vencido"
                Return False
            End If

            ' The file name uses the first 8 characters of the CNPJ, so "12345678000199" gives
            ' `AppPath\file12345678.pfx`. The request is blocked only when the result parses as a
            ' date earlier than now.
            Dim retVenc = NFeLib.Funcoes.CertificadoDigital.ValidadeCert(clsEmp, AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx")
            If Not String.IsNullOrEmpty(retVenc) And IsDate(retVenc) Then
                If CDate(retVenc) < Date.Now Then
                    strRetorno.infInut.cStat = 9008
                    strRetorno.infInut.xMotivo = "Certificado Digital - Expirado, data: " & retVenc
                    Dim erro = strRetorno.infInut.xMotivo

                    CriarArquivoLog("Certificado Digital expirado, data: " & retVenc, "clsNFCe", "wsInutNFCe", False, False, False)
                    Return False
                End If
            End If

            ' These are shared settings on `ConfigWsUrls`, and they are assigned before
            ' `ConfigServico` builds the endpoint.
            ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_TimeOutTransmissao)
            ConfigWsUrls.TipoAmbienteNFCe = Convert.ToInt32(_TipoAmbiente)
            Dim ConfigService = NFeLib.WebService.ConfigWsUrls.ConfigServico("1", clsEmp.uf, _TipoAmbiente, strModelo, TipoServico.NfeInutilizacao)

            Dim inutNFe As New NFeInutilizacao(clsEmp.cnpj, strModelo, strAno, strSerie, intNumINI, intNumFIM, sMotivoInut)

            inutNFe.CertDigital = _CertDigital
            inutNFe.ConfigServicoWs = ConfigService
            inutNFe.VersaoLayoutNFCe = strLayoutNFCe

            inutNFe.EnviarSefaz()

            ' An empty `GetErros` string is the only case treated as success.
            If inutNFe.GetErros = "" Then
                strRetorno = inutNFe.RetornoSefaz
                strRetXml = Serializar(strRetorno, Nothing).InnerXml

                ' The response has its XML declaration removed, then the signed request is placed
                ' in front of it.
                strRetXml = inutNFe.xmlAssinado.InnerXml & mdlGeral.RemoveXMLDeclaration(strRetXml)

                ' The `versao` attribute takes the layout argument, for example `versao="4.00"`.
                Dim preStrXml As String = "<procInutNFe versao=""" & strLayoutNFCe & """ xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">"
                preStrXml = preStrXml & strRetXml & "</procInutNFe>"

                ' This strips every remaining utf-8 declaration. The count of -1 means all
                ' occurrences, and the Binary compare matches case exactly.
                preStrXml = Replace(preStrXml, "<?xml version=""1.0"" encoding=""utf-8""?>", "", 1, -1, CompareMethod.Binary)

                strRetXml = preStrXml

                Return True
            Else
                ' On failure the authority's response is still returned, and `strRetXml` carries
                ' the error text.
                strRetorno = inutNFe.RetornoSefaz
                strRetXml = inutNFe.GetErros
            End If

            Return False
        Catch ex As Exception
            ' Any exception is logged with its message and stack trace. `strRetorno` may already
            ' have been partly set at this point.
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)

            Return False
        End Try
    End Function

    Public Function ValidaCert(clsEmp As Object, Optional strFile As String = "") As String
        Return NFeLib.Funcoes.CertificadoDigital.ValidadeCert(clsEmp, strFile)
    End Function
    Public Function CertDigCNPJ(clsEmp As Object) As String
        Return NFeLib.Funcoes.CertificadoDigital.CNPJCert(clsEmp)
    End Function

End Class
