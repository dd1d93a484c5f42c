Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF.Servicos
Imports VelleTo.NFeLib.Classes

Public Class DistribuicaoDFeTests

    ''' <summary>Sefaz's distribution service: one page holding a full processed note, then none (137).</summary>
    Public Class SefazDistribuicao
        Implements VelleTo.NFeLib.WebService.IWebService
        Private Paginas As Integer
        Public Shared NSUPedido As String

        Public Sub New(config As ConfigServWeb, certificado As X509Certificate2)
        End Sub

        Public Function NFeDistribuicaoDFe(xmlDoc As XmlDocument) As DistribuicaoDFe.retDistDFeInt Implements VelleTo.NFeLib.WebService.IWebService.NFeDistribuicaoDFe
            Paginas += 1
            If Paginas = 1 Then NSUPedido = xmlDoc.GetElementsByTagName("ultNSU")(0).InnerText
            If Paginas > 1 Then Return New DistribuicaoDFe.retDistDFeInt With {.cStat = "137"}
            Dim nota = "<nfeProc versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><NFe><infNFe><ide><tpNF>1</tpNF></ide><emit><CNPJ>12345678000190</CNPJ><xNome>FORNECEDOR</xNome><IE>1234567890</IE></emit>" &
                "<total><ICMSTot><vNF>1500.75</vNF></ICMSTot></total></infNFe></NFe><protNFe><infProt><chNFe>41240112345678000190550010000000571123456785</chNFe><dhRecbto>2024-01-15T12:00:00-03:00</dhRecbto><digVal>AAAA</digVal></infProt></protNFe></nfeProc>"
            Dim gz As New MemoryStream
            Using z As New GZipStream(gz, CompressionMode.Compress, True)
                Dim bytes = Text.Encoding.UTF8.GetBytes(nota)
                z.Write(bytes, 0, bytes.Length)
            End Using
            Return New DistribuicaoDFe.retDistDFeInt With {.cStat = "138", .ultNSU = "1", .loteDistDFeInt = New DistribuicaoDFe.loteDistDFeInt With {
                .docZip = New List(Of DistribuicaoDFe.docZip) From {New DistribuicaoDFe.docZip With {.NSU = "1", .schema = "procNFe_v4.00.xsd", .Value = Convert.ToBase64String(gz.ToArray())}}}}
        End Function

        Public WriteOnly Property Timeout As Integer Implements VelleTo.NFeLib.WebService.IWebService.Timeout
            Set(value As Integer)
            End Set
        End Property
        Public ReadOnly Property GetErros As String = "" Implements VelleTo.NFeLib.WebService.IWebService.GetErros
        Public Property XmlRetornoSefaz As XmlDocument Implements VelleTo.NFeLib.WebService.IWebService.XmlRetornoSefaz
        Public Function NFeAutorizacao(xmlDoc As XmlDocument, Optional objRetCont As Object = Nothing) As Autorizacao.retEnviNFe Implements VelleTo.NFeLib.WebService.IWebService.NFeAutorizacao
            Throw New NotSupportedException
        End Function
        Public Function NFeRetAutorizacao(xmlDoc As XmlDocument) As Autorizacao.retConsReciNFe Implements VelleTo.NFeLib.WebService.IWebService.NFeRetAutorizacao
            Throw New NotSupportedException
        End Function
        Public Function NFeConsultaProtocolo(xmlDoc As XmlDocument) As ConsSitNFe.retConsSitNFe Implements VelleTo.NFeLib.WebService.IWebService.NFeConsultaProtocolo
            Throw New NotSupportedException
        End Function
        Public Function RecepcaoEvento(xmlDoc As XmlDocument) As RecepcaoEvento.retEnvEvento Implements VelleTo.NFeLib.WebService.IWebService.RecepcaoEvento
            Throw New NotSupportedException
        End Function
        Public Function NFeInutilizacao(xmlDoc As XmlDocument) As Inutilizacao.retInutNFe Implements VelleTo.NFeLib.WebService.IWebService.NFeInutilizacao
            Throw New NotSupportedException
        End Function
        Public Function NFeStatusServico(xmlDoc As XmlDocument) As Status.retConsStatServ Implements VelleTo.NFeLib.WebService.IWebService.NFeStatusServico
            Throw New NotSupportedException
        End Function
        Public Function NFeDownloadNF(xmlDoc As XmlDocument) As DownloadNFe.retDownloadNFe Implements VelleTo.NFeLib.WebService.IWebService.NFeDownloadNF
            Throw New NotSupportedException
        End Function
        Public Function NFeConsultaCadastro(xmlDoc As XmlDocument) As ConsultaCadastro.retConsCad Implements VelleTo.NFeLib.WebService.IWebService.NFeConsultaCadastro
            Throw New NotSupportedException
        End Function
    End Class

    Private Shared Function Distribuicao(pasta As PastaPDV, ultimoNSU As String) As VelleTo.NFeLib.Processos.NFeDistribuicaoDFe
        AutorizacaoTests.CriarCertificado(pasta.Caminho)
        Return New VelleTo.NFeLib.Processos.NFeDistribuicaoDFe(ultimoNSU, "12345678000190", "41") With {
            .CertDigital = New X509Certificate2(Path.Combine(pasta.Caminho, "file.pfx"), ""),
            .ConfigServico = New ConfigServWeb With {.Versao = "1.01", .TpAmb = "2", .IWebService = GetType(SefazDistribuicao).AssemblyQualifiedName}}
    End Function

    <Fact>
    Public Sub EnviarSefaz_da_nota_completa_a_data_de_emissao_em_dia_mes_ano()
        Using pasta As New PastaPDV()
            Dim envio = Distribuicao(pasta, "0")

            envio.EnviarSefaz()

            Assert.Equal("15/01/2024", envio.RetornoSefaz.Single().dEmi)
        End Using
    End Sub

    <Fact>
    Public Sub EnviarSefaz_le_o_valor_da_nota_com_ponto_decimal_em_qualquer_cultura()
        Using pasta As New PastaPDV()
            Dim envio = Distribuicao(pasta, "0")
            Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Try
                envio.EnviarSefaz()
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = cultura
            End Try

            Assert.Equal(1500.75D, envio.RetornoSefaz.Single().vNF)
        End Using
    End Sub

    <Fact>
    Public Sub EnviarSefaz_pede_a_partir_do_ultimo_nsu_consultado()
        Using pasta As New PastaPDV()
            Distribuicao(pasta, "42").EnviarSefaz()

            Assert.Equal("000000000000042", SefazDistribuicao.NSUPedido)
        End Using
    End Sub

End Class
