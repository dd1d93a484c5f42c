Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports VelleTo.NFeLib.Funcoes

Namespace NFeLib.WebService

    ''' <summary>
    ''' The Sefaz web services as NFeLib calls them: the request document goes in nfeDadosMsg of a
    ''' SOAP 1.2 envelope posted to the service address with the company's certificate, and the
    ''' answer in nfeResultMsg is read into the structure of the service.
    ''' </summary>
    Public Interface IWebService
        WriteOnly Property Timeout As Integer
        ReadOnly Property GetErros As String
        Property XmlRetornoSefaz As XmlDocument
        Function NFeAutorizacao(xmlDoc As XmlDocument, Optional objRetCont As Object = Nothing) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe
        Function NFeRetAutorizacao(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe
        Function NFeConsultaProtocolo(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
        Function RecepcaoEvento(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento
        Function NFeInutilizacao(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe
        Function NFeStatusServico(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ
        Function NFeDownloadNF(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe
        Function NFeDistribuicaoDFe(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.retDistDFeInt
        Function NFeConsultaCadastro(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro.retConsCad
    End Interface

    ''' <summary>
    ''' SOAP 1.2 client of one Sefaz service (NomeClasse of SefazWSUrls, e.g. NFeRetAutorizacao4),
    ''' at the Url of its configuration (ConfigServWeb or ConfigWsUrls).
    ''' </summary>
    Public Class WebRequestWS

        Protected ReadOnly _url As String
        Protected ReadOnly _servico As String
        Protected ReadOnly _certificado As X509Certificate2

        Public Property Timeout As Integer = 20000
        Public Property XmlRetornoSefaz As XmlDocument
        Public Property GetErros As String = ""

        Public Sub New(configServico As Object, certificado As X509Certificate2, servico As String)
            _url = configServico.Url
            _certificado = certificado
            _servico = servico
        End Sub

        ''' <summary>
        ''' Posts the document and reads the answer into T; Nothing (with GetErros) on failure.
        ''' </summary>
        Protected Function Enviar(Of T As {Class, New})(xmlDoc As XmlDocument) As T
            GetErros = ""
            Try
                Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                    "<soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">" &
                    "<soap12:Body><nfeDadosMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/" & _servico & """>" &
                    mdlGeral.RemoveXMLDeclaration(xmlDoc.OuterXml) &
                    "</nfeDadosMsg></soap12:Body></soap12:Envelope>"
                Dim corpo = Encoding.UTF8.GetBytes(envelope)
                Dim req = CType(WebRequest.Create(_url), HttpWebRequest)
                req.Method = "POST"
                req.ContentType = "application/soap+xml; charset=utf-8; action=""http://www.portalfiscal.inf.br/nfe/wsdl/" & _servico & """"
                req.Timeout = Timeout
                If _certificado IsNot Nothing Then req.ClientCertificates.Add(_certificado)
                req.ContentLength = corpo.Length
                Using s = req.GetRequestStream()
                    s.Write(corpo, 0, corpo.Length)
                End Using
                Dim resposta As String
                Using resp = req.GetResponse(), leitor As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    resposta = leitor.ReadToEnd()
                End Using
                Dim doc As New XmlDocument
                doc.LoadXml(resposta)
                Dim resultado = doc.SelectSingleNode("//*[local-name()='nfeResultMsg']/*")
                If resultado Is Nothing Then
                    GetErros = "Resposta sem nfeResultMsg: " & resposta
                    Return Nothing
                End If
                XmlRetornoSefaz = New XmlDocument
                XmlRetornoSefaz.LoadXml(resultado.OuterXml)
                Return FuncoesNFe.DeserializarNFe(Of T)(resultado.OuterXml)
            Catch ex As Exception
                GetErros = ex.Message
                Return Nothing
            End Try
        End Function

        Public Function NFeDownloadNF(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe.retDownloadNFe)(xmlDoc)
        End Function

        Public Function NFeRetAutorizacao(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe)(xmlDoc)
        End Function

    End Class

    ''' <summary>
    ''' The 4.00 services, named by the caller (NFeAutorizacao4, NFeStatusServico4, ...), at the
    ''' address ConfigWsUrls gives.
    ''' </summary>
    Public Class WebRequestWSNew
        Inherits WebRequestWS

        Public Sub New(configServicoWs As Object, certificado As X509Certificate2, servico As String)
            MyBase.New(configServicoWs, certificado, servico)
        End Sub

        Public Function NFeAutorizacao(xmlDoc As XmlDocument, Optional objRetCont As Object = Nothing) As LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe)(xmlDoc)
        End Function

        Public Function NFeConsultaProtocolo(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe)(xmlDoc)
        End Function

        Public Function NFeInutilizacao(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe)(xmlDoc)
        End Function

        Public Function RecepcaoEvento(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento)(xmlDoc)
        End Function

        Public Function NFeStatusServico(xmlDoc As XmlDocument) As LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ
            Return Enviar(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ)(xmlDoc)
        End Function

        Public Function NFeConsultaGTIN(xmlDoc As XmlDocument) As Notas.BaseNF.Servicos.ConsultaGTIN.retConsGTIN
            Return Enviar(Of Notas.BaseNF.Servicos.ConsultaGTIN.retConsGTIN)(xmlDoc)
        End Function

    End Class
End Namespace
