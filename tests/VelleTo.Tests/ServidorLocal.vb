Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An HTTP listener on 127.0.0.1 (the given port, else a free one) answering every request with
''' a fixed body; it keeps the method, path and body of the requests it got.
''' </summary>
Public Class ServidorLocal
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Public ReadOnly Property Endereco As String
    Public ReadOnly Property Pedidos As New List(Of Tuple(Of String, String, String))

    Public Sub New(resposta As String, Optional porta As Integer = 0)
        If porta = 0 Then
            Dim tcp As New TcpListener(IPAddress.Loopback, 0)
            tcp.Start()
            porta = CType(tcp.LocalEndpoint, IPEndPoint).Port
            tcp.Stop()
        End If
        Endereco = "http://127.0.0.1:" & porta
        _listener.Prefixes.Add(Endereco & "/")
        _listener.Start()
        Task.Run(Sub()
                     While _listener.IsListening
                         Try
                             Dim ctx = _listener.GetContext()
                             Dim corpo = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                             SyncLock Pedidos
                                 Pedidos.Add(Tuple.Create(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, corpo))
                             End SyncLock
                             Dim bytes = Encoding.UTF8.GetBytes(resposta)
                             ctx.Response.ContentType = "application/json"
                             ctx.Response.ContentLength64 = bytes.Length
                             ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                             ctx.Response.Close()
                         Catch
                             Exit While
                         End Try
                     End While
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class

''' <summary>
''' A till folder under the temp folder, set as the library's AppPath; removed afterwards.
''' </summary>
Public Class PastaPDV
    Implements IDisposable

    Public ReadOnly Property Caminho As String

    Shared Sub New()
        ' xunit runs shadow copies of the assemblies; Mono looks for SQLite's native library
        ' beside the copied System.Data.SQLite.dll, so it is put there too.
        Dim destino = Path.Combine(Path.GetDirectoryName(GetType(System.Data.SQLite.SQLiteConnection).Assembly.Location), "SQLite.Interop.dll")
        Dim origem = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQLite.Interop.dll")
        If File.Exists(origem) AndAlso Not File.Exists(destino) Then File.Copy(origem, destino)
    End Sub

    Public Sub New()
        Caminho = Path.Combine(Path.GetTempPath(), "velleto_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Caminho)
        VelleTo.mdlGeral.AppPath = Caminho
    End Sub

    Public Sub EscreverIni(conteudo As String)
        File.WriteAllText(Path.Combine(Caminho, "pdvlinx.ini"), conteudo)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Caminho, True)
        Catch
        End Try
    End Sub
End Class
