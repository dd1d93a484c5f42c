Imports System.Security.Cryptography.X509Certificates
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Imports VelleTo.NFeLib.Processos
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.Status

''' <summary>
''' Core of clsNFCe: construction, environment and the status and key queries the other pieces
''' call.
''' </summary>
Partial Public Class clsNFCe

    Public Sub New()
    End Sub

    ''' <summary>
    ''' sefazService, when given, takes the Sefaz requests (wsInutNFCe, wsConsultaChave,
    ''' wsStatusServico...) by late binding instead of this library's transport.
    ''' </summary>
    Public Sub New(sefazService As Object)
        _sefazServiceBanco = sefazService
    End Sub

    ''' <summary>
    ''' Sefaz environment: "1" production, "2" homologation.
    ''' </summary>
    Public Property TipoAmbiente As String
        Get
            Return _TipoAmbiente
        End Get
        Set(value As String)
            _TipoAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' Environment and timeout (milliseconds) in one call; False when either is invalid.
    ''' </summary>
    Public Function DefinirParamWS(iAmbiente As Integer, iTimeOutMs As Integer) As Boolean
        If iAmbiente <> 1 AndAlso iAmbiente <> 2 Then Return False
        If iTimeOutMs < 0 Then Return False
        _TipoAmbiente = iAmbiente.ToString
        _TimeOutTransmissao = (iTimeOutMs \ 1000).ToString
        Return True
    End Function

    Private Function CertificadoEmpresa(clsEmp As Object) As X509Certificate2
        If TypeOf clsEmp Is X509Certificate2 Then Return clsEmp
        If clsEmp.cert_tipo = 1 Then
            Return CertificadoDigital.BuscaCertificado(clsEmp.cert_serial)
        End If
        Return CertificadoDigital.CertificadoBanco(clsEmp, AppPath, False)
    End Function

    ''' <summary>
    ''' Queries the situation of an NFC-e by its key (NfeConsultaProtocolo). True when the query
    ''' went through; strRetorno holds Sefaz's answer and strRetXml its XML (or the errors).
    ''' </summary>
    Public Function wsConsultaChave(clsEmp As Object, ByRef strRetorno As retConsSitNFe, strUF As String, strChaveNFCe As String,
                                    Optional strModelo As String = "65", Optional ByRef strRetXml As String = "",
                                    Optional strLayoutNFCe As String = "4.00") As Boolean
        If _sefazServiceBanco IsNot Nothing Then
            Dim ret As Object = strRetorno
            Dim ok As Boolean = _sefazServiceBanco.wsConsultaChave(clsEmp, ret, strUF, strChaveNFCe, strRetXml, strModelo, strLayoutNFCe)
            strRetorno = ret
            Return ok
        End If
        Try
            Dim cert = CertificadoEmpresa(clsEmp)
            If cert Is Nothing Then
                strRetXml = "Certificado digital inválido ou vencido"
                Return False
            End If
            ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_TimeOutTransmissao)
            ConfigWsUrls.TipoAmbienteNFCe = Convert.ToInt32(_TipoAmbiente)
            Dim consulta As New NFeConsultaProtocolo(strChaveNFCe)
            consulta.CertDigital = cert
            consulta.ConfigServicoWs = ConfigWsUrls.ConfigServico("1", UCase(strUF), _TipoAmbiente, strModelo, TipoServico.NfeConsultaProtocolo)
            consulta.VersaoLayoutNFCe = strLayoutNFCe
            consulta.EnviarSefaz()
            If consulta.GetErros = "" AndAlso consulta.RetornoSefaz IsNot Nothing Then
                strRetorno = consulta.RetornoSefaz
                strRetXml = If(consulta.XmlRetornoSefaz IsNot Nothing, consulta.XmlRetornoSefaz.InnerXml, Serializar(strRetorno).InnerXml)
                Return True
            End If
            strRetXml = consulta.GetErros
            Return False
        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsNFCe", "wsConsultaChave", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sefaz service status for the state (NfeStatusServico). clsEmp may also be the
    ''' certificate itself.
    ''' </summary>
    Public Function wsStatusServico(clsEmp As Object, ByRef strRetorno As retConsStatServ, strUF As String,
                                    Optional strModelo As String = "65", Optional ByRef strRetXml As String = "",
                                    Optional strLayoutNFCe As String = "4.00") As Boolean
        If _sefazServiceBanco IsNot Nothing Then
            Dim ret As Object = strRetorno
            Dim ok As Boolean = _sefazServiceBanco.wsStatusServico(clsEmp, ret, strUF, strRetXml, strModelo, strLayoutNFCe)
            strRetorno = ret
            Return ok
        End If
        Try
            Dim cert = CertificadoEmpresa(clsEmp)
            If cert Is Nothing Then
                strRetXml = "Certificado digital inválido ou vencido"
                Return False
            End If
            ConfigWsUrls.TimeOutTransmissao = Convert.ToInt32(_TimeOutTransmissao)
            ConfigWsUrls.TipoAmbienteNFCe = Convert.ToInt32(_TipoAmbiente)
            Dim status As New NFeStatusServico()
            status.CertDigital = cert
            status.ConfigServicoWs = ConfigWsUrls.ConfigServico("1", UCase(strUF), _TipoAmbiente, strModelo, TipoServico.NfeStatusServico)
            status.VersaoLayoutNFCe = strLayoutNFCe
            status.EnviarSefaz()
            If status.GetErros = "" AndAlso status.RetornoSefaz IsNot Nothing Then
                strRetorno = status.RetornoSefaz
                strRetXml = Serializar(strRetorno).InnerXml
                Return True
            End If
            strRetXml = status.GetErros
            Return False
        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsNFCe", "wsStatusServico", False, False, False)
            Return False
        End Try
    End Function

End Class
