Imports System.Security.Cryptography.X509Certificates

Public Class EnviarSefazTests

    <Fact>
    Public Sub EnviarSefaz2_devolve_falso_quando_o_envio_falha()
        Using pasta As New PastaPDV()
            AutorizacaoTests.CriarCertificado(pasta.Caminho)
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(AutorizacaoTests.XmlNFCe)
            Dim config As New VelleTo.NFeLib.Classes.ConfigServWeb With {.Versao = "4.00", .UF = "PR", .TpAmb = "2"}
            ' Built for a batch, so the single note EnviarSefaz2 signs is missing and it throws.
            Dim envio As New VelleTo.NFeLib.Processos.NFeAutorizacao(New List(Of Xml.XmlDocument) From {doc}, LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.ProcEnvNFe.Sincrono, 1) With {
                .CertDigital = New X509Certificate2(IO.Path.Combine(pasta.Caminho, "file.pfx"), ""), .ConfigServicoWs = config}

            Assert.False(envio.EnviarSefaz2(False, config))
            Assert.NotEmpty(envio.GetErros)
        End Using
    End Sub

End Class
