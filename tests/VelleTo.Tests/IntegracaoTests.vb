Imports System.IO
Imports Newtonsoft.Json.Linq
Imports VelleTo

Public Class IntegracaoTests

    <Fact>
    Public Sub Gravar_Log_envia_o_registro_ao_cydero_do_ini()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("{""id_transaction"":7,""mensagem"":""ok"",""status_code"":""200""}")
            pasta.EscreverIni("[cydero]" & vbCrLf & "hostaddress=" & servidor.Endereco & vbCrLf)
            Dim log As New Integracao.Integracao_Logs With {
                .nome_integracao = "MELIUZ", .filial = "2", .origem = "Caixa", .id_origem = "Caixa: 1", .status = "1",
                .url = "http://127.0.0.1/transactions", .payload = "{""nrv"":57}", .retorno = "{}"}
            Dim retorno As Object = Nothing

            Assert.True(log.Gravar_Log(retorno))

            Dim pedido = servidor.Pedidos.Single()
            Assert.Equal("PUT", pedido.Item1)
            Assert.Equal("/api/Integracao", pedido.Item2)
            Dim corpo = JObject.Parse(pedido.Item3)
            Assert.Equal("MELIUZ", corpo("nome_integracao").ToString)
            Assert.Equal("{""nrv"":57}", corpo("payload").ToString)
            Assert.Equal(7L, CType(retorno, Integracao.retIntegracao).id_transaction)
        End Using
    End Sub

    <Fact>
    Public Sub Lecupon_AddProduct_inclui_o_produto_e_responde_True()
        Dim lecupon As Object = CreateObject("VelleTo.ClsLecupon")
        Dim transacao As New RetornosWS.LecuponTransaction

        Assert.True(lecupon.Lecupon_AddProduct(transacao, New RetornosWS.LstProducts With {.id = "1001"}))
        Assert.Equal("1001", transacao.products.Single().id)
    End Sub

    <Fact>
    Public Sub Gravar_Log_sem_host_nao_envia()
        Using pasta As New PastaPDV()
            pasta.EscreverIni("[cydero]" & vbCrLf & "hostaddress=" & vbCrLf)
            Assert.False(New Integracao.Integracao_Logs().Gravar_Log())
        End Using
    End Sub

End Class
