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

    <Fact>
    Public Sub EnviarSefaz2_sem_enderecos_poe_no_qrcode_o_endereco_de_consulta_da_uf()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("{}")
            ' The till's stored addresses; the WSLinear server answers with no list, so they stay.
            Dim dal As New VelleTo.ClsDAL()
            dal.ExecuteSQL("CREATE TABLE urls_nfce (estado TEXT, ambiente INTEGER, url_qrcode TEXT, url_consulta TEXT)", IO.Path.Combine(pasta.Caminho, "cfe.db3"))
            dal.ExecuteSQL("INSERT INTO urls_nfce VALUES ('PR', 2, 'http://127.0.0.1/pr/qrcode?', 'http://127.0.0.1/pr/consulta')", IO.Path.Combine(pasta.Caminho, "cfe.db3"))
            pasta.EscreverIni("[wslinear]" & vbCrLf & "hostaddress=" & servidor.Endereco & vbCrLf)
            IO.File.WriteAllText(IO.Path.Combine(pasta.Caminho, "pdv.exe"), "")
            AutorizacaoTests.CriarCertificado(pasta.Caminho)
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(AutorizacaoTests.XmlNFCe)
            Dim config As New VelleTo.NFeLib.Classes.ConfigServWeb With {.Versao = "4.00", .UF = "PR", .TpAmb = "2"}
            Dim envio As New VelleTo.NFeLib.Processos.NFeAutorizacao(doc, LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.ProcEnvNFe.Assincrono, 1) With {
                .CertDigital = New X509Certificate2(IO.Path.Combine(pasta.Caminho, "file.pfx"), ""), .ConfigServicoWs = config}
            Dim xml As String = ""

            Assert.True(envio.EnviarSefaz2(True, config, xml, True), envio.GetErros)

            Assert.Contains("<urlChave>http://127.0.0.1/pr/consulta</urlChave>", xml)
        End Using
    End Sub

End Class
