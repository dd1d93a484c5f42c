Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class WsPDVTests

    ''' <summary>The three WSPDV calls, against the stand-in in stubs/WsPDV started on a free port.</summary>
    <Fact>
    Public Sub Log_de_erro_dados_do_caixa_e_arquivo_chegam_ao_WSPDV()
        Using pasta As New PastaPDV()
            Dim recebidos = Path.Combine(pasta.Caminho, "wspdv")
            Dim tcp As New TcpListener(IPAddress.Loopback, 0)
            tcp.Start()
            Dim porta = CType(tcp.LocalEndpoint, IPEndPoint).Port
            tcp.Stop()
            Dim raiz = AppDomain.CurrentDomain.BaseDirectory
            Do Until Directory.Exists(Path.Combine(raiz, "stubs"))
                raiz = Path.GetDirectoryName(raiz.TrimEnd("/"c))
            Loop
            Dim servidor = Process.Start(New ProcessStartInfo("mono", Path.Combine(raiz, "stubs", "WsPDV", "bin", "WsPDV.exe") & " http://127.0.0.1:" & porta & "/ " & recebidos) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            Try
                servidor.StandardOutput.ReadLine() ' written once it listens
                pasta.EscreverIni("[WSPDV]" & vbCrLf & "URLWSPDV=http://127.0.0.1:" & porta & "/wsPDV.asmx" & vbCrLf)
                Dim ws As Object = CreateObject("VelleTo.clsWsPDV")
                Dim retWS As String = "", erros As String = ""

                Assert.True(ws.wsInserir_LogErro("91", "Erro de teste", 120, "mdlVenda", "FecharVenda", "7", "CAIXA01", 1, 95, retWS))
                Assert.True(ws.wsProcessarDADOSCX(1, 95, "001|ABERTURA|100,00", erros))
                Assert.Equal(Path.Combine(recebidos, "arquivos", "caixa001.log"), ws.wsUpLoadArquivo("caixa001.log", Text.Encoding.UTF8.GetBytes("log do caixa")))

                Assert.Contains(vbTab & "Erro de teste" & vbTab & "120" & vbTab, File.ReadAllText(Path.Combine(recebidos, "LogErro.txt")))
                Assert.Contains(vbTab & "95" & vbTab & "1" & vbTab & "001|ABERTURA|100,00", File.ReadAllText(Path.Combine(recebidos, "DADOSCX.txt")))
                Assert.Equal("log do caixa", File.ReadAllText(Path.Combine(recebidos, "arquivos", "caixa001.log")))
            Finally
                servidor.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>With the WSLinear server down, the remote release query hands back the request's error.</summary>
    <Fact>
    Public Sub Liberacao_remota_sem_servidor_devolve_o_erro_da_requisicao()
        Using pasta As New PastaPDV()
            Dim tcp As New TcpListener(IPAddress.Loopback, 0)
            tcp.Start()
            Dim porta = CType(tcp.LocalEndpoint, IPEndPoint).Port
            tcp.Stop()
            pasta.EscreverIni("[wslinear]" & vbCrLf & "hostaddress=http://127.0.0.1:" & porta & vbCrLf)
            Dim ws As Object = CreateObject("VelleTo.clsWsPDV")
            Dim objRet As Object = Nothing, retorno As String = "", usuario As String = ""

            Assert.True(ws.WsLinearLiberacaoRemotaConsultar(objRet, retorno, usuario, 9711, 2, "2025-07-10 10:00:00", 55))
            Assert.StartsWith("Erro: ", retorno)
        End Using
    End Sub

End Class
