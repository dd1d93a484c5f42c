Imports System.IO
Imports VelleTo

Public Class PluginTests

    <Fact>
    Public Sub clsPlugin_do_pdv_sincroniza_as_urls_e_RetUrl_NFCe_le_a_sincronizada()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("[{""estado"":""PR"",""ambiente"":2,""url_qrcode"":""http://127.0.0.1/pr/qrcode?"",""url_consulta"":""http://127.0.0.1/pr/consulta""}]")
            pasta.EscreverIni("[wslinear]" & vbCrLf & "hostaddress=" & servidor.Endereco & vbCrLf)
            File.WriteAllText(Path.Combine(pasta.Caminho, "pdv.exe"), "")

            Dim plugin As New clsPlugin()

            Assert.Equal("/api/nfce/urls", servidor.Pedidos.Single().Item2)
            Assert.Equal("http://127.0.0.1/pr/qrcode?", plugin.RetUrl_NFCe(1, "PR", 2, "4.00"))
            Assert.Equal("http://127.0.0.1/pr/consulta", plugin.RetUrl_NFCe(0, "PR", 2, "4.00"))
            Dim dal As New ClsDAL()
            Assert.Equal(1, dal.ExecutaQueryDT("select * from urls_nfce", "cfe.db3").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LerNomePDV_le_o_banco_do_pdv_pelo_vbRichClient5()
        Using pasta As New PastaPDV()
            mdlGeral.ExecutaSQL("CREATE TABLE parametro (pr_chave TEXT, pr_valor TEXT)")
            mdlGeral.ExecutaSQL("INSERT INTO parametro VALUES ('PDV_NFCE_IP_PING', '127.0.0.1')")
            Dim plugin As New clsPlugin()

            Assert.Equal("127.0.0.1", plugin.LerNomePDV("parametro", "pr_chave = 'PDV_NFCE_IP_PING'", "pr_valor", "C", "CFe.db3"))
            Assert.Equal("0", plugin.LerNomePDV("parametro", "pr_chave = 'NAO_EXISTE'", "pr_valor", "N", "CFe.db3"))
        End Using
    End Sub

    <Fact>
    Public Sub Validar_ConexaoNET_responde_pelo_ping_do_endereco()
        Using pasta As New PastaPDV()
            Assert.True(CreateObject("VelleTo.clsPlugin").Validar_ConexaoNET("127.0.0.1"))
        End Using
    End Sub

    <Fact>
    Public Sub clsZip_compacta_e_descompacta_com_o_7z()
        Using pasta As New PastaPDV()
            Dim origem = Path.Combine(pasta.Caminho, "nfce.xml")
            File.WriteAllText(origem, "<NFe>57</NFe>")
            Dim zip As New clsZip()

            Assert.True(zip.compactaArquivo(origem, "", pasta.Caminho))
            Dim arquivo7z = Path.Combine(pasta.Caminho, "nfce.7z")
            Assert.True(File.Exists(arquivo7z))
            Dim destino = Path.Combine(pasta.Caminho, "saida")
            Assert.True(zip.descompactaArquivo(arquivo7z, destino))
            Assert.Equal("<NFe>57</NFe>", File.ReadAllText(Path.Combine(destino, "nfce.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub LogsLT_apaga_os_logs_antigos_com_um_arquivo_de_nome_curto_na_pasta()
        Using pasta As New PastaPDV()
            Dim logs = Path.Combine(pasta.Caminho, "lt2", "LOG")
            Directory.CreateDirectory(logs)
            File.WriteAllText(Path.Combine(logs, "a.b"), "")
            Dim velho = Path.Combine(logs, "velho.log")
            File.WriteAllText(velho, "")
            File.SetLastWriteTime(velho, Now.AddDays(-30))

            Assert.True(New ApagarLogs.LogsLT().DeleteFiles(New Dictionary(Of String, String) From {{"caminho", pasta.Caminho}, {"diasLogs", "7"}}))
            Assert.False(File.Exists(velho))
        End Using
    End Sub

    <Fact>
    Public Sub Crypto_devolve_o_texto_acentuado_que_cifrou()
        Assert.Equal("Senha Ção", Crypto.Decrypt(Crypto.Encrypt("Senha Ção", "chave"), "chave"))
    End Sub

End Class
