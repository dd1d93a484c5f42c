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

    ' The Meliuz report of 2024-01-15 sent by till 1: sale 560 of till 1 (paid 8 in cash) and sale
    ' 570 of till 2 (paid 10 in cash), one item each; returns the report's body.
    Private Shared Function EnviarRelatorioMeliuz() As String
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("")
            Dim dal As New ClsDAL()
            For Each comando In {
                "CREATE TABLE integracao (nrv INT, caixa INT, data TEXT, tel_consumidor TEXT, serie INT)",
                "CREATE TABLE dados_nfce (caixa INT, nrv INT, num_nfce INT, serie INT, data TEXT, hora TEXT, nfce_cancelada INT, operador INT)",
                "CREATE TABLE itenscfe (nrv INT, caixa INT, serie INT, data TEXT, codigo TEXT, cod_red INT, nome_s TEXT, quantidade REAL, UN TEXT, vlrunitario REAL, desconto REAL, descretro REAL, cancelado INT, statuscupom INT)",
                "CREATE TABLE mpcfe (nrv INT, caixa INT, serie INT, data TEXT, codmp INT, vlrmp REAL, vlr_troco REAL, codautorizacao TEXT, tipofin INT, descsub REAL, acrsub REAL)",
                "CREATE TABLE tef (coo INT, caixa INT, valortef REAL, autorizatrans TEXT, bin TEXT, parcelas INT)",
                "CREATE TABLE operador (id INT, cod_interno INT)",
                "INSERT INTO integracao VALUES (56, 1, '2024-01-15', '41999990001', 1), (57, 2, '2024-01-15', '41999990000', 1)",
                "INSERT INTO dados_nfce VALUES (1, 56, 560, 1, '2024-01-15', '2024-01-15 10:20:00', 0, 3), (2, 57, 570, 1, '2024-01-15', '2024-01-15 10:30:00', 0, 3)",
                "INSERT INTO operador VALUES (3, 30)",
                "INSERT INTO mpcfe VALUES (56, 1, 1, '2024-01-15', 1, 8, 0, '', 1, 0, 0), (57, 2, 1, '2024-01-15', 1, 10, 0, '', 1, 0, 0)",
                "INSERT INTO itenscfe VALUES (56, 1, 1, '2024-01-15', '788', 1000, 'FEIJAO', 1, 'UN', 8, 0, 0, 0, 0), (57, 2, 1, '2024-01-15', '789', 1001, 'ARROZ', 1, 'UN', 10, 0, 0, 0, 0)"}
                Assert.True(dal.ExecuteSQL(comando, Path.Combine(pasta.Caminho, "cfe.db3")))
            Next
            dal.ExecuteSQL("CREATE TABLE produtos (codred INT, es1_familia INT, es1_departamento INT, es1_secao INT)", Path.Combine(pasta.Caminho, "plu.db3"))
            For Each tabela In {"st_familia", "st_departamento", "st_secao"}
                dal.ExecuteSQL("CREATE TABLE " & tabela & " (tab_cod INT, tab_desc TEXT)", Path.Combine(pasta.Caminho, "plu.db3"))
            Next

            Assert.True(New Meliuz.clsMeliuz().Meliuz_EnviarRelatorio("T", servidor.Endereco, 1, "12345678000190", "98765432000110", "2024-01-15"))
            Return servidor.Pedidos.Single().Item3
        End Using
    End Function

    <Fact>
    Public Sub Meliuz_EnviarRelatorio_gera_cada_venda_com_o_caixa_da_sua_linha()
        Assert.Contains("|12345678000190|2|570""", EnviarRelatorioMeliuz())
    End Sub

    <Fact>
    Public Sub Meliuz_EnviarRelatorio_da_a_cada_venda_so_os_seus_pagamentos()
        Assert.Contains("""money:10"";""789:", EnviarRelatorioMeliuz())
    End Sub

    <Fact>
    Public Sub Meliuz_EnviarRelatorio_fecha_as_aspas_da_hora_do_cabecalho()
        Assert.Contains("Z"";""2024-01-15"";", EnviarRelatorioMeliuz())
    End Sub

    ' The sale of coupon 57, register 1, on 2024-01-15: one item with a discount that day, and the
    ' same coupon and register used on 2024-01-14.
    Private Shared Sub CriarVendaEpromo(pasta As PastaPDV)
        Dim dal As New ClsDAL()
        For Each comando In {
            "CREATE TABLE itenscfe (nrv INT, caixa INT, data TEXT, hora TEXT, opr INT, nitem INT, nome_s TEXT, cod_red INT, codigo TEXT, quantidade REAL, vlrunitario REAL, cancelado INT, desconto REAL, vlracrescimo REAL)",
            "CREATE TABLE itensdescretro (nrv INT, caixa INT, data TEXT, nitem INT, codprod INT, vlrdesc REAL, tipodesc INT, aplicar_desc INT)",
            "CREATE TABLE integracao (nrv INT, caixa INT, data TEXT, status INT, id_logs INT, tipo_integracao TEXT, cpfconsumidor TEXT)",
            "INSERT INTO itenscfe VALUES (57, 1, '2024-01-15', '2024-01-15 10:30:00', 3, 1, 'ARROZ', 1001, '789', 1, 10, 0, 0, 0)",
            "INSERT INTO itensdescretro VALUES (57, 1, '2024-01-15', 1, 1001, 1, 7, 1), (57, 1, '2024-01-14', 1, 1001, 5, 7, 1)",
            "INSERT INTO integracao VALUES (57, 1, '2024-01-15', 0, 77, 'EPROMO', ''), (57, 1, '2024-01-14', 0, 0, 'EPROMO', '')"}
            Assert.True(dal.ExecuteSQL(comando, Path.Combine(pasta.Caminho, "cfe.db3")))
        Next
    End Sub

    <Fact>
    Public Sub GerarVendaEpromo_soma_so_os_descontos_do_dia_da_venda()
        Using pasta As New PastaPDV()
            CriarVendaEpromo(pasta)

            Dim venda = New ePromo.clsEpromo().GerarVendaEpromo(57, 1, "12345678000190", #2024-01-15#)

            Assert.Equal(1D, venda.produtos(0).totalDesconto)
        End Using
    End Sub

    <Fact>
    Public Sub Epromo_EnviarVenda_Pendente_marca_so_a_venda_enviada_e_guarda_o_seu_log()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("{""content"":{""token"":""T1""}}", 18501)
            CriarVendaEpromo(pasta)
            Dim dal As New ClsDAL()
            dal.ExecuteSQL("CREATE TABLE integracao (nome_integracao TEXT, habilitado INT, base_url TEXT, username TEXT, pwd TEXT)", Path.Combine(pasta.Caminho, "plu.db3"))
            dal.ExecuteSQL("INSERT INTO integracao VALUES ('EPROMO', 1, '" & servidor.Endereco & "', 'usr', 'pwd')", Path.Combine(pasta.Caminho, "plu.db3"))

            Call New ePromo.clsEpromo().Epromo_EnviarVenda_Pendente(New Dictionary(Of String, String) From {{"cnpjempresa", "12345678000190"}, {"filial", "1"}, {"NomeIntegracao", "EPROMO"}})

            Assert.Equal(1, servidor.Pedidos.Where(Function(p) p.Item2 = "/vendas/pdv-etl").Count)
            Dim linhas = dal.ExecutaQueryDT("select data, status, id_logs from integracao order by data").Rows
            Assert.Equal({"2024-01-14 0 0", "2024-01-15 1 77"}, linhas.Cast(Of Data.DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
        End Using
    End Sub

End Class
