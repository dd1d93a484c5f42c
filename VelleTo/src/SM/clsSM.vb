Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports VelleTo.DocFiscal
Imports VelleTo.Integracao
Imports VelleTo.LancPOS

Namespace SM
''' <summary>
''' Client for the SM order API. Each public call builds a method/token/jsondata dictionary and a
''' URL, sends it through EnviaRequisicao, and deserializes the reply into a success type or an
''' error type. The ComClass attribute exposes the public members to COM callers.
''' </summary>
<ComClass()>
Public Class clsSM
    ''' <summary>
    ''' Selects what Processar_Pedido_SM does after authenticating. Only BuscarPedido has a branch
    ''' there, so passing ConcluirPedido ends that function with the default False.
    ''' </summary>
    Public Enum Tipo_proc_Pedido_SM
        BuscarPedido = 0
        ConcluirPedido = 1
    End Enum


    ''' <summary>
    ''' Username/key login that returns the deserialized retLogin on success and Nothing on any
    ''' failure or exception. Unlike the other calls it does not add a trailing slash, so urlBase
    ''' must already end with "/".
    ''' </summary>
    Public Function LoginSM(ByVal urlBase As String, ByVal Usuario As String, ByVal Senha As String, ByVal Caixa As Integer, ByVal Filial As Integer) As Object
        Try
            Dim objLogin As Object
            Dim objPost As DadosLogin = New DadosLogin
            Dim Endpoint As String
            Dim strSenha As String
            Dim Data As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim Retorno As String = ""
            Dim objRetLogs As Integracao_Logs = New Integracao_Logs()
            Dim jsonserializersettings As JsonSerializerSettings = New JsonSerializerSettings()
            Dim CodStatus As Long
            ' The key sent is the lowercase hex MD5 of the UTF-8 password (32 characters), never
            ' the plain password.
            strSenha = GetMd5Hash(MD5.Create, Senha)

            objPost.login.user = Usuario
            objPost.login.key = strSenha

            Data.Add("Method", "POST")
            Data.Add("token", "")
            Data.Add("jsondata", "")
            Endpoint = urlBase & "api/v1/login/auth"

            ' The empty token means EnviaRequisicao sends no Authorization header. The POST body
            ' is objPost serialized to JSON.
            Dim IsOk As Boolean = EnviaRequisicao(Data, Retorno, Endpoint, CodStatus, objPost)

            ' Runs before IsOk is checked, so a failed call still parses the error body (or an
            ' empty string), but only the success branch returns the result.
            objLogin = JsonConvert.DeserializeObject(Of retLogin)(Retorno)

            objRetLogs.nome_integracao = "SM"
            objRetLogs.data = Date.Now.ToString("yyyy-MM-dd")
            objRetLogs.hora = Date.Now.ToShortTimeString
            objRetLogs.filial = Filial
            objRetLogs.url = Endpoint
            objRetLogs.origem = "ZenbeZo" 'Caixa ou NFC-e
            objRetLogs.id_origem = "Caixa: " & Caixa.ToString & "/" & "Login"
            objRetLogs.retorno = Retorno
            objRetLogs.payload = JsonConvert.SerializeObject(objPost, jsonserializersettings)

            If Not IsOk Then
                jsonserializersettings.NullValueHandling = NullValueHandling.Ignore
                objRetLogs.status = "0"
            Else
                objRetLogs.status = "1"
            End If

            If IsOk Then
                CriarLog("Login: " & Retorno, "clsSM", "BuscarPedidoSM", False, False, False)
                Return objLogin
            Else
                Return Nothing
            End If
        Catch ex As Exception
            CriarLog("Erro ao tentar fazer Login no Site Mercado: " & ex.Message, "clsSM", "LoginSM", False, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requests an OAuth token. The parsed reply goes to the ByRef objLogin: SM_retOAuth on
    ''' success, SM_OAuth_Error otherwise. The return value is a Boolean boxed as Object, which
    ''' Processar_Pedido_SM tests directly in an If.
    ''' </summary>
    Public Function SM_OAuth(ByVal urlBase As String, ByVal Usuario As String, ByVal PWD As String, ByVal client_id As String, ByVal client_secret As String, ByVal Caixa As Integer, ByVal Filial As Integer, ByRef objLogin As Object) As Object
        Try
            Dim objPost As SM_OAuth = New SM_OAuth
            Dim objEnvio As Object
            Dim Data As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim Retorno As String = ""
            Dim objRetLogs As Integracao_Logs = New Integracao_Logs()
            Dim jsonserializersettings As JsonSerializerSettings = New JsonSerializerSettings()
            Dim CodStatus As Long

            Data.Add("Method", "POST")
            Data.Add("token", "")
            Data.Add("jsondata", "")

            If Microsoft.VisualBasic.Right(urlBase, 1) <> "/" Then
                urlBase = urlBase & "/"
            End If
            objPost.username = Usuario
            objPost.password = PWD
            ' Uses the client_credentials grant but still sends username and password in the same
            ' JSON body.
            objPost.grant_type = "client_credentials"
            objPost.client_id = client_id
            objPost.client_secret = client_secret
            Dim Endpoint As String = urlBase & "api/v1/oauth/token"

            Dim IsOk As Boolean = EnviaRequisicao(Data, Retorno, Endpoint, CodStatus, objPost)

            ' Callers read access_token from the success object and sm_error/error_description
            ' from the error object through late binding, so the property names must match these
            ' types.
            If IsOk Then
                objLogin = JsonConvert.DeserializeObject(Of SM_retOAuth)(Retorno)
            Else
                objLogin = JsonConvert.DeserializeObject(Of SM_OAuth_Error)(Retorno)
            End If

            objRetLogs.nome_integracao = "SM"
            objRetLogs.data = Date.Now.ToString("yyyy-MM-dd")
            objRetLogs.hora = Date.Now.ToShortTimeString
            objRetLogs.filial = Filial
            objRetLogs.url = Endpoint
            objRetLogs.origem = "ZenbeZo" 'Caixa ou NFC-e
            objRetLogs.id_origem = "Caixa: " & Caixa.ToString & "/" & "OAuth"
            objRetLogs.retorno = Retorno
            objRetLogs.payload = JsonConvert.SerializeObject(objEnvio, jsonserializersettings)

            If Not IsOk Then
                objRetLogs.status = "0"
            Else
                objRetLogs.status = "1"
            End If

            ' Authentication success is reported only by the return value; the token itself
            ' travels back through objLogin.
            If IsOk Then
                CriarLog("OAuth: autenticado", "clsSM", "SM_OAuth", False, False, False)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro ao tentar fazer Login no Site Mercado: " & ex.StackTrace, "clsSM", "SM_OAuth", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches one order by number with the bearer token. It fills objPedido with Pedido or
    ''' SM_Pedido_Error and returns the log record through objRetLogs.
    ''' </summary>
    Public Function BuscarPedidoSM(ByVal urlBase As String, ByRef NumeroPedido As String, ByVal Caixa As Integer, ByVal Filial As Integer, ByVal clsLogin As Object, ByRef objPedido As Object, ByRef objRetLogs As Object) As Boolean
        Try
            Dim SMBuscaPed As clsBuscaPedido = New clsBuscaPedido
            Dim Data As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim Retorno As String = ""
            Dim objLogs As Integracao_Logs = New Integracao_Logs
            Dim jsonserializersettings As JsonSerializerSettings = New JsonSerializerSettings
            Dim CodStatus As Long

            ' With no number given, the operator is asked for one. The upper-cased entry is
            ' written back to the ByRef NumeroPedido so the caller sees which order was used.
            If NumeroPedido = "" Then NumeroPedido = clsLancPOS.ColetarDados(clsSatFiscal.TipoDados.Pedido_Site_Mercado_IFood, False, False, False, "").ToString.ToUpper

            Data.Add("Method", "GET")
            ' clsLogin is late-bound, so any object exposing access_token works, normally the
            ' SM_retOAuth from SM_OAuth.
            Data.Add("token", clsLogin.access_token)
            Data.Add("jsondata", "")

            If Microsoft.VisualBasic.Right(urlBase, 1) <> "/" Then
                urlBase = urlBase & "/"
            End If

            Dim Endpoint As String = urlBase & "api/v1/pedido/" & NumeroPedido

            jsonserializersettings.MissingMemberHandling = MissingMemberHandling.Ignore

            Dim IsOk As Boolean = EnviaRequisicao(Data, Retorno, Endpoint, CodStatus, Nothing)

            ' Lets unknown JSON fields be skipped while parsing. On failure the error body is
            ' parsed instead, so Processar_Pedido_SM can show its descricao and message.
            If IsOk Then
                objPedido = JsonConvert.DeserializeObject(Of Pedido)(Retorno, jsonserializersettings)
            Else
                objPedido = JsonConvert.DeserializeObject(Of SM_Pedido_Error)(Retorno, jsonserializersettings)
            End If

            objLogs.nome_integracao = "SM"
            objLogs.data = Date.Now.ToString("yyyy-MM-dd")
            objLogs.hora = Date.Now.ToShortTimeString
            objLogs.filial = Filial
            objLogs.url = Endpoint
            objLogs.origem = "ZenbeZo" 'Caixa ou NFC-e
            objLogs.id_origem = "Caixa: " & Caixa.ToString & "/" & "Pedido"
            objLogs.retorno = Retorno
            objLogs.payload = "GET Pedido: " & Endpoint
            ' The same record is handed to the caller before its status is set; the status
            ' assignment below is made on this same object.
            objRetLogs = objLogs

            If Not IsOk Then
                jsonserializersettings.NullValueHandling = NullValueHandling.Ignore
                objLogs.status = "0"
            Else
                objLogs.status = "1"
            End If

            If IsOk Then
                CriarLog("Pedido: " & Retorno, "clsSM", "BuscarPedidoSM", False, False, False)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro ao tentar buscar um pedido SM: " & ex.Message, "clsSM", "BuscarPedidoSM", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes an order's status with a body-less PUT. It returns True only for a 200 or 204 reply.
    ''' objRetLogs is accepted but the log record built here is not passed back.
    ''' </summary>
    Public Function Mudar_Status_PedidoSM(ByVal urlBase As String, ByRef NumeroPedido As String, ByVal Caixa As Integer, ByVal Filial As Integer, ByVal clsLogin As Object, ByVal Status As String, ByRef objRetLogs As Object) As Boolean
        Try
            Dim SMBuscaPed As clsBuscaPedido = New clsBuscaPedido
            Dim Data As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim Retorno As String = ""
            Dim objLogs As Integracao_Logs = New Integracao_Logs
            Dim jsonserializersettings As JsonSerializerSettings = New JsonSerializerSettings
            Dim CodStatus As Long

            ' Prompts the operator when no number is given. Unlike BuscarPedidoSM, the entry is
            ' not upper-cased.
            If NumeroPedido = "" Then NumeroPedido = clsLancPOS.ColetarDados(clsSatFiscal.TipoDados.Pedido_Site_Mercado_IFood, False, False, False, "")

            Data.Add("Method", "PUT")
            Data.Add("token", clsLogin.access_token)
            Data.Add("jsondata", "")

            If Microsoft.VisualBasic.Right(urlBase, 1) <> "/" Then
                urlBase = urlBase & "/"
            End If
            ' Status is lower-cased into the path, e.g. number "123" and status "ENT" give
            ' ".../api/v1/pedido/123/status/ent".
            Dim Endpoint As String = urlBase & "api/v1/pedido/" & NumeroPedido & "/status/" & LCase(Status)

            jsonserializersettings.MissingMemberHandling = MissingMemberHandling.Ignore

            ' Sent without a body; EnviaRequisicao forces Content-Length 0 for PUT.
            Dim IsOk As Boolean = EnviaRequisicao(Data, Retorno, Endpoint, CodStatus, Nothing)

            objLogs.nome_integracao = "SM"
            objLogs.data = Date.Now.ToString("yyyy-MM-dd")
            objLogs.hora = Date.Now.ToShortTimeString
            objLogs.filial = Filial
            objLogs.url = Endpoint
            objLogs.origem = "ZenbeZo" 'Caixa ou NFC-e
            objLogs.id_origem = "Caixa: " & Caixa.ToString & "/" & "Pedido"
            objLogs.retorno = Retorno
            objLogs.payload = "PUT Pedido: " & Endpoint & "(CONCLUÍDO)"

            If Not IsOk Then
                jsonserializersettings.NullValueHandling = NullValueHandling.Ignore
                objLogs.status = "0"
            Else
                objLogs.status = "1"
            End If

            If IsOk Then
                CriarLog("Pedido: " & Retorno, "clsSM", "Mudar_Status_PedidoSM", False, False, False)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro ao tentar mudar status Pedido para concluído: " & ex.Message, "clsSM", "Mudar_Status_PedidoSM", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point for importing an order. It reads the SM settings row, authenticates, fetches the
    ''' order, checks its status and splits its items into importable, unknown-product and
    ''' zero-price groups, showing dialogs for the last two. Accepted items are added to
    ''' ObjItensPedido.
    ''' </summary>
    Public Function Processar_Pedido_SM(ByVal Tipo As Tipo_proc_Pedido_SM, ByRef NumeroPedido As String, ByVal Caixa As Integer, ByVal Filial As Integer, ByRef ObjItensPedido As Object, ByRef ObjPedido As Object, ByRef objRetLogs As Object) As Boolean
        Try
            Dim objLogin As Object = Nothing
            Dim ObjSQLite As ClsDAL = New ClsDAL
            Dim urlBase As String
            Dim clsPlugin As clsPlugin = New clsPlugin
            Dim dr As DataRow
            Dim dt As DataTable


            ' Collect rejected items so each group can be shown to the operator in one
            ' FrmItensInvalidos dialog.
            Dim Lista_Itens_Produto_Invalido As List(Of Item) = New List(Of Item)
            Dim Lista_Itens_Preco_Zerado As List(Of Item) = New List(Of Item)
            'Lista de Status para processar o pedido na Loja
            Dim aStatus() As String = {"RET", "REP", "PE1", "PE0", "ENP", "ENT"}
            Dim valAux As String = ""
            Dim ResultadoPesquisa() As String

            ResultadoPesquisa = Array.FindAll(Of String)(aStatus, Function(s) s.Equals(valAux))

            Dim NroItem As Integer

            ' Only the first row named SM is used. With no row the function returns False without
            ' any message.
            mdlGeral.cSql = "Select * FROM INTEGRACAO WHERE NOME_INTEGRACAO = 'SM'"
            dt = ObjSQLite.ExecutaQueryDT(mdlGeral.cSql, mdlGeral.nomeArquivoPLU)
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
                ' A disabled integration (habilitado not 1) falls through every branch and returns
                ' the Boolean default False, also silently.
                If dr("habilitado") = 1 Then
                    urlBase = dr("base_url")
                    ' objLogin is filled even on failure, so the else branch below can show the
                    ' error fields.
                    If SM_OAuth(urlBase, dr("username"), dr("pwd"), dr("client_id"), dr("client_secret"), Caixa, Filial, objLogin) Then
                        If Tipo = Tipo_proc_Pedido_SM.BuscarPedido Then
                            If Not BuscarPedidoSM(urlBase, NumeroPedido, Caixa, Filial, objLogin, ObjPedido, objRetLogs) Then
                                'Exibe Log do erro
                                clsPlugin.MsgBox("Pesquisar Pedido Site Mercado", "Atenção, não foi possível consultar o pedido." & vbCrLf & ObjPedido.descricao & vbCrLf & ObjPedido.message, "Entra = Confirmar", 0, False)
                                ' Return Nothing in a Boolean function yields False, after the
                                ' fetch error has been shown.
                                Return Nothing
                            Else
                                valAux = ObjPedido.status

                                ' The order is accepted only if its status equals one of the six
                                ' aStatus codes exactly, with case-sensitive matching.
                                ResultadoPesquisa = Array.FindAll(Of String)(aStatus, Function(s) s.Equals(valAux))

                                If ResultadoPesquisa.Count > 0 Then
                                    'Verificar se o pedido está com o testo do item zerado.
                                    For Each it As Item In ObjPedido.Items
                                        ' Items marked as given up or unavailable are skipped
                                        ' entirely and count toward no list.
                                        If Not it.desistencia And Not it.indisponivel Then
                                            ' A zero total is checked before the database lookup,
                                            ' so zero-price items are never looked up.
                                            If it.valorTotal = 0 Then
                                                Lista_Itens_Preco_Zerado.Add(it)
                                            Else
                                                ' The barcode is parsed as Int64 and zero-padded to
                                                ' 14 digits to match the stored code, e.g. "789123"
                                                ' becomes "00000000789123". A non-numeric barcode
                                                ' throws and ends in the outer Catch with False.
                                                cSql = "select * from produtos where codigo = '" & Format(Convert.ToInt64(it.codigoBarra), "00000000000000") & "'"
                                                dt = ObjSQLite.ExecutaQueryDT(mdlGeral.cSql, mdlGeral.nomeArquivoPLU)
                                                If dt.Rows.Count = 0 Then
                                                    Lista_Itens_Produto_Invalido.Add(it)
                                                Else
                                                    ' The running number starts at 1 and is passed as
                                                    ' text ("1", "2", ...) as the second argument of
                                                    ' Add. It counts only items found in the products
                                                    ' table.
                                                    NroItem += 1
                                                    ObjItensPedido.Add(it, NroItem.ToString)
                                                End If
                                                dt.Dispose()
                                            End If
                                        End If
                                    Next
                                    'Verificar se o Pedido possui itens com produto inválido
                                    If Lista_Itens_Produto_Invalido.Count > 0 Then
                                        'Existe itens com produto inválido NÃO importar
                                        clsPlugin.MsgBox("Pesquisar Pedido Site Mercado", "Atenção, existem itens no pedido que não foram encontrados na base de dados local do ZenbeZo." & vbCrLf & "O pedido não poderá ser importado!!!", "Entra = Confirmar", 0, False)
                                        ' Unknown products block the import even if other items
                                        ' were already added to ObjItensPedido. Those additions
                                        ' are not removed before returning False.
                                        Dim frm As FrmItensInvalidos = New FrmItensInvalidos
                                        frm.ObjItens = Lista_Itens_Produto_Invalido
                                        frm.ShowDialog()
                                        Return False
                                    ElseIf Lista_Itens_Preco_Zerado.Count > 0 Then
                                        clsPlugin.MsgBox("Pesquisar Pedido Site Mercado", "Atenção, existem itens no pedido com preço zerado." & vbCrLf & "Verifique o pedido ou inclua manualmente os itens!!!", "Entra = Confirmar", 0, False)
                                        Dim frm As FrmItensInvalidos = New FrmItensInvalidos
                                        frm.ObjItens = Lista_Itens_Preco_Zerado
                                        frm.ShowDialog()
                                        Return (NroItem > 0)
                                    Else
                                        Return True
                                    End If
                                Else
                                    ' Also reached for any status outside aStatus, not only for a
                                    ' missing RET.
                                    clsPlugin.MsgBox("Pesquisar Pedido Site Mercado", "Atenção, O Pedido (" & NumeroPedido & ") não está com status de Retirada (RET).", "Entra = Confirmar", 0, False)
                                    Return False
                                End If
                            End If
                        End If
                    Else
                        ' The error fields are read late-bound from the SM_OAuth_Error placed in
                        ' objLogin; the If guards the case where no object was produced.
                        clsPlugin.MsgBox("Pesquisar Pedido Site Mercado", "Atenção, não foi autenticar na plataforma Site Mercado." & vbCrLf & If(objLogin Is Nothing, "", objLogin.sm_error & vbCrLf & objLogin.error_description), "Entra = Confirmar", 0, False)
                        Return False
                    End If
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from prompts, lookups or late-bound members on unexpected reply types all
            ' end here and log the stack trace.
            CriarLog("Erro ao tentar processar pedido SM: " & ex.StackTrace, "clsSM", "Processar_Pedido_SM", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes and writes each byte as two lowercase hex digits, e.g. a byte of 10
    ''' becomes "0a". The result is always 32 characters for MD5.
    ''' </summary>
    Private Shared Function GetMd5Hash(ByVal md5Hash As MD5, ByVal input As String) As String
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        Dim sBuilder As StringBuilder = New StringBuilder()

        For i As Integer = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next

        Return sBuilder.ToString()
    End Function

    Private Shared Function CustomValidation(ByVal sender As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal [error] As Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Single HTTP helper. data must contain the keys Method, token and jsondata (a missing key
    ''' throws and ends in the generic Catch). Retorno receives the reply body on both success and
    ''' HTTP error. NumStatusCode is set only on the protocol-error path. The result is True only
    ''' for 200 or 204.
    ''' </summary>
    Private Function EnviaRequisicao(ByVal data As Dictionary(Of String, String), ByRef Retorno As String, ByVal urlCompleta As String, ByRef NumStatusCode As Long, Optional ByVal objPost As Object = Nothing) As Boolean
        Try
            'TRatamento para exibir o TLS usado no site
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim myContainer As CookieContainer = New CookieContainer
            ' A new CookieContainer per call means no cookies carry over between requests.
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(urlCompleta), HttpWebRequest)
            Dim jsonserializersettings As JsonSerializerSettings = New JsonSerializerSettings()

            CriarLog("UrlCompleta: " & urlCompleta, "", "", False, False, False)
            ' Method and body handling both come from the same "Method" entry, so an unsupported
            ' method is sent with no body.
            request.Method = data.Item("Method").ToString()
            'Foi obrigado colocar essea linha pois a web class coloca o content-legth=0 automaticamente,
            ' mas não deveria, pois o método PUT exige content-legth = 0 e ele não pode aceitar element Null
            If request.Method = "PUT" Then
                ' Content-Length is fixed to 0 for PUT because the server requires it and rejects
                ' a message body.
                request.ContentLength = 0
            End If
            request.ContentType = "application/json"
            request.Accept = "*/*"
            ' An empty token means no Authorization header, which is how the login and OAuth calls
            ' are sent unauthenticated.
            If data.Item("token") <> "" Then
                request.Headers.Add("Authorization", "Bearer " & data.Item("token"))
            End If
            request.CookieContainer = myContainer
            ' Timeout is in milliseconds, so 20 seconds; a timeout surfaces as a WebException with
            ' no response and returns False with an empty Retorno.
            request.Timeout = 20000

            ' Write the data (in json) to the request stream.
            Select Case data.Item("Method")
                Case "POST"
                    ' objPost is serialized with default settings, so its null properties are
                    ' written as JSON null.
                    Dim jsonParamsString As String = JsonConvert.SerializeObject(objPost, jsonserializersettings)

                    Dim postBytes As Byte() = Encoding.UTF8.GetBytes(jsonParamsString)

                    CriarLog("Json: " & postBytes.Length.ToString & " bytes", "", "", False, False, False)
                    ' Must be set before GetRequestStream, because headers cannot change once the
                    ' body starts being written.
                    request.ContentLength = postBytes.Length
                    Dim requestStream As System.IO.Stream = request.GetRequestStream
                    requestStream.Write(postBytes, 0, postBytes.Length)
                    requestStream.Close()

                Case "DELETE"

                Case "GET"

                Case "PUT"
                    'Percebeu-se que deve ter Content-Length 0 e não aceita message Body.

            End Select

            ' Non-success HTTP statuses such as 401 or 500 make GetResponse throw WebException, so
            ' this block mostly sees 2xx replies.
            Using objResponse As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)

                CriarLog("Enviou Json para: " & urlCompleta, "", "", False, False, False)
                Dim receiveStream As Stream = objResponse.GetResponseStream()
                Dim reader As StreamReader = New StreamReader(receiveStream)
                Dim sRetorno As Object = reader.ReadToEnd()
                receiveStream.Close()

                ' The body is kept even when the status check below fails, e.g. a 201 reply fills
                ' Retorno but returns False.
                Retorno = sRetorno.ToString
                Try
                    CriarLog("Retorno Requisição SM: " & objResponse.StatusCode & " - " & objResponse.StatusDescription, "", "", False, False, False)
                Catch
                    CriarLog("Não foi possível gravar o status de retorno.", "clsSM", "EnviaRequiscao", False, True, False)
                End Try

                ' Only 200 and 204 count as success; callers choose the success or error JSON type
                ' from this result.
                If objResponse.StatusCode = HttpStatusCode.OK Or
                 objResponse.StatusCode = HttpStatusCode.NoContent Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As System.Net.WebException
            Dim StatusCode As Integer

            CriarLog("Erro: " & ex.Message & " - ex.StackTrace: " & ex.StackTrace, "clsSM", "EnviaRequisicao", False, False, False)
            ' The error body is read so callers can deserialize error objects such as
            ' SM_OAuth_Error or SM_Pedido_Error. A ContentLength of -1 (unknown length) is still
            ' read; only an explicit 0 skips it.
            If ex.Response IsNot Nothing AndAlso ex.Response.ContentLength <> 0 Then
                Using stream = ex.Response.GetResponseStream()

                    Using reader = New IO.StreamReader(stream)
                        Retorno = reader.ReadToEnd()
                        ' The response is cast to HttpWebResponse to read the numeric HTTP status,
                        ' e.g. 404 for an unknown order.
                        StatusCode = DirectCast(ex.Response, System.Net.HttpWebResponse).StatusCode
                        If ex.Status = WebExceptionStatus.ProtocolError And StatusCode > 0 Then
                            NumStatusCode = StatusCode
                        End If
                        CriarLog("Erro: " & ex.Message & " - " & Retorno, "clsSM", "EnviaRequisicao", False, False, False)
                        Return False
                    End Using
                End Using
            Else
                ' Closes any empty response; with no body, Retorno is cleared so callers parse an
                ' empty string.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                CriarLog("Erro: " & ex.Message, "clsSM", "EnviaRequisicao", False, False, False)
                Retorno = ""
                Return False
            End If
        Catch ex As Exception
            ' Non-network failures, such as a malformed URL or a missing dictionary key, also
            ' clear Retorno and return False.
            CriarLog("Erro: " & ex.Message & vbCrLf & ex.StackTrace, "clsSM", "EnviaRequisicao", False, False, False)
            Retorno = ""
            Return False
        End Try
    End Function
End Class
End Namespace
