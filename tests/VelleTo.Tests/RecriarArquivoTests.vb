Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class RecriarArquivoTests

    ''' <summary>The till's plugin: rebuilds the RV file in LOGS\ddMMyy and says so.</summary>
    Public Class PluginPDV
        Public Function RecriarRV(a As Boolean, de As String, ate As String, numero As Long, Optional e As Object = Nothing, Optional modo As Integer = 0, Optional serie As Integer = 0,
                                  Optional h As Boolean = False, Optional caixa As Integer = 0, Optional j As Boolean = False, Optional k As Boolean = False, Optional l As String = "",
                                  Optional m As Boolean = False, Optional ByRef retorno As String = "", Optional ByRef rv As String = "") As Boolean
            Dim pasta = Directory.CreateDirectory(Path.Combine(VelleTo.mdlGeral.AppPath, "LOGS", CDate(de).ToString("ddMMyy"))).FullName
            File.WriteAllText(Path.Combine(pasta, "RV" & numero.ToString("000000") & "." & caixa.ToString("000")), "RV 57")
            retorno = "Recriado pelo PDV"
            Return True
        End Function
        Public Sub LimparFidelidade()
        End Sub
    End Class

    <Fact>
    Public Sub Registro_de_tipo_invalido_apos_um_RV_e_informado_como_erro_sem_arquivo()
        Using pasta As New PastaPDV(), servidor As New ServidorLocal("[{""rv"":57,""caixa"":7,""serie"":1,""data"":""2024-01-15T00:00:00"",""tipo_recriar"":2}," &
                                                                     "{""rv"":58,""caixa"":7,""serie"":1,""data"":""2024-01-15T00:00:00"",""tipo_recriar"":9}]")
            pasta.EscreverIni("[wslinear]" & vbCrLf & "hostaddress=" & servidor.Endereco & vbCrLf)

            CreateObject("VelleTo.Processamentos.RecriarArquivo").trVerificarArquivosRecriar(1, 7, New PluginPDV)
            ' The list, the two records and the end.
            For i = 1 To 100
                If servidor.Pedidos.Count >= 4 Then Exit For
                Threading.Thread.Sleep(100)
            Next

            Dim invalido = JObject.Parse(servidor.Pedidos(2).Item3)
            Assert.Equal("", invalido("nomeArquivo").ToString)
            Assert.Equal("", invalido("retArquivo").ToString)
            Assert.Contains("Tipo de Arquivo inválido: 9", invalido("stringJson").ToString)
        End Using
    End Sub

End Class
