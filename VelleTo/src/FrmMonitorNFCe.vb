''' <summary>
''' A hidden form that starts a background thread on Load, sends queued files once, then closes
''' itself. iTipoMonitor picks the route: 1 resends contingency files and then resolves pending ones
''' through clsNFCe, and 2 uploads the Contingencia and Pendentes folders to a web service host read
''' from the INI file. Any other value sends nothing and just logs and closes. The public fields
''' must be set before Load, because the worker reads them. Double-clicking nTool or disposing the
''' form aborts the worker.
''' </summary>
Public Class FrmMonitorNFCe

    Public clsEmp
    Public strPath As String
    Public strPathPend As String
    Public bGeraQrCodeXml As Boolean
    Public strCX As String
    Public iTipoMonitor As Integer
    Public iLoja As Integer
    ''' <summary>
    ''' This default layout version is passed only on route 1.
    ''' </summary>
    Public strVersaoLayout As String = "4.00"
    Public TipoAmbiente As String
    Public TimeOutTransmissao As String

    Private iContTimer As Integer
    Private trd As System.Threading.Thread
    Private trdArq As System.Threading.Thread

    Private Sub nTool_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles nTool.MouseDoubleClick
        Try
            ' Stops the worker if it is still running before nTool and the form are torn down; any
            ' exception during teardown is swallowed.
            If trd IsNot Nothing Then
                If trd.IsAlive Then
                    trd.Abort()
                End If
            End If
            nTool.Dispose()
            Me.Close()
            Me.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub FrmMonitorNFCe_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        Try
            ' Repeats the abort so the worker also stops when the form is disposed by some path
            ' other than the nTool double-click.
            If trd IsNot Nothing Then
                If trd.IsAlive Then
                    trd.Abort()
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub
    Private Sub FrmMonitorNFCe_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
    End Sub
    Private Sub FrmMonitorNFCe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            iContTimer = 0
            ' The form never shows; it exists only to host the worker and nTool.
            Me.Visible = False
            trd = New System.Threading.Thread(AddressOf EnviarConting)
            ' As a background thread, the worker does not keep the process alive after the
            ' application exits.
            trd.IsBackground = True
            trd.Start()

        Catch ex As Exception
            mdlGeral.CriarArquivoLog("Falha ao carregar monitor - Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
            Call Me.Close()
        End Try
    End Sub
    Private Sub tTimerMonitor_Tick(sender As Object, e As EventArgs) Handles tTimerMonitor.Tick
    End Sub
    Private Sub EnviarConting()
        Try
            ' Copies this form's environment and timeout settings into the clsNFCe instance before
            ' any send.
            Dim nfce As New clsNFCe With {.TipoAmbiente = TipoAmbiente, .TimeOutTransmissao = TimeOutTransmissao}

            mdlGeral.CriarArquivoLog("Iniciar envio de arquivos: ItipoMonitor = " & iTipoMonitor, "", "", False, False, False)
            Select Case iTipoMonitor
                Case 1
                    nfce.EnviarContingencia(strPath, bGeraQrCodeXml, clsEmp, strCX, False, Nothing, strVersaoLayout, Nothing, "", "", "", Nothing, Nothing, Nothing, Nothing)
                    ' Runs only after the contingency send returns. clsEmp is declared without a
                    ' type, so emp_codigo is resolved late-bound at run time.
                    nfce.ResolverPendentes(strPathPend, clsEmp, strCX, clsEmp.emp_codigo, Nothing, False, iTipoMonitor, "", Nothing, Nothing, "", False, "", 168, Nothing)
                Case 2
                    Dim strHostAddress As String
                    strHostAddress = mdlGeral.LeINI("WSLINEAR", "HOSTADDRESS", "", "")
                    mdlGeral.CriarArquivoLog("Path: " & AppPath & " / HostAddress: " & strHostAddress, "", "", False, False, False)
                    ' CInt(strCX) throws on a non-numeric register value, which jumps to the Catch
                    ' and closes the form before anything is uploaded; the contingency folder is
                    ' always sent before the pending one.
                    nfce.EnviarArquivoWS(AppPath & "\NFCe\Contingencia", strHostAddress, iLoja, "XML_CONT", CInt(strCX), "*.xml*")
                    nfce.EnviarArquivoWS(AppPath & "\NFCe\Pendentes", strHostAddress, iLoja, "XML_PEND", CInt(strCX), "*.xml*")
            End Select
            mdlGeral.CriarArquivoLog("Fim envio de arquivos", "", "", False, False, False)
            nfce = Nothing
            If trd IsNot Nothing Then
                ' trd is normally the current thread here, so this check skips a self-abort and
                ' lets the thread end by returning.
                If trd.IsAlive AndAlso trd IsNot System.Threading.Thread.CurrentThread Then
                    trd.Abort()
                End If
            End If
            Me.Close()

        Catch ex As Exception
            mdlGeral.CriarArquivoLog("MonitorNFCe - Erro: " & ex.Message, "", "", False, False, False)
            If trd IsNot Nothing Then
                If trd.IsAlive Then
                    trd.Abort()
                End If
            End If
            Me.Close()
        End Try
    End Sub
    Private Sub TransportadorLinear()
        Try
            Dim clsNFCe As New clsNFCe
            Dim strHostAddress As String
            strHostAddress = mdlGeral.LeINI("WSLINEAR", "HOSTADDRESS", "", "")
            ' Uploads every file ("*.*") in AppPathTrans under the ARQ_TRANS tag; errors are
            ' logged with their stack trace and not rethrown.
            clsNFCe.EnviarArquivoWS(AppPathTrans, strHostAddress, iLoja, "ARQ_TRANS", CInt(strCX), "*.*")
        Catch ex As Exception
            mdlGeral.CriarArquivoLog("TransportadorLinear - " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
        End Try
    End Sub

End Class

Public MustInherit Class BaseDispose : Implements IDisposable
    Private disposed As Boolean = False
    Private instName As String

    ''' <summary>
    ''' Dispose only calls GC.SuppressFinalize and releases nothing itself; a failure is logged
    ''' rather than thrown.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Take this object off the finalization Queue 
            ' and prevent finalization code for this object
            ' from executing a second time.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            mdlGeral.CriarLog("ERRO: Não conseguiu executar o DISPOSE da classe!!!", "", "", False, False, False)
        End Try

    End Sub    'Dispose
End Class
