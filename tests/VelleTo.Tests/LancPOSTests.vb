Imports System.Data.SQLite
Imports System.IO

Public Class LancPOSTests

    Private Shared Sub Executar(arquivo As String, ParamArray comandos As String())
        Using cn As New SQLiteConnection("Data Source=" & arquivo & ";Version=3;")
            cn.Open()
            For Each comando In comandos
                Using cmd As New SQLiteCommand(comando, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Retornar_LancPOS_CFe_lista_os_pagamentos_pos_da_venda_e_do_prazo()
        Using pasta As New PastaPDV()
            Executar(Path.Combine(pasta.Caminho, "cfe.db3"),
                "CREATE TABLE mpcfe (data TEXT, hora TEXT, num_nfce INTEGER, nrv INTEGER, caixa INTEGER, codmp INTEGER, vlrmp REAL, tpintegra INTEGER, codfin INTEGER, nomefin TEXT, id INTEGER, statuscupom INTEGER)",
                "CREATE TABLE tef (coo INTEGER, valor REAL, seq INTEGER, nsu TEXT, codigo INTEGER, autorizatrans TEXT, parcelas INTEGER, status INTEGER)",
                "CREATE TABLE recebimentos_prazo (data TEXT, nrv INTEGER, caixa INTEGER, vlrtitulo REAL, codfin INTEGER, nomefin TEXT, id INTEGER)",
                "INSERT INTO mpcfe VALUES ('2025-08-10', '10:00:00', 57, 57, 7, 3, 50.0, 2, 5, 'CARTAO POS', 1, 0)",
                "INSERT INTO recebimentos_prazo VALUES ('2025-08-10', 58, 7, 30.0, 29, 'CREDIARIO POS', 1)")
            ' The till's finalizers (fin.mdb): 29 is a POS payment on credit.
            Executar(Path.Combine(pasta.Caminho, "fin.mdb"), "CREATE TABLE finalizadoras (codigo INTEGER, t_tef TEXT, codmpsatnfce INTEGER)", "INSERT INTO finalizadoras VALUES (29, '0', 3)")
            Dim pos As Object = CreateObject("VelleTo.LancPOS.clsLancPOS")
            pos.DefinirAppPath(pasta.Caminho, pasta.Caminho, "7")

            Dim lancamentos As DataTable = pos.Retornar_LancPOS_CFe(0, "2025-08-10")

            Assert.Equal({"57 CARTAO POS", "58 CREDIARIO POS"}, lancamentos.Rows.Cast(Of DataRow).Select(Function(r) r("nrv") & " " & r("nomefin")))
            ' Nothing left behind stops the till's process when it is collected.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Using
    End Sub

    <Fact>
    Public Sub Preencher_Grid_LancPOS_preenche_a_linha_de_nsu_com_letras_e_responde_True()
        Using frm As New FrmPagamentosPOS()
            Dim dt As New DataTable
            For Each c In {"nrv", "caixa", "data", "vlrmp", "nomefin", "digitado", "codigo", "autorizatrans", "status", "id", "parcelas"}
                dt.Columns.Add(c)
            Next
            dt.Rows.Add(57, 7, "2025-08-10", 50, "CARTAO POS", "0000000000AB12", 1, "123", 0, 1, 3)

            Assert.True(LancPOS.clsLancPOS.Preencher_Grid_LancPOS(frm.grdPOS, dt, frm.imgList))
            Assert.Equal("0000000000AB12", frm.grdPOS.Rows(0).Cells("nsu").Value)
        End Using
    End Sub

    <Fact>
    Public Sub POS_do_pinpad_e_escolhido_mesmo_sem_empresa_da_filial()
        Using pasta As New PastaPDV()
            Executar(Path.Combine(pasta.Caminho, "plu.db3"),
                "CREATE TABLE cad_pos (id INTEGER, descricao TEXT, filial INTEGER, serial TEXT, cod_autorizadora INTEGER)",
                "CREATE TABLE autorizadoras (id_autorizadora INTEGER, tab_desc TEXT, id_estabelecimento TEXT, guid TEXT)",
                "CREATE TABLE empresa (emp_codigo INTEGER, cnpj TEXT, emp_chvintegrador TEXT)",
                "INSERT INTO cad_pos VALUES (7, 'POS BALCAO', 3, 'SN123', 1)",
                "INSERT INTO autorizadoras VALUES (1, 'REDE', '1001', 'G1')")
            Using pos As New VelleTo.POS With {.SerialPINPAD = "SN123"}
                pos.Show()

                Assert.True(pos.bConfirmar)
            End Using
        End Using
    End Sub

End Class
