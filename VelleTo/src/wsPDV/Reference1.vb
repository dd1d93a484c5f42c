' Wraps six remote SOAP operations behind typed methods on a SoapHttpClientProtocol subclass. Each
' blocking method packs its arguments into an object array for Invoke and unpacks the reply array:
' index 0 is the return value, and index 1, when present, is the new value of a ByRef argument.
' Each asynchronous overload sends the same array through InvokeAsync with a callback created on
' first use. That callback wraps the library's InvokeCompletedEventArgs in an operation-specific
' args class and raises the matching Completed event. Url and UseDefaultCredentials share a flag,
' so credentials enabled automatically for a localhost endpoint are disabled again when the
' endpoint moves elsewhere.
Option Strict On
Option Explicit On


Namespace wsPDV
    
    ''' <summary>
    ''' Client for the SOAP binding named wsPDVSoap. Every call is posted to Url, which the
    ''' constructor reads from the application settings.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsPDVSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class wsPDV
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one completion callback per operation. Each is created on the first
        ''' asynchronous call of its operation and reused afterwards, so later calls allocate no new
        ''' delegate.
        ''' </summary>
        Private Inserir_LogErroOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessarFaixaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadArquivoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DownloadArquivoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Processar_Dados_ClienteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessarDADOSCXOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once UseDefaultCredentials is treated as chosen, either by the caller or by
        ''' the constructor's non-local branch. While it is False, moving Url from a localhost
        ''' address to a non-local one switches default credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Starts from the configured endpoint. A localhost endpoint on port 1024 or above gets the
        ''' current user's credentials automatically and is marked as not explicit, so a later Url
        ''' change can undo that. Any other endpoint is marked explicit, which stops the Url setter
        ''' from touching credentials.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Passes through the shadowing Url setter below, which compares the old base address
            ' with the new one before storing it.
            Me.Url = My.MySettings.Default.VelleTo_wsPDV_wsPDV
            ' A configured URL that is not an absolute URI makes this check throw, so an unusable
            ' setting fails while the proxy is being built.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that leaving a localhost endpoint clears credentials that were
        ''' only enabled implicitly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. Example: the old host is localhost on port 8080,
                ' the flag is False, and the new host is different, so default credentials are
                ' turned off. If the flag is True, the caller's choice is kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False. Going
                    ' through the shadowing setter would mark the value as the caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property counts as the caller's choice, even one that
        ''' repeats the current value. After that, the Url setter no longer overrides it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event fires at most once per asynchronous call of its operation, carrying the
        ''' outcome in its typed args. If no handler is attached, the completion is dropped.
        ''' </summary>
        Public Event Inserir_LogErroCompleted As Inserir_LogErroCompletedEventHandler
        
        Public Event ProcessarFaixaCompleted As ProcessarFaixaCompletedEventHandler
        
        Public Event UploadArquivoCompleted As UploadArquivoCompletedEventHandler
        
        Public Event DownloadArquivoCompleted As DownloadArquivoCompletedEventHandler
        
        Public Event Processar_Dados_ClienteCompleted As Processar_Dados_ClienteCompletedEventHandler
        
        Public Event ProcessarDADOSCXCompleted As ProcessarDADOSCXCompletedEventHandler
        
        ''' <summary>
        ''' Arguments go out in declared order. The reply array holds the Boolean return at index 0
        ''' and the new retWS text at index 1. retWS is sent in the request as well as being
        ''' overwritten from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Inserir_LogErro", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Inserir_LogErro(ByVal strErr As String, ByVal Desc As String, ByVal Linha As Integer, ByVal Modulo As String, ByVal Rotina As String, ByVal Usuario As Integer, ByVal NomeComp As String, ByVal nCaixa As Integer, ByVal iFilial As Integer, ByRef retWS As String) As Boolean
            Dim results() As Object = Me.Invoke("Inserir_LogErro", New Object() {strErr, Desc, Linha, Modulo, Rotina, Usuario, NomeComp, nCaixa, iFilial, retWS})
            retWS = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Overload without user state. It forwards Nothing as userState, so callers cannot tell
        ''' concurrent calls apart in the completion event.
        ''' </summary>
        Public Overloads Sub Inserir_LogErroAsync(ByVal strErr As String, ByVal Desc As String, ByVal Linha As Integer, ByVal Modulo As String, ByVal Rotina As String, ByVal Usuario As Integer, ByVal NomeComp As String, ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal retWS As String)
            Me.Inserir_LogErroAsync(strErr, Desc, Linha, Modulo, Rotina, Usuario, NomeComp, nCaixa, iFilial, retWS, Nothing)
        End Sub
        
        ''' <summary>
        ''' Registers the completion callback lazily, then starts the request with the same argument
        ''' order as the blocking call. retWS is only sent here; the server's value is read later
        ''' from Inserir_LogErroCompletedEventArgs.retWS.
        ''' </summary>
        Public Overloads Sub Inserir_LogErroAsync(ByVal strErr As String, ByVal Desc As String, ByVal Linha As Integer, ByVal Modulo As String, ByVal Rotina As String, ByVal Usuario As Integer, ByVal NomeComp As String, ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal retWS As String, ByVal userState As Object)
            If (Me.Inserir_LogErroOperationCompleted Is Nothing) Then
                Me.Inserir_LogErroOperationCompleted = AddressOf Me.OnInserir_LogErroOperationCompleted
            End If
            Me.InvokeAsync("Inserir_LogErro", New Object() {strErr, Desc, Linha, Modulo, Rotina, Usuario, NomeComp, nCaixa, iFilial, retWS}, Me.Inserir_LogErroOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the asynchronous request finishes. The library's InvokeCompletedEventArgs is
        ''' repackaged into the typed args, so handlers read Result and retWS instead of indexing
        ''' the raw array.
        ''' </summary>
        Private Sub OnInserir_LogErroOperationCompleted(ByVal arg As Object)
            ' Inserir_LogErroCompletedEvent is the delegate field Visual Basic declares behind the
            ' event. Nothing means no handler is attached, and then any error from the call is
            ' never surfaced.
            If (Not (Me.Inserir_LogErroCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Inserir_LogErroCompleted(Me, New Inserir_LogErroCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that returns the server's string reply unparsed. With no ByRef parameters,
        ''' only index 0 of the reply is read.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcessarFaixa", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessarFaixa(ByVal nCaixa As Integer, ByVal iFilial As Integer) As String
            Dim results() As Object = Me.Invoke("ProcessarFaixa", New Object() {nCaixa, iFilial})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ProcessarFaixaAsync(ByVal nCaixa As Integer, ByVal iFilial As Integer)
            Me.ProcessarFaixaAsync(nCaixa, iFilial, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern as Inserir_LogErroAsync. The reply reaches the handler
        ''' through ProcessarFaixaCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub ProcessarFaixaAsync(ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal userState As Object)
            If (Me.ProcessarFaixaOperationCompleted Is Nothing) Then
                Me.ProcessarFaixaOperationCompleted = AddressOf Me.OnProcessarFaixaOperationCompleted
            End If
            Me.InvokeAsync("ProcessarFaixa", New Object() {nCaixa, iFilial}, Me.ProcessarFaixaOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessarFaixaOperationCompleted(ByVal arg As Object)
            If (Not (Me.ProcessarFaixaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ProcessarFaixaCompleted(Me, New ProcessarFaixaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The byte array travels as base64 text inside the XML body, so the request grows by about
        ''' a third: a 3,000-byte file becomes 4,000 base64 characters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UploadArquivo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadArquivo(ByVal nomeDoArquivo As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal arquivoByte() As Byte) As String
            Dim results() As Object = Me.Invoke("UploadArquivo", New Object() {nomeDoArquivo, arquivoByte})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UploadArquivoAsync(ByVal nomeDoArquivo As String, ByVal arquivoByte() As Byte)
            Me.UploadArquivoAsync(nomeDoArquivo, arquivoByte, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the upload without blocking. The server's string reply arrives through
        ''' UploadArquivoCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub UploadArquivoAsync(ByVal nomeDoArquivo As String, ByVal arquivoByte() As Byte, ByVal userState As Object)
            If (Me.UploadArquivoOperationCompleted Is Nothing) Then
                Me.UploadArquivoOperationCompleted = AddressOf Me.OnUploadArquivoOperationCompleted
            End If
            Me.InvokeAsync("UploadArquivo", New Object() {nomeDoArquivo, arquivoByte}, Me.UploadArquivoOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadArquivoOperationCompleted(ByVal arg As Object)
            If (Not (Me.UploadArquivoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UploadArquivoCompleted(Me, New UploadArquivoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The reply is decoded from base64 back into bytes. If the decoded value is Nothing, the
        ''' cast passes it through rather than producing an empty array, so callers should check for
        ''' it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DownloadArquivo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DownloadArquivo(ByVal nomeDoArquivo As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Dim results() As Object = Me.Invoke("DownloadArquivo", New Object() {nomeDoArquivo})
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub DownloadArquivoAsync(ByVal nomeDoArquivo As String)
            Me.DownloadArquivoAsync(nomeDoArquivo, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the download without blocking. The bytes arrive through
        ''' DownloadArquivoCompletedEventArgs.Result once the whole reply has been decoded.
        ''' </summary>
        Public Overloads Sub DownloadArquivoAsync(ByVal nomeDoArquivo As String, ByVal userState As Object)
            If (Me.DownloadArquivoOperationCompleted Is Nothing) Then
                Me.DownloadArquivoOperationCompleted = AddressOf Me.OnDownloadArquivoOperationCompleted
            End If
            Me.InvokeAsync("DownloadArquivo", New Object() {nomeDoArquivo}, Me.DownloadArquivoOperationCompleted, userState)
        End Sub
        
        Private Sub OnDownloadArquivoOperationCompleted(ByVal arg As Object)
            If (Not (Me.DownloadArquivoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DownloadArquivoCompleted(Me, New DownloadArquivoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends strCPFCNPJ exactly as given, so any formatting the server expects must be applied
        ''' by the caller. The string reply is returned unparsed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Processar_Dados_Cliente", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Processar_Dados_Cliente(ByVal strCPFCNPJ As String, ByVal iFilial As Integer) As String
            Dim results() As Object = Me.Invoke("Processar_Dados_Cliente", New Object() {strCPFCNPJ, iFilial})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Processar_Dados_ClienteAsync(ByVal strCPFCNPJ As String, ByVal iFilial As Integer)
            Me.Processar_Dados_ClienteAsync(strCPFCNPJ, iFilial, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern as the other asynchronous operations. The reply reaches
        ''' Processar_Dados_ClienteCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub Processar_Dados_ClienteAsync(ByVal strCPFCNPJ As String, ByVal iFilial As Integer, ByVal userState As Object)
            If (Me.Processar_Dados_ClienteOperationCompleted Is Nothing) Then
                Me.Processar_Dados_ClienteOperationCompleted = AddressOf Me.OnProcessar_Dados_ClienteOperationCompleted
            End If
            Me.InvokeAsync("Processar_Dados_Cliente", New Object() {strCPFCNPJ, iFilial}, Me.Processar_Dados_ClienteOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessar_Dados_ClienteOperationCompleted(ByVal arg As Object)
            If (Not (Me.Processar_Dados_ClienteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Processar_Dados_ClienteCompleted(Me, New Processar_Dados_ClienteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same out-parameter shape as Inserir_LogErro: results(0) is the Boolean return and
        ''' results(1) replaces strErros. Because strErros is also sent, whatever the caller passes
        ''' in reaches the server before being overwritten.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcessarDADOSCX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessarDADOSCX(ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal sLinha As String, ByRef strErros As String) As Boolean
            Dim results() As Object = Me.Invoke("ProcessarDADOSCX", New Object() {nCaixa, iFilial, sLinha, strErros})
            strErros = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The asynchronous form takes strErros ByVal and can only send it. The server's text comes
        ''' back through ProcessarDADOSCXCompletedEventArgs.strErros.
        ''' </summary>
        Public Overloads Sub ProcessarDADOSCXAsync(ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal sLinha As String, ByVal strErros As String)
            Me.ProcessarDADOSCXAsync(nCaixa, iFilial, sLinha, strErros, Nothing)
        End Sub
        
        Public Overloads Sub ProcessarDADOSCXAsync(ByVal nCaixa As Integer, ByVal iFilial As Integer, ByVal sLinha As String, ByVal strErros As String, ByVal userState As Object)
            If (Me.ProcessarDADOSCXOperationCompleted Is Nothing) Then
                Me.ProcessarDADOSCXOperationCompleted = AddressOf Me.OnProcessarDADOSCXOperationCompleted
            End If
            Me.InvokeAsync("ProcessarDADOSCX", New Object() {nCaixa, iFilial, sLinha, strErros}, Me.ProcessarDADOSCXOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessarDADOSCXOperationCompleted(ByVal arg As Object)
            If (Not (Me.ProcessarDADOSCXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ProcessarDADOSCXCompleted(Me, New ProcessarDADOSCXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the outstanding call started with this same userState object. Its Completed
        ''' event then reports Cancelled, and reading Result on those args throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or String.Empty is not local. Any other text goes to the Uri constructor,
            ' which throws UriFormatException if the text is not an absolute URI.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Typed view over the reply array of an asynchronous Inserir_LogErro call. Index 0 is the
    ''' Boolean result and index 1 is the retWS text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Inserir_LogErroCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply array as passed in from InvokeCompletedEventArgs.Results. It is read only through
        ''' the getters below, after the outcome has been checked.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws first: InvalidOperationException if the call was
        ''' cancelled, or TargetInvocationException wrapping Error if it failed. The array is
        ''' therefore indexed only after a successful call.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        ''' <summary>
        ''' Server's value for the ByRef retWS argument of the blocking form. It has the same
        ''' failure check as Result.
        ''' </summary>
        Public ReadOnly Property retWS() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for ProcessarFaixaCompleted, exposing the single string reply at index 0 once the
    ''' outcome check passes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ProcessarFaixaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for UploadArquivoCompleted, exposing the server's string reply at index 0 once the
    ''' outcome check passes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UploadArquivoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for DownloadArquivoCompleted, exposing the decoded bytes at index 0 once the outcome
    ''' check passes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DownloadArquivoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for Processar_Dados_ClienteCompleted, exposing the string reply at index 0 once the
    ''' outcome check passes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Processar_Dados_ClienteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for ProcessarDADOSCXCompleted. Like Inserir_LogErro, the reply carries a Boolean at
    ''' index 0 and returned text at index 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ProcessarDADOSCXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        ''' <summary>
        ''' Server's value for the ByRef strErros argument of the blocking form, read from index 1
        ''' after the same failure check as Result.
        ''' </summary>
        Public ReadOnly Property strErros() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signatures for the six Completed events. The sender is the wsPDV instance that
    ''' raised the event.
    ''' </summary>
    Public Delegate Sub Inserir_LogErroCompletedEventHandler(ByVal sender As Object, ByVal e As Inserir_LogErroCompletedEventArgs)

    Public Delegate Sub ProcessarFaixaCompletedEventHandler(ByVal sender As Object, ByVal e As ProcessarFaixaCompletedEventArgs)

    Public Delegate Sub UploadArquivoCompletedEventHandler(ByVal sender As Object, ByVal e As UploadArquivoCompletedEventArgs)

    Public Delegate Sub DownloadArquivoCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadArquivoCompletedEventArgs)

    Public Delegate Sub Processar_Dados_ClienteCompletedEventHandler(ByVal sender As Object, ByVal e As Processar_Dados_ClienteCompletedEventArgs)

    Public Delegate Sub ProcessarDADOSCXCompletedEventHandler(ByVal sender As Object, ByVal e As ProcessarDADOSCXCompletedEventArgs)

End Namespace
