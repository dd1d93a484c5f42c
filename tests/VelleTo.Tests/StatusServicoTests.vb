Imports System.Data.SQLite
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports VelleTo

Public Class StatusServicoTests

    Private Const RespostaSefaz As String =
        "<soap:Envelope xmlns:soap=""http://www.w3.org/2003/05/soap-envelope""><soap:Body>" &
        "<nfeResultMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4"">" &
        "<retConsStatServ versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb><verAplic>PR-v4</verAplic>" &
        "<cStat>107</cStat><xMotivo>Servico em Operacao</xMotivo><cUF>41</cUF></retConsStatServ>" &
        "</nfeResultMsg></soap:Body></soap:Envelope>"

    ' The NF-e configuration base (nfe.db3) pointing state PR, model 65, homologation at the listener.
    Friend Shared Sub CriarBaseNFe(pasta As String, url As String, Optional servico As String = "NfeStatusServico")
        Using cn As New SQLiteConnection("Data Source=" & Path.Combine(pasta, "nfe.db3") & ";Version=3;")
            cn.Open()
            For Each comando In {
                "CREATE TABLE SefazUFs (Id INTEGER, UF TEXT, Nome TEXT, CodUF TEXT, SefazAut TEXT, SefazCont TEXT)",
                "CREATE TABLE SefazWSUrls (Id INTEGER, Servico TEXT, Versao TEXT, Url TEXT, SefazAut TEXT, TpAmb TEXT, ModNF TEXT, NomeClasse TEXT, NomeMetodo TEXT, TagResultSoap TEXT, SoapAction TEXT)",
                "CREATE TABLE ConfigGeral (Id INTEGER, TpAmb TEXT, TimeoutWS INTEGER, IWebService TEXT, TipoEmissao TEXT)",
                "INSERT INTO SefazUFs VALUES (1, 'PR', 'Paraná', '41', 'PR', 'SVC-RS')",
                "INSERT INTO ConfigGeral VALUES (1, '2', 0, 'VelleTo.NFeLib.WebService.DynamicWS', '1')",
                "INSERT INTO SefazWSUrls VALUES (1, @servico, '4.00', @url, 'PR', '2', '65', 'NFeStatusServico4', 'nfeStatusServicoNF', '', '')"}
                Using cmd As New SQLiteCommand(comando, cn)
                    cmd.Parameters.AddWithValue("@url", url)
                    cmd.Parameters.AddWithValue("@servico", servico)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub wsStatusServico_consulta_a_sefaz_da_uf_pela_base_nfe()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal(RespostaSefaz)
            CriarBaseNFe(pasta.Caminho, servidor.Endereco & "/ws/NFeStatusServico4.asmx")
            ' Public part of a self-signed certificate (valid until 2126); the query is not signed.
            Dim certificado As New X509Certificate2(Convert.FromBase64String(
                "MIICOjCCAaOgAwIBAgIUGPJsSq1tOjpRCH2AYoBzRWw+uiswDQYJKoZIhvcNAQELBQAwLjEsMCoGA1UEAwwjTUVSQ0FETyBFWEVN" &
                "UExPIExUREE6MTIzNDU2NzgwMDAxOTAwIBcNMjYxMjE0MjMzMDM2WhgPMjEyNjExMjAyMzMwMzZaMC4xLDAqBgNVBAMMI01FUkNB" &
                "RE8gRVhFTVBMTyBMVERBOjEyMzQ1Njc4MDAwMTkwMIGfMA0GCSqGSIb3DQEBAQUAA4GNADCBiQKBgQCU8rBWDXfi3wymqPVqNgy3" &
                "keCYziQ/WTcfYiHLAuV7nbXSLjJEGkg8FURDzaPgbGm9XjRQjIKP9QJFMQd1AHPZTvtvxKVlhZ3BvmwQjHf1lIPOgh/krFAOEwIx" &
                "2ivP+eBLgY/mWbfiq16hpd5eV2YN8JKPEoru59zouFLLD75VGQIDAQABo1MwUTAdBgNVHQ4EFgQUs+5SptGeEy23prKs8Awtyy+S" &
                "ZxAwHwYDVR0jBBgwFoAUs+5SptGeEy23prKs8Awtyy+SZxAwDwYDVR0TAQH/BAUwAwEB/zANBgkqhkiG9w0BAQsFAAOBgQB/7++V" &
                "FzlAuRJFGo9LcmrCqc9XzyRMfroJKk7JkMS/epwOZ4PXEt2RY/lIMfrZuecL7WpfO1cENNtZoueFve2+CpVbyGcOvTNnaUaYB3w7" &
                "DT372Z1bBVPB7ocLBalOIXaWfEnKcqliWP4drtJAmGjvZFNGLpfJMLM6Fkr8qNhExA=="))
            Dim nfce As New clsNFCe() With {.TipoAmbiente = "2", .TimeOutTransmissao = "5"}
            Dim retorno As LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ = Nothing
            Dim xml As String = ""

            Assert.True(nfce.wsStatusServico(certificado, retorno, "PR", "65", xml, "4.00"), xml)

            Assert.Equal("107", retorno.cStat)
            Assert.Contains("Servico em Operacao", xml)
            Dim pedido = servidor.Pedidos.Single()
            Assert.Equal("POST", pedido.Item1)
            Assert.Equal("/ws/NFeStatusServico4.asmx", pedido.Item2)
            Assert.Contains("<nfeDadosMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4"">", pedido.Item3)
            Assert.Contains("<tpAmb>2</tpAmb><cUF>41</cUF><xServ>STATUS</xServ>", pedido.Item3)
        End Using
    End Sub

    <Fact>
    Public Sub DataCommand_Find_devolve_a_primeira_linha_com_coluna_nula_na_seguinte()
        Using pasta As New PastaPDV()
            CriarBaseNFe(pasta.Caminho, "http://localhost:18300/ws/NFeStatusServico4.asmx")
            Using cn As New SQLiteConnection("Data Source=" & Path.Combine(pasta.Caminho, "nfe.db3") & ";Version=3;")
                cn.Open()
                Call New SQLiteCommand("INSERT INTO SefazWSUrls (Id, Servico) VALUES (2, 'NfeStatusServico')", cn).ExecuteNonQuery()
            End Using

            Dim url = NFeLib.AcessoDados.DataCommand.Find(Of NFeLib.Classes.SefazWSUrls)(NFeLib.AcessoDados.DAL.ObjectCommand("select Id, Url from SefazWSUrls order by Id"))

            Assert.Equal(1L, url.Id)
            Assert.Equal("http://localhost:18300/ws/NFeStatusServico4.asmx", url.Url)
        End Using
    End Sub

End Class
