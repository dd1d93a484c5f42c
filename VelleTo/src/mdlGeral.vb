' Shared helpers for a point-of-sale fiscal component: file logging, INI and SQLite parameter
' lookups, HTTP calls, connectivity checks, SHA-1 and XML digest hashing, building the 44-digit
' NFe access key and building the NFC-e QR code URL. Most helpers that can fail report through
' CriarLog; CriarArquivoLog and GeraLog only reorder their arguments and forward to it. AppPath
' anchors every fixed file the module touches (pdvlinx.ini, CFe.db3, xmlcorrigido.xml, logs), and
' CaixaImpressora prefixes each log line, so both should be set before the first call that relies
' on them. The public NFCe_* fields feed GerarEndQRCode when its arguments are empty. IsConnected
' and its worker thread communicate only through the module fields pingConexao and iTipoRetTr.
Imports System.IO
Imports System.Data.SQLite
Public Module mdlGeral

    ''' <summary>
    ''' Database name handed to ClsDAL and Plugin.LerNomePDV for the parameter, device and company
    ''' tables queried below.
    ''' </summary>
    Public Const nomeArquivoPLU As String = "plu.db3"
    ''' <summary>
    ''' Numbered exactly as System.Net.WebExceptionStatus, so the integer SendRequest stores in
    ''' statusCode can be compared against these members.
    ''' </summary>
    Public Enum WebExceptionStatus
        Success = 0
        NameResolutionFailure = 1
        ConnectFailure = 2
        ReceiveFailure = 3
        SendFailure = 4
        PipelineFailure = 5
        RequestCanceled = 6
        ProtocolError = 7
        ConnectionClosed = 8
        TrustFailure = 9
        SecureChannelFailure = 10
        ServerProtocolViolation = 11
        KeepAliveFailure = 12
        Pending = 13
        Timeout = 14
        ProxyNameResolutionFailure = 15
        UnknownError = 16
        MessageLengthLimitExceeded = 17
        CacheEntryNotFound = 18
        RequestProhibitedByCachePolicy = 19
        RequestProhibitedByProxy = 20
        'ESSE ERRO PROVAVELMENTE VEM DO PEER
    End Enum

    ''' <summary>
    ''' The numbering jumps from 4 to 9, so Contingencia is stored as 9 and the values 5 to 8 never
    ''' occur.
    ''' </summary>
    Public Enum TipoArquivoXML
        Autorizacao = 1
        Cancelamento = 2
        Pendente = 3
        Inutilizacao = 4
        Contingencia = 9
    End Enum

    ''' <summary>
    ''' Declared with VBByRefStr so that VB strings marshal as in-place buffers; LeINI is the only
    ''' caller and reads the result from the StringBuilder.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Kernel32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True, EntryPoint:="GetPrivateProfileString")>
    Private Function GetPrivateProfileString(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpAppName As String,
                                    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
                                    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpDefault As String,
                                    ByVal lpReturnedString As System.Text.StringBuilder,
                                    ByVal nSize As Integer,
                                    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' No method in this module calls this import.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Kernel32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True, EntryPoint:="WritePrivateProfileString")>
    Private Function WritePrivateProfileString(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpAppName As String,
           <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
           <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpString As String,
           <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function
    ''' <summary>
    ''' Bit flags, so several can be set together: a configured LAN connection reports &amp;H40 Or
    ''' &amp;H2 = &amp;H42, and the members must be tested with And rather than equality.
    ''' </summary>
    <Flags()>
    Public Enum ConnectionStateFlags As Integer
        INTERNET_CONNECTION_CONFIGURED = &H40
        INTERNET_CONNECTION_LAN = &H2
        INTERNET_CONNECTION_MODEM = &H1
        INTERNET_CONNECTION_MODEM_BUSY = &H8
        INTERNET_CONNECTION_PROXY = &H4
        INTERNET_CONNECTION_OFFLINE = &H20
        INTERNET_RAS_INSTALLED = &H10
    End Enum

    ''' <summary>
    ''' Returns True when the system reports a connection and fills Description with a combination
    ''' of ConnectionStateFlags.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("wininet.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function InternetGetConnectedState(ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean
    End Function

#Region "Variáveis Padrões"
    ''' <summary>
    ''' None of the methods below read or write these fields; as module-level Publics they hold one
    ''' process-wide value each.
    ''' </summary>
    Public ClsTefDedicado As Object, trSitef As Threading.Thread
    Public executaThreadSitef, SitefComandoExecutado As Boolean
    Public executarThreadRecriar As Boolean
    Public RetornoSitef, ProximoComando, TipoCampo As Long
    Public TamanhoMinimo, TamanhoMaximo As Integer
    Public Buffer As String
    Public TamanhoMaximoBuffer As Long
    Public Continua As String

#End Region
    ''' <summary>
    ''' RetVersaoDLL does not return this constant; it reads the version attribute of the executing
    ''' assembly, so the two can differ.
    ''' </summary>
    Public Const sVersaoDLL As String = "7.0.0.0"
    ''' <summary>
    ''' Empty values of NFCe_CSC and NFCe_ID_Token make GerarEndQRCode fall back to AppPathCSC and
    ''' AppPathIdToken.
    ''' </summary>
    Public NFCe_CSC As String
    Public NFCe_ID_Token As String
    Public cAux As String
    Public NFCe_UF As String
    ''' <summary>
    ''' Backing field for AppPath; the property's getter fills it lazily.
    ''' </summary>
    Private _appPath As String
    Public AppPathTrans As String
    Public CaixaImpressora As String
    Public cSql As String
    Public StrFuncaoNFCe As String
    Public AppPathCSC As String
    Public AppPathIdToken As String
    Public AppPathINI As String
    'Variável com o caminho do Log
    Public PathLogXMLGlobal As String = ""

    ''' <summary>
    ''' Module-wide instance used by SendRequest to read the web service timeout parameter.
    ''' </summary>
    Public Plugin As New clsPlugin

    Public Property AppPath As String
        Get
            ' In VB, Nothing equals String.Empty, so an unset field and an explicitly set "" both
            ' fall back to the application base directory on the next read.
            If _appPath = String.Empty Then
                _appPath = AppDomain.CurrentDomain.BaseDirectory
            End If
            Return _appPath
        End Get
        Set(value As String)
            _appPath = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the POS device whose serial matches, joined to its authorizer and its branch
    ''' company, and packs the row into a clsItemDataPOS. It returns Nothing when no row matches or
    ''' when anything throws.
    ''' </summary>
    Public Function DadosPinPad(SerialPinPad As String) As clsItemDataPOS
        Try
            Dim cs As New ClsDAL()
            Dim tabelPinPad As DataTable = New DataTable
            Dim it As clsItemDataPOS = Nothing

            ' Single quotes in the serial are doubled before being placed in the literal, so a
            ' serial such as AB'1 is searched as 'AB''1'.
            cSql = "SELECT cad.id, cad.descricao,  cad.filial, cad.SERIAL,aut.tab_desc, aut.ID_ESTABELECIMENTO, aut.GUID, emp.cnpj, "
            cSql += "emp.emp_chvintegrador "
            cSql += "FROM cad_pos cad "
            cSql += "LEFT OUTER JOIN empresa emp ON emp.emp_codigo = cad.filial "
            ' The INNER JOIN drops devices without a matching authorizer, while the LEFT JOIN
            ' keeps devices whose branch has no company row, in which case cnpj and
            ' emp_chvintegrador come back as DBNull.
            cSql += "INNER JOIN autorizadoras aut ON cad.cod_autorizadora = aut.id_autorizadora "
            cSql += "WHERE cad.serial = '" & Replace(SerialPinPad, "'", "''") & "'"

            tabelPinPad = cs.ExecutaQueryDT(cSql, nomeArquivoPLU)

            ' Each row replaces the previous item, so when several devices share a serial the last
            ' row returned wins.
            For Each row As DataRow In tabelPinPad.Rows
                ' The display text pads the id to two digits: id 3 with description Caixa gives
                ' "03 - Caixa".
                it = New clsItemDataPOS(row("id"), Convert.ToInt32(row("id")).ToString("00") & " - " & row("descricao"), row("serial"), row("id_estabelecimento"),
                                                row("cnpj"), row("tab_desc"), row("emp_chvintegrador"), row("guid"))

            Next
            Return it
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function RetVersaoDLL() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Converts between number formats by swapping separators. Default mode turns "1.234,56" into
    ''' "1234.56"; with bInvert, "1,234.56" becomes "1234,56".
    ''' </summary>
    Public Function gVgPt(sEntrada As Object, Optional bInvert As Boolean = False) As String

        ' Empty text, the literal "0.00" and anything IsNumeric rejects all yield "0" instead of
        ' raising an error.
        If sEntrada.ToString = "" Or sEntrada.ToString = "0.00" Or Not IsNumeric(sEntrada) Then
            gVgPt = "0"
        Else
            If bInvert = False Then
                gVgPt = Replace(sEntrada, ".", "")
                gVgPt = Replace(gVgPt, ",", ".")
            Else
                gVgPt = Replace(sEntrada, ",", "")
                gVgPt = Replace(gVgPt, ".", ",")
            End If
        End If

    End Function
    ''' <summary>
    ''' Maps a payment code to a method word: 3 gives credit, 4 gives debit, and 1, 2 or any other
    ''' code gives money.
    ''' </summary>
    Public Function RetMPMeliuz(Codigo As Integer) As String
        Dim valor As String = ""

        Select Case Codigo
            Case 1
                valor = "money"
            Case 2
                valor = "money"
            Case 3
                valor = "credit"
            Case 4
                valor = "debit"
            Case Else
                valor = "money"

        End Select

        Return valor
    End Function
    ''' <summary>
    ''' Faz a limpeza da tag de Codificação que está na string de um XML.
    ''' </summary>
    ''' <param name="strXML"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveXMLDeclaration(ByVal strXML As String)
        ' Parses the text as a document and returns its InnerXml with the declaration node
        ' removed; if the text cannot be parsed, the result is "".
        Try
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(strXML)

            For Each node As Xml.XmlNode In xmlDoc
                If node.NodeType = Xml.XmlNodeType.XmlDeclaration Then
                    xmlDoc.RemoveChild(node)
                End If
            Next

            Return xmlDoc.InnerXml
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetVolumeInformation")>
    Private Function GetVolumeInformation(ByVal PathName As String, ByVal _
VolumeNameBuffer As System.Text.StringBuilder, ByVal _
VolumeNameSize As Integer, ByRef VolumeSerialNumber As Integer, _
ByRef MaximumComponentLength As Integer, ByRef FileSystemFlags As _
Integer, ByVal FileSystemNameBuffer As System.Text.StringBuilder, _
ByVal FileSystemNameSize As Integer) As Long
    End Function
    ''' <summary>
    ''' Returns the volume serial of the given drive letter as a decimal string. The result code of
    ''' the API call is ignored, so a failed call yields "0".
    ''' </summary>
    Friend Function GetVolumeSerial(ByVal strDriveLetter As String) As String
        Dim lngVolumeSerial As Integer = 0
        Dim lngMaxComponentLength As Integer = 0
        Dim sbVolSerialBuffer As New System.Text.StringBuilder _
            (256)
        Dim sbFileSysBuffer As New System.Text.StringBuilder(256)
        Dim intSysFlags As Integer
        Dim lngResult As Long
        Dim strOutput As String

        ' Turns a letter such as "C" into the root path "C:\" that GetVolumeInformation expects.
        strDriveLetter = strDriveLetter & ":" & "\"
        lngResult = GetVolumeInformation(strDriveLetter, _
                                                    sbVolSerialBuffer, _
                                                    sbVolSerialBuffer.Capacity, _
                                                    lngVolumeSerial, _
                                                    lngMaxComponentLength, _
                                                    intSysFlags, _
                                                    sbFileSysBuffer, _
                                                    sbFileSysBuffer.Capacity)
        ' The serial is held in a signed Integer, so a serial with its top bit set prints as
        ' negative; &HFFFFFFFF becomes "-1".
        strOutput = Convert.ToString(lngVolumeSerial)

        Return strOutput
    End Function


    Public Function GetSerialHDD() As String
        Try

            ' Uses the first character of AppPath as the drive letter; any exception from the
            ' lookup, such as a missing kernel32, gives "".
            Return GetVolumeSerial(AppPath.Substring(0, 1))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sends one request with a raw byte body and returns the response text. On a WebException it
    ''' logs the error, writes the status into statusCode and returns ""; any other exception is
    ''' logged and rethrown.
    ''' </summary>
    Public Function SendRequest(ByVal uri As Uri, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, Optional ByVal Str_Authorization As String = "", Optional ByRef statusCode As Integer = 0) As String
        Dim retorno As String = ""
        Try
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(uri)
            req.ContentType = contentType
            req.Method = method
            If Str_Authorization.Trim <> "" Then
                req.PreAuthenticate = True
                req.Headers.Add("Authorization", Str_Authorization)
            End If

            ' The timeout comes from the PDV_NFCE_TIMEOUT_WS parameter in seconds, plus a fixed
            ' 5-second margin: a stored 20 gives 25 s, set below as 25000 ms.
            Dim timeOutInt As Integer = Plugin.LerNomePDV("parametro", "pr_chave = 'PDV_NFCE_TIMEOUT_WS'", "pr_valor", "N", nomeArquivoPLU, "")
            timeOutInt = timeOutInt + 5
            req.Timeout = timeOutInt * 1000 'CAlculado em milisegundos

            Dim stream As System.IO.Stream
            ' Only POST and DELETE write a body; GET and any other method send none, and for them
            ' jsonDataBytes is never touched.
            Select Case UCase(method)
                Case "POST", "DELETE"
                    req.ContentLength = jsonDataBytes.Length
                    stream = req.GetRequestStream()
                    stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                    stream.Close()

                Case "GET"
            End Select

            ' GetResponse throws a WebException for HTTP error statuses, so the body read below is
            ' always that of a successful response.
            stream = req.GetResponse().GetResponseStream()
            req = Nothing
            Dim reader As New System.IO.StreamReader(stream)
            retorno = reader.ReadToEnd()
            reader.Close()
            stream.Close()
            Return retorno
        Catch ex As Net.WebException
            CriarLog("Erro WebException: " & ex.Message & " " & " // " & ex.StackTrace)
            CriarLog(ex.Message & " - Status: " & ex.Status & " no endereço: " & uri.ToString)
            ' Status holds the transport-level outcome, such as ProtocolError (7) for an HTTP
            ' error or Timeout (14), not the HTTP status code.
            statusCode = ex.Status
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " " & " // " & ex.StackTrace)
            Throw
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Sends a request with a fresh cookie container and automatic redirects, and returns the
    ''' response body. If the body is empty it returns the status text instead; failures return
    ''' "Erro: " followed by the exception message rather than throwing, so callers must check that
    ''' prefix.
    ''' </summary>
    Public Function WRequest(ByVal uri As Uri, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, Optional ByVal Str_Authorization As String = "", Optional ByRef retornoWS As String = "") As String
        Dim cResultado As String = ""
        Try


            Dim cookieJar As New Net.CookieContainer()

            ' Timeout in milliseconds from the WSLINEAR section of pdvlinx.ini, defaulting to
            ' 10000 when the key is absent.
            Dim timeOut_STS As Integer = LeINI("WSLINEAR", "TIMEOUTWSLINEAR", "10000")

            Dim hwrequest As Net.HttpWebRequest = Net.WebRequest.Create(uri)
            hwrequest.CookieContainer = cookieJar
            hwrequest.Accept = "*/*"
            hwrequest.AllowAutoRedirect = True
            hwrequest.UserAgent = "http_requester/0.1"

            If Str_Authorization.Trim <> "" Then
                hwrequest.PreAuthenticate = True
                hwrequest.Headers.Add("Authorization", Str_Authorization)
            End If

            ' Clamps the timeout to 6000–14000 ms: a configured 3000 becomes 6000, 20000 becomes
            ' 14000, and the default 10000 is kept.
            If timeOut_STS < 6000 Then
                timeOut_STS = 6000
            End If
            If timeOut_STS > 14000 Then
                timeOut_STS = 14000
            End If
            hwrequest.Timeout = timeOut_STS

            hwrequest.ContentType = contentType
            hwrequest.Method = method

            ' Method names are compared case-sensitively here, so only the uppercase POST and
            ' DELETE write jsonDataBytes as the body.
            If hwrequest.Method = "POST" Or hwrequest.Method = "DELETE" Then
                Dim encoding As New System.Text.ASCIIEncoding() 'Utf8 is preferred 
                hwrequest.ContentLength = jsonDataBytes.Length
                Dim stream As IO.Stream = hwrequest.GetRequestStream()
                stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                stream.Close()
            End If

            Dim hwresponse As Net.HttpWebResponse = hwrequest.GetResponse()

            Dim responseStream As IO.StreamReader = New IO.StreamReader(hwresponse.GetResponseStream())
            cResultado = responseStream.ReadToEnd()
            ' Concatenating the StatusCode enum gives its number, so retornoWS reads like "200 -
            ' OK".
            retornoWS = hwresponse.StatusCode & " - " & hwresponse.StatusDescription
            hwresponse.Close()
            If cResultado = "" Then cResultado = retornoWS
            Return cResultado
        Catch ex As Exception
            CriarLog("Erro WRequest: " & ex.Message, "mdlGeral", "WRequest")
            ' Every failure, including a non-numeric INI timeout, HTTP error statuses and
            ' timeouts, ends up here.
            cResultado = "Erro: " & ex.Message
            Return cResultado
        End Try
    End Function
    ''' <summary>
    ''' Sends a request described by the data dictionary and returns True with the body in Retorno
    ''' on success. On every failure it logs, clears Retorno and returns False.
    ''' </summary>
    Public Function Enviar_Requisicao(ByVal data As Dictionary(Of String, String), ByRef Retorno As String, ByVal urlCompleta As String, Optional ByVal objPost As Object = Nothing) As Boolean

        Try
            Dim cookieJar As New Net.CookieContainer()
            Dim hwrequest As Net.HttpWebRequest = Net.WebRequest.Create(urlCompleta)
            ' data must contain the keys Method, ContentType and token; a missing key throws
            ' KeyNotFoundException, which the last Catch turns into False.
            hwrequest.Method = data.Item("Method").ToString
            hwrequest.ContentType = data.Item("ContentType").ToString
            ' An empty token sends no Authorization header; otherwise the value is sent exactly as
            ' given, including any scheme prefix.
            If data.Item("token") <> "" Then hwrequest.Headers.Add("Authorization", data.Item("token"))
            hwrequest.CookieContainer = cookieJar
            hwrequest.Timeout = 8000

            Select Case data.Item("Method")
                Case "POST", "PUT"

                    ' POST and PUT serialize objPost with Newtonsoft.Json and send it as UTF-8;
                    ' the JSON is logged in full before sending.
                    Dim apiPost As String = Newtonsoft.Json.JsonConvert.SerializeObject(objPost)
                    Dim post As Byte() = System.Text.Encoding.UTF8.GetBytes(apiPost)

                    CriarLog("Json: " & apiPost)

                    hwrequest.ContentLength = post.Length
                    Dim PostStream As Stream = hwrequest.GetRequestStream()

                    PostStream.Write(post, 0, post.Length)
                    PostStream.Close()

                Case "DELETE", "GET"

            End Select

            ' The Using closes the response even when the Return inside it is reached.
            Using hwresponse As Net.HttpWebResponse = hwrequest.GetResponse()
                Dim ResponseStream As Stream = hwresponse.GetResponseStream()

                Dim Body As String = New StreamReader(ResponseStream).ReadToEnd()
                ResponseStream.Close()
                Retorno = Body
                Try
                    CriarLog("Retorno Requisição Logs: " & hwresponse.StatusCode & " - " & hwresponse.StatusDescription)
                Catch ex As Exception
                    CriarLog("Não foi possível gravar o status de retorno.", "mdlGeral", "Enviar_Requisicao", False, True)
                End Try

                Return True
            End Using
        Catch ex As System.Net.WebException

            ' A ContentLength of -1 (unknown) still counts as a body here, so the server's error
            ' text is read and logged along with the message.
            If ex.Response IsNot Nothing AndAlso Not ex.Response.ContentLength = 0 Then
                Using ResponseStream As Stream = ex.Response.GetResponseStream()
                    Using ResponseReader As StreamReader = New StreamReader(ResponseStream)
                        CriarLog("Erro: " & ex.Message & " - " & ResponseReader.ReadToEnd())
                        Retorno = ""
                        Return False
                    End Using
                End Using
            End If

            CriarLog("Erro: " & ex.Message)
            Retorno = ""
            Return False
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & vbCrLf & ex.StackTrace)
            Retorno = ""
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns pr_valor of the parameter c_chave, or "" when it is missing ("0" when Zero is True).
    ''' Any exception gives "", even with Zero set.
    ''' </summary>
    Public Function LerParametro(c_chave As String, Optional Zero As Boolean = False, Optional nEmpresa As Integer = 9999) As String
        Dim cSql As String = ""
        Dim Resultado As String = ""

        Try

            Dim CS As New ClsDAL
            Dim rs As Object
            Dim cn As Object

            cn = CS.Iniciar_Conexao(nomeArquivoPLU, 0)

            'formatação do Sql
            cSql = "select pr_valor, pr_chave, empresa from parametro where pr_chave = '" & Replace(c_chave, "'", "''") & "'"
            ' 9999 means no company filter; any other number restricts the lookup to that company.
            If nEmpresa <> 9999 Then
                cSql &= " and empresa = " & nEmpresa
            End If
            ' With no company filter and the key present for several companies, only one row is
            ' read, and the query sets no order to choose it.
            cSql &= " limit 1"

            rs = CS.RetDataReader(cSql, cn)

            If rs IsNot Nothing Then
                If rs.read() Then
                    Resultado = rs("pr_valor").ToString
                Else
                    Resultado = ""
                    If Zero = True Then
                        Resultado = "0"
                    End If
                End If
            Else
                Resultado = ""
                If Zero = True Then
                    Resultado = "0"
                End If
            End If

            Return Resultado
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Set by the worker thread started in IsConnected and polled by it; True only after a ping has
    ''' answered.
    ''' </summary>
    Private pingConexao As Boolean
    ''' <summary>
    ''' Outcome code of the last check: 0 while running, 1 answered, 2 no answer, 9 exception (also
    ''' set by VerificarConexaoInternet), 999 set by IsConnected when its wait runs out.
    ''' </summary>
    Private iTipoRetTr As Integer
    Public iRetTrImp As Integer


    '***************************************************
    '*                                                 *
    '* Funcao IsConnected via IP valida somentamente   *
    '* para redes em IP fixo                           *
    '*                                                 *
    '***************************************************

    Public Function IsConnected(Optional sEnderPing As String = "") As Boolean
        ' Resetting the code first keeps a 2 or 9 left by an earlier call from ending this wait at
        ' once.
        iTipoRetTr = 0
        Try

            Dim tr As Threading.Thread

            pingConexao = False
            ' The ping runs on a background thread so that this method can cap the wait with its
            ' own one-second polling loop.
            tr = New Threading.Thread(Sub(s) THDIsConnected(s))
            tr.IsBackground = True
            tr.Start(sEnderPing)

            Dim i As Integer
            ' Polls once per second. A ping that answers after 2.3 s ends the loop on the fourth
            ' check, returning True; with no answer and no failure code, the sixth increment
            ' reaches the limit after about six seconds and sets 999.
            While Not pingConexao

                If i = 6 Then
                    CriarArquivoLog("TimeOut da thread IsConnected esgotado. A thread vai ser abortada!")
                    iTipoRetTr = 999
                    Exit While
                End If

                ' Code 9 means the worker threw, for example on an unresolvable address, so there
                ' is nothing more to wait for.
                If iTipoRetTr = 9 Then
                    CriarArquivoLog("Não foi possível verificar conexão!")
                    Exit While
                End If

                ' Code 2 means the ping finished without an answer; pingConexao stays False and
                ' that is returned.
                If iTipoRetTr = 2 Then
                    Exit While
                End If

                i = i + 1
                Threading.Thread.Sleep(1000)
            End While

            ' Stops the worker when the wait ended before it finished, so a late answer cannot
            ' change pingConexao after this method has returned.
            If tr.IsAlive Then
                tr.Abort()
            End If
            Return pingConexao
        Catch ex As Exception
            CriarLog("Falha: " & ex.Message & " / " & ex.StackTrace, "mdlGeral", "IsConnected")
            Throw
        End Try
    End Function

    '***************************************************
    '*                                                 *
    '* Funcao THDIsConnected via IP valida somentamente*
    '* para redes em IP fixo                           *
    '*                                                 *
    '***************************************************

    Public Sub THDIsConnected(Optional sEnderPing As String = "")

        Try
            ' The address is chosen in order: the argument, then the PDV_NFCE_IP_PING parameter,
            ' then a fixed fallback address.
            pingConexao = False
            If Trim(sEnderPing) = "" Then
                sEnderPing = LerParametro("PDV_NFCE_IP_PING")
            End If
            If Trim(sEnderPing) = "" Then
                sEnderPing = "8.8.8.8"
            End If

            ' My.Computer.Network.Ping returns False on no reply and throws on errors such as a
            ' bad host name; the two cases get codes 2 and 9.
            If My.Computer.Network.Ping(sEnderPing) Then
                pingConexao = True
                iTipoRetTr = 1
            Else
                pingConexao = False
                CriarLog(String.Format("Teste de conexão do endereço {0} obteve falha como resposta.", sEnderPing), "mdlGeral", "THDIsConnected")
                iTipoRetTr = 2
            End If
        Catch ex As Exception
            CriarLog(String.Format("Teste de conexão do endereço {0} obteve falha como resposta.", sEnderPing), "mdlGeral", "THDIsConnected")
            pingConexao = False
            iTipoRetTr = 9
        End Try
    End Sub
    ''' <summary>
    ''' Treats the host as reachable when a read stream to it can be opened; the stream is disposed
    ''' at once without reading any data.
    ''' </summary>
    Public Function VerificarConexaoInternet(ByVal Host As String) As Boolean
        Try
            Using cliente As System.Net.WebClient = New System.Net.WebClient()
                Using stream As Stream = cliente.OpenRead(Host)
                    Return True
                End Using
            End Using
        Catch Exp As Exception
            CriarLog("Teste de conexão do endereço '" & Host & "' obteve falha como resposta.", "mdlGeral", "VerificarConexaoInternet")
            ' Writes the same shared failure code 9 that IsConnected watches.
            iTipoRetTr = 9
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Executa uma instrução SQL no banco de dados.
    ''' </summary>
    ''' <param name="cSql">Texto do instrução SQL</param>
    ''' <remarks></remarks>
    Public Sub ExecutaSQL(ByVal cSql As String)
        Dim RcConn As Object
        ' The connection is created by ProgID and called late-bound, so the object must be
        ' registered on the machine; CFe.db3 in AppPath is opened with the SenhaBancoPDV setting
        ' and the statement runs as given.
        RcConn = CreateObject("vbRichClient5.cConnection")
        RcConn.OpenDB(AppPath & "\CFe.db3", My.Settings.SenhaBancoPDV, True)
        RcConn.execute(cSql)
    End Sub


    ''' <summary>
    ''' Funçao que verifica uma conexão com a internet 
    ''' </summary>
    ''' <param name="url">Parametro com o endereco que será testado o acesso</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExisteConexaoInternet(ByVal url As String) As Boolean
        ' The Uri is built outside the Try, so a malformed url throws to the caller instead of
        ' returning False.
        Dim conexao As Net.WebRequest = Net.WebRequest.Create(New Uri(url))
        Try
            ' GetResponse throws for HTTP error statuses as well as network failures, so only a
            ' successful response counts as a connection.
            conexao.GetResponse.Close()
            conexao = Nothing
            Return True
        Catch
            conexao = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes each character's code as two lowercase hex digits: "AB" gives "4142". GerarEndQRCode
    ''' uses it for the emission date and the digest.
    ''' </summary>
    Public Function StringToHex(StrToHex As String) As String

        Dim l As Long
        Dim TMP$
        Dim r As String = ""

        TMP$ = ""

        For l = 1 To Len(StrToHex)
            TMP$ = Hex(Asc(Mid$(StrToHex, l, 1)))
            If Len(TMP$) = 1 Then
                TMP$ = "0" & TMP$
            End If
            r = r & TMP$
        Next l
        StringToHex = LCase(r)

    End Function
    ''' <summary>
    ''' strApp, bDebug and bXML are accepted but not used; the rest is passed on to CriarArquivoLog.
    ''' </summary>
    Public Sub GeraLog(ByVal strApp As String, ByVal strtexto As String, ByVal Modulo As String, ByVal Rotina As String,
                           Optional ByVal bDebug As Boolean = False, Optional ByVal bXML As Boolean = False,
                           Optional ByVal Principal As Boolean = False, Optional TrataErro As Boolean = False)
        CriarArquivoLog(strtexto, Rotina, Modulo, Principal, TrataErro)
    End Sub
    Public Function CalculateSHA1(ByVal text As String, ByVal enc As System.Text.Encoding) As String
        Try
            Dim bytesTexto As Byte() = enc.GetBytes(text)
            Dim cryptoTransformSHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
            ' Uppercase hex without separators, 40 characters for SHA-1; any failure is rethrown
            ' as a plain Exception carrying only the message.
            CalculateSHA1 = BitConverter.ToString(cryptoTransformSHA1.ComputeHash(bytesTexto)).Replace("-", "")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function CalculateSHA1(ByVal text As String) As String
        Try
            ' Encoding.Default is the system ANSI code page, so for accented text this overload
            ' can give a different hash than the one that takes an encoding.
            Dim bytesTexto As Byte() = System.Text.Encoding.Default.GetBytes(text)
            Dim cryptoTransformSHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
            CalculateSHA1 = BitConverter.ToString(cryptoTransformSHA1.ComputeHash(bytesTexto)).Replace("-", "")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With bNFCe, the XML is reloaded with whitespace preserved and the inner content of the first
    ''' child of the first NFe element is wrapped in a bare infNFe tag before hashing. Without it,
    ''' the text is hashed as given.
    ''' </summary>
    Public Function CalculaDigestValueXML_MDL(ByVal strXML As String, Optional bNFCe As Boolean = False) As String
        If bNFCe = True Then
            Dim xmlDoc As New Xml.XmlDocument
            With xmlDoc
                .PreserveWhitespace = True
                .LoadXml(strXML)
                ' Each call overwrites xmlcorrigido.xml in AppPath, so concurrent calls share and
                ' overwrite that one file.
                .Save(AppPath & "\xmlcorrigido.xml")
            End With
            xmlDoc = Nothing
            xmlDoc = New Xml.XmlDocument
            xmlDoc.Load(AppPath & "\xmlcorrigido.xml")
            ' The wrapper tag is written without attributes, so the hashed element carries none of
            ' the original infNFe attributes.
            strXML = "<infNFe>" & xmlDoc.GetElementsByTagName("NFe").Item(0).FirstChild.InnerXml & "</infNFe>"
        End If
        Return GerarDigestValueXML(strXML)
    End Function

    ''' <summary>
    ''' Returns the Base64 SHA-1 digest of the canonical form of the XML. Any failure is swallowed
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function GerarDigestValueXML(ByVal strXML As String)
        Try

            Dim docXml As Xml.XmlDocument = New Xml.XmlDocument()
            docXml.LoadXml(strXML)

            ' Inclusive C14N without comments, which normalizes attribute order and quoting so
            ' that equivalent documents hash the same.
            Dim objC14n As System.Security.Cryptography.Xml.XmlDsigC14NTransform = New System.Security.Cryptography.Xml.XmlDsigC14NTransform()
            objC14n.LoadInput(docXml)

            Dim fluxo As Stream = CType(objC14n.GetOutput(GetType(Stream)), Stream)

            Dim sha1Managed = System.Security.Cryptography.SHA1.Create()

            Return Convert.ToBase64String(sha1Managed.ComputeHash(fluxo))

        Catch ee As Exception
        End Try
    End Function
    ''' <summary>
    ''' Hashes the ASCII bytes of the text and returns lowercase hex; ASCIIEncoding turns each
    ''' non-ASCII character into '?' before hashing.
    ''' </summary>
    Public Function getSHA1Hash2(ByVal strToHash As String) As String
        Dim sha1Obj As New Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = sha1Obj.ComputeHash(bytesToHash)

        Dim strResult As String = ""

        For Each b As Byte In bytesToHash
            strResult += b.ToString("x2")
        Next

        Return strResult
    End Function
    ''' <summary>
    ''' Same lowercase hex form as getSHA1Hash2 but over UTF-8 bytes, so both agree only on pure
    ''' ASCII input. GerarEndQRCode uses this one.
    ''' </summary>
    Public Function getSHA1Hash(ByVal input As String) As String
        Dim hash As Byte() = New Security.Cryptography.SHA1Managed().ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))
        Return String.Concat(hash.[Select](Function(b) b.ToString("x2")))
    End Function

    ''' <summary>
    ''' Função para codificação e decodificação de Base64
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Base64Encode(ByVal plainText As String) As String
        Dim plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(plainTextBytes)
    End Function
    ''' <summary>
    ''' Throws FormatException for text that is not valid Base64; the bytes are read back as UTF-8,
    ''' matching Base64Encode.
    ''' </summary>
    Public Function Base64Decode(ByVal base64EncodedData As String) As String
        Dim base64EncodedBytes = System.Convert.FromBase64String(base64EncodedData)
        Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
    End Function
    Public Function Base64EncodeByteArray(ByVal array() As Byte)
    End Function
    ''' <summary>
    ''' Only reorders the arguments into CriarLog's order (module before routine).
    ''' </summary>
    Public Sub CriarArquivoLog(ByVal strTexto As String, Optional ByVal strRotina As String = "",
                               Optional ByVal strModulo As String = "",
                               Optional ByVal Principal As Boolean = False,
                               Optional TrataErro As Boolean = False,
                               Optional ByVal Rejeicao As Boolean = False)
        CriarLog(strTexto, strModulo, strRotina, Principal, TrataErro, Rejeicao)
    End Sub
    ''' <summary>
    ''' Formats one log entry and appends it to the log file. Any exception inside, including a
    ''' non-numeric CaixaImpressora, is swallowed, so a failed log write never reaches the caller.
    ''' </summary>
    Public Sub CriarLog(ByVal texto As String, Optional Modulo As String = "", Optional Rotina As String = "", Optional Principal As Boolean = False, Optional TrataErro As Boolean = False, Optional Rejeicao As Boolean = False)
        Dim msgErro As String = ""
        Dim sCaixa As String = ""

        Try
            ' An empty text or TrataErro skips this formatting, so the error entry below carries
            ' no till prefix.
            If texto <> "" And TrataErro = False Then

                If CaixaImpressora <> "" Then
                    ' The till number is padded to three digits: "7" gives "007".
                    sCaixa = Convert.ToInt32(CaixaImpressora).ToString("000")
                Else
                    sCaixa = "000"
                End If


                ' Principal entries are uppercased and set on their own indented line after a
                ' blank line; ordinary entries are one line with a timestamp, wrapped in angle
                ' brackets.
                If Principal = True Then
                    If Modulo <> "" And Rotina <> "" Then
                        texto = sCaixa & ": " & vbCrLf & vbCrLf & Space(24) & vbTab & ">>> " & Modulo & " " & Rotina & " - " & UCase(texto) & vbCrLf
                    ElseIf Modulo <> "" And Rotina = "" Then
                        texto = sCaixa & ": " & vbCrLf & vbCrLf & Space(24) & vbTab & ">>> " & Modulo & " - " & UCase(texto) & vbCrLf
                    ElseIf Modulo = "" And Rotina <> "" Then
                        texto = sCaixa & ": " & vbCrLf & vbCrLf & Space(24) & vbTab & ">>> " & Rotina & " - " & UCase(texto) & vbCrLf
                    Else
                        texto = vbCrLf & vbCrLf & Space(24) & vbTab & ">>> " & UCase(texto) & vbCrLf
                    End If
                Else
                    If Modulo <> "" And Rotina <> "" Then
                        texto = sCaixa & ": " & Date.Now & Space(3) & vbTab & Space(3) & "< " & Modulo & " " & Rotina & " - " & texto & " >"
                    ElseIf Modulo <> "" And Rotina = "" Then
                        texto = sCaixa & ": " & Date.Now & Space(3) & vbTab & Space(3) & "< " & Modulo & " - " & texto & " >"
                    ElseIf Modulo = "" And Rotina <> "" Then
                        texto = sCaixa & ": " & Date.Now & Space(3) & vbTab & Space(3) & "< " & Rotina & " - " & texto & " >"
                    Else
                        texto = sCaixa & ": " & Date.Now & Space(3) & vbTab & Space(3) & "< " & texto & " >"
                    End If
                End If
            End If

            ' The final entry is the timestamp, tab-spaced, then the message followed by a dashed
            ' closing line.
            If Rejeicao = True Then
                msgErro = texto
                texto = vbCrLf & Space(24) & vbTab & "-----------------------" & "***  REJEICAO ***" & "---------------------------" & vbCrLf & texto
                texto = Date.Now & Space(3) & vbTab & Space(3) & msgErro
                texto &= vbCrLf & Space(24) & vbTab & "--------------------------------------------------------------------" & vbCrLf
            End If

            If TrataErro = True Then
                msgErro = texto
                texto = vbCrLf & Space(24) & vbTab & "-----------------------" & "***  ERRO ***" & "---------------------------" & vbCrLf
                texto = Date.Now & Space(3) & vbTab & Space(3) & msgErro
                texto &= vbCrLf & Space(24) & vbTab & "--------------------------------------------------------------------" & vbCrLf
            End If

            Dim Caminho, Arquivo As String
            ' Under the PDV everything goes to one VelleTo.log in AppPath; otherwise one file
            ' per day, under Logs\yyyy\MM\dd unless PathLogXMLGlobal is set.
            If File.Exists(AppPath & "\pdv.exe") Then 'Está executando pelo PDV
                Caminho = AppPath
                Arquivo = "VelleTo.log"
            Else
                Arquivo = "VelleTo" & Format(Date.Now, "dd-MM-yyyy") & ".log"
                If PathLogXMLGlobal.Trim = "" Then
                    ' Relies on AppPath ending in a separator, as BaseDirectory does; a value
                    ' without one would glue Logs onto the folder name.
                    Caminho = AppPath & "Logs\" & Format(Date.Now.Year, "0000") & "\" & Format(Date.Now.Month, "00") & "\" & Format(Date.Now.Day, "00")
                Else
                    Caminho = PathLogXMLGlobal
                End If
            End If

            ' The folder and the file are created on demand, so the first entry of a day also
            ' creates that day's folder.
            If Not Directory.Exists(Caminho) Then Directory.CreateDirectory(Caminho)

            If Not File.Exists(Caminho & "\" & Arquivo) Then
                File.CreateText(Caminho & "\" & Arquivo).Close()
            End If

            ' Opened for append, then closed after each line, so each entry is flushed but every
            ' call pays for opening the file.
            Dim sw As New StreamWriter(Caminho & "\" & Arquivo, True)

            sw.WriteLine(texto)
            sw.Close()


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates every missing folder along a full path, one level at a time.
    ''' </summary>
    Public Sub ValidaPath(ByVal caminho As String)
        ' verifica os niveis se ja existem
        Dim i, f As Integer

        ' posição inicial
        i = 3

        'numero maximo de subpastas
        f = 0

        Dim dir_dentro As String

        ' The search starts after position 3 so that a drive root such as "C:\" is skipped. For
        ' "C:\a\b\c" it creates C:\a, then C:\a\b, then the whole path, stopping after at most 21
        ' separators.
        Do
            'procura o caracter / a partir da posição i
            i = InStr(i + 1, caminho, "\")
            ' se não encontra sai do laco
            If i = 0 Then

                ' cria o ultimo diretorio
                If Len(Dir(caminho, vbDirectory)) = 0 Then MkDir((caminho))
                Exit Do

            End If

            ' verifica se existe (Directory.Exists: under Mono, Dir misses a folder at the root, as \work)
            If Not IO.Directory.Exists(Mid(caminho, 1, i - 1)) Then
                ' cria o mesmo pq n existe
                MkDir(Mid(caminho, 1, i - 1))
            End If

            ' incrementa o nr de paths
            f = f + 1

        Loop While f <= 20
    End Sub
    ''' <summary>
    ''' Parses the text and writes it to strPath, returning 1 on success and 0 on any failure,
    ''' including malformed XML or a missing folder.
    ''' </summary>
    Public Function SalvarXML(ByVal strXml As String, ByVal strPath As String) As Integer
        Try
            ' Se quiser criar uma pasta dinamicamente, utilize o METODO ValidaPath

            Dim xmlDoc As New Xml.XmlDocument()
            ' Keeps whitespace exactly as given, so a signed document is saved with the same
            ' content its digest was computed over.
            xmlDoc.PreserveWhitespace = True
            xmlDoc.LoadXml(strXml)
            CriarArquivoLog("SalvarXML => " & strPath)
            xmlDoc.Save(strPath)

            Return 1
        Catch ex As Exception
            CriarArquivoLog("Erro ao tentar salvar o arquivo na pasta " & strPath)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns Retorno for DBNull, Nothing or an empty value, and also when the check itself
    ''' throws; anything else comes back unchanged.
    ''' </summary>
    Public Function fgVerificaNulo(Valor As Object, Optional Retorno As Object = "") As Object
        Try
            If IsDBNull(Valor) Or Len(Valor) = 0 Then
                Return Retorno
            Else
                Return Valor
            End If
        Catch ex As Exception
            Return Retorno
        End Try
    End Function
    ''' <summary>
    ''' Builds the 44-digit access key: UF (2), year and month (4), CNPJ (14), model (2), series
    ''' (3), number (9), emission type (1), code (8) and check digit (1). cNF and cDV are returned
    ''' normalized through the ByRef parameters.
    ''' </summary>
    Public Function GerarChaveNFe(ByVal cUF As Integer, ByVal CNPJ As String, ByVal Modelo As Integer, _
                                  ByVal Serie As Integer, ByVal nNF As Long, ByVal tpEmis As Integer, _
                                  ByRef cNF As String, ByRef cDV As Long, Optional ByVal sData As String = "") As String
        Dim Resposta As String

        Resposta = Format(cUF, "00")

        If Trim(sData) = "" Then
            ' Without sData the current year and month are used; sData is parsed with CDate, so it
            ' must be readable in the current culture.
            Resposta &= Format(Date.Now, "yyMM")
        Else
            Resposta &= Format(CDate(sData), "yy") & Format(CDate(sData), "MM")
        End If

        ' Pads the CNPJ with zeros on the left to 14 characters; a longer value keeps only its
        ' rightmost 14.
        Resposta &= fFormata(CNPJ, "0", "E", 14, True)
        Resposta &= Format(Modelo, "00")
        Resposta &= Format(Serie, "000")
        Resposta &= Format(nNF, "000000000")
        ' tpEmis is appended as plain digits, so it must be a single digit for the key to stay 44
        ' characters.
        Resposta &= tpEmis
        ' The code is forced to 8 digits: "123" becomes "00000123", and text Val cannot read
        ' becomes "00000000".
        cNF = Format(Val(cNF), "00000000")
        Resposta &= cNF
        cDV = Calcula_DV(Resposta)
        Resposta &= cDV

        GerarChaveNFe = Resposta

    End Function

    ''' <summary>
    ''' Modulo 11 check digit with weights 2 to 9 repeating from the rightmost digit. A non-digit
    ''' character jumps to the error label, and the function returns 0.
    ''' </summary>
    Public Function Calcula_DV(cChave As String) As Integer
        On Error GoTo Calcula_DV_err

        Dim tSoma, P As Integer


        tSoma = 0
        P = 2

        ' Reversing lets the loop apply weight 2 to the last digit. For "123", reversed "321": 3×2
        ' + 2×3 + 1×4 = 16.
        cChave = StrReverse(cChave)

        For x As Integer = 1 To Len(cChave)
            tSoma = tSoma + CDbl(Mid$(cChave, x, 1)) * CDbl(P)
            P = P + 1
            If P > 9 Then
                P = 2
            End If
        Next

        ' Computes the remainder by hand: 16 \ 11 = 1, so 16 − 11 = 5 and the digit is 11 − 5 = 6.
        P = tSoma \ 11
        tSoma = tSoma - P * 11
        Calcula_DV = 11 - tSoma
        ' Remainders 0 and 1 would give 11 or 10, so both map to 0.
        If Calcula_DV >= 10 Then Calcula_DV = 0

Calcula_DV_err:
    End Function
    ''' <summary>
    ''' Pads or cuts text to a fixed width with a fill character: "E" pads on the left, "D" on the
    ''' right, "C" centers. Control characters become spaces first, and any failure returns "".
    ''' </summary>
    Public Function fFormata(ByVal texto As String, ByVal Caracter As String, ByVal Posicao As String, ByVal tamanho As Integer, Optional ByVal Maiusculo As Boolean = True, Optional RemoveCaracter As Boolean = False) As String

        Dim cAux, Saida, cRep As String
        Dim i, nEsque As Integer

        Try
            ' Character codes 0 to 31 become spaces, and the Trim below then strips any that sit
            ' at either end.
            For i = 0 To 31
                cRep = Chr(i)
                texto = Replace(texto, cRep, " ")
            Next

            If RemoveCaracter = True Then
                texto = Replace(texto, ",", "")
                texto = Replace(texto, ".", "")
            End If

            If Maiusculo = True Then texto = UCase(texto)

            'remove os espacos a esquerda
            Saida = "" & Trim(texto)

            'coloca em maiusculas parametro p/ verificacao
            Posicao = UCase(Posicao)

            ' Right padding: "AB" with fill "*" and width 4 gives "AB**"; longer text is cut to
            ' its first tamanho characters.
            If Posicao = "D" Then
                If Len(texto) < tamanho Then
                    cAux = New String(ChrW(AscW(Caracter)), (tamanho - Len(texto)))
                Else
                    cAux = New String(ChrW(AscW(Caracter)), (tamanho))
                End If
                If tamanho > Len(Saida) Then
                    Saida = Trim(texto) + cAux
                End If
                Saida = Left(Saida, tamanho)
            End If

            ' Left padding: "12" with fill "0" and width 5 gives "00012"; "1234567" with width 5
            ' keeps its rightmost five, "34567".
            If Posicao = "E" Then
                If Len(texto) < tamanho Then
                    cAux = New String(ChrW(AscW(Caracter)), (tamanho - Len(texto)))
                Else
                    cAux = New String(ChrW(AscW(Caracter)), (tamanho))
                End If
                If tamanho > Len(Saida) Then
                    Saida = cAux + texto
                End If
                Saida = Right(Saida, tamanho)
            End If

            ' Centered: "AB" with width 6 gives "**AB**". Text at or over the width is left uncut.
            If Posicao = "C" Then
                ' Integer assignment rounds half to even: width 5 and "AB" give 1.5, stored as 2,
                ' so the result is "**AB*".
                nEsque = (tamanho - Len(texto)) / 2
                If tamanho > Len(Saida) Then
                    Saida = New String(ChrW(AscW(Caracter)), nEsque)
                    Saida = Saida + texto
                    Saida += New String(ChrW(AscW(Caracter)), (tamanho - Len((Saida))))
                End If
            End If

            fFormata = Saida
            Return Saida


        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' The value is read into a 500-character buffer, so longer values come back cut. Without
    ''' strFile, pdvlinx.ini in AppPath is used.
    ''' </summary>
    ''' <summary>
    ''' Password part of a SQLite connection string for the till's files: empty when the
    ''' SenhaBancoPDV setting is empty (plain files), since any Password key asks the driver for
    ''' encryption.
    ''' </summary>
    ''' <summary>
    ''' A till file's path for the SQLite driver, which takes the name as it is: on Linux the
    ''' backslashes the paths are built with become slashes.
    ''' </summary>
    Public Function CaminhoSQLite(caminho As String) As String
        ' On Windows the path passes through unchanged; elsewhere "\opt\pdv\plu.db3" becomes
        ' "/opt/pdv/plu.db3".
        If Path.DirectorySeparatorChar = "/"c Then Return caminho.Replace("\", "/")
        Return caminho
    End Function

    Public Function SenhaSQLite() As String
        ' With a password "x" the result is "Password=x;", ready to be concatenated into the rest
        ' of the connection string.
        If My.Settings.SenhaBancoPDV = "" Then Return ""
        Return "Password=" & My.Settings.SenhaBancoPDV & ";"
    End Function

    Public Function LeINI(ByVal section_name As String, ByVal key_name As String,
            ByVal default_value As String, Optional strFile As String = "") As String

        Dim returned_string As New System.Text.StringBuilder(500)
        Try
            ' The API's length result is ignored; the value is whatever landed in the buffer, and
            ' a missing key yields default_value there.
            GetPrivateProfileString(section_name, key_name, default_value,
                returned_string, 500, If(strFile.Trim = "", AppPath & "\pdvlinx.ini", strFile))
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Without kernel32 (Mono on Linux) the file is read here.
            Return LerINIArquivo(section_name, key_name, default_value, If(strFile.Trim = "", AppPath & "\pdvlinx.ini", strFile))
        End Try

        Return returned_string.ToString()
    End Function

    ''' <summary>
    ''' Reads one key of an INI file as GetPrivateProfileString does: section and key ignore
    ''' case, the value is cut at 499 characters, and default_value comes back when either is
    ''' missing.
    ''' </summary>
    Private Function LerINIArquivo(section_name As String, key_name As String, default_value As String, strFile As String) As String
        ' Backslash paths built from AppPath are turned into slashes before the file is opened on
        ' Linux.
        If Path.DirectorySeparatorChar = "/"c Then strFile = strFile.Replace("\", "/")
        If Not File.Exists(strFile) Then Return default_value
        Dim secao As String = ""
        ' Read with the system default encoding, and line by line: a value cannot continue onto a
        ' following line.
        For Each linha In File.ReadAllLines(strFile, Text.Encoding.Default)
            Dim l = linha.Trim
            ' A line in brackets switches the current section; lines before any header belong to
            ' an empty section name.
            If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                secao = l.Substring(1, l.Length - 2).Trim
            ElseIf String.Equals(secao, section_name, StringComparison.OrdinalIgnoreCase) AndAlso l.Contains("=") Then
                Dim i = l.IndexOf("="c)
                ' The first matching key in the section wins; later duplicates are never reached.
                If String.Equals(l.Substring(0, i).Trim, key_name, StringComparison.OrdinalIgnoreCase) Then
                    Dim valor = l.Substring(i + 1).Trim
                    Return If(valor.Length > 499, valor.Substring(0, 499), valor)
                End If
            End If
        Next
        Return default_value
    End Function
    ''' <summary>
    ''' Returns True for an existing file that is not empty and does not start with a NUL character.
    ''' A missing file, an empty file or a read error returns False.
    ''' </summary>
    Public Function bValidaFile(ByVal sPath As String, Optional ByVal ValidarXML_CONT As Boolean = False) As Boolean
        Dim txt As System.IO.StreamReader
        Dim line As String
        Dim Texto As String
        Dim xmlDoc As New Xml.XmlDocument()
        Try
            If File.Exists(sPath) Then
                txt = New System.IO.StreamReader(sPath)
                line = txt.ReadLine

                ' Reading also stops at the first blank line, because VB compares an empty string
                ' as equal to Nothing; only the first character of Texto is checked afterwards.
                Do While line <> Nothing
                    Texto = Texto & line & vbCrLf
                    line = txt.ReadLine
                Loop

                txt.Close()

                'Conferindo se o arquivo está com 0KB
                If FileLen(sPath) = 0 Then
                    ' The file is only logged here; this method does not delete it.
                    CriarArquivoLog("Arquivo com 0KB removido: " & sPath)
                    Return False
                End If

                'Conferindo se existe caracteres acentuados
                If (Left(Texto, 1) = Chr(0)) Then
                    ' A file whose first character is NUL is rejected.
                    Return False
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the NFC-e QR code URL from a signed XML, in the pipe-separated form for layout 4.00
    ''' and the query-string form for other versions. Any failure is logged and "" is returned.
    ''' </summary>
    Public Function GerarEndQRCode(ByVal strXML As String, Optional ByVal DigestValueHash As String = "",
                                    Optional ByVal sVersaoLayout As String = "4.00",
                                    Optional ByVal sCSC As String = "",
                                    Optional ByVal sIdtoken As String = "",
                                    Optional ByVal urlQrcode As String = "") As String
        Try

            Dim doc As New Xml.XmlDocument
            Dim oPlugin As New clsPlugin
            doc.LoadXml(strXML)
            Dim chaveNFe As String
            Dim dataEmissao As String
            Dim vNF As String
            Dim vICMS As String
            Dim pAmbiente As String
            Dim tpEmis As String
            Dim cpfCNPJ As String
            Dim digValue As String
            Dim QrCode As String
            Dim urlCompleta As String
            Dim uf As String
            ' A supplied digest wins; otherwise the first DigestValue under a Reference element is
            ' used, then the fixed path from NFe down to SignedInfo.
            If DigestValueHash <> "" Then
                digValue = DigestValueHash
            Else
                For Each nos As Object In doc.GetElementsByTagName("Reference")
                    For Each no As Object In nos.ChildNodes
                        If no.Name = "DigestValue" Then
                            digValue = no.innertext
                            Exit For
                        End If
                    Next
                Next
                If digValue = "" Then
                    digValue = doc("NFe")("Signature")("SignedInfo")("Reference")("DigestValue").InnerText
                End If
            End If

            ' CSC and token are taken in order: the arguments, then NFCe_CSC and NFCe_ID_Token,
            ' then AppPathCSC and AppPathIdToken.
            If sCSC = "" Then
                sCSC = NFCe_CSC
            End If
            If sIdtoken = "" Then
                sIdtoken = NFCe_ID_Token
            End If

            If sCSC = "" Then
                sCSC = AppPathCSC
            End If
            If sIdtoken = "" Then
                sIdtoken = AppPathIdToken
            End If

            ' A non-empty NFCe_UF overrides the UF in the emitter's address.
            If NFCe_UF = "" Then
                For Each nos As Object In doc.GetElementsByTagName("enderEmit")
                    For Each no As Object In nos.childnodes
                        If no.name = "UF" Then
                            uf = no.innertext
                            Exit For
                        End If
                    Next
                Next
            Else
                uf = NFCe_UF
            End If

            ' The key is read from the Id attribute of infNFe, and the layout version is replaced
            ' by its versao attribute, so sVersaoLayout only counts when no infNFe is found.
            For Each nos As Object In doc.GetElementsByTagName("NFe")
                For Each no As Object In nos.ChildNodes
                    If no.Name = "infNFe" Then
                        chaveNFe = no.GetAttribute("Id")
                        sVersaoLayout = no.GetAttribute("versao")
                        Exit For
                    End If
                Next
            Next


            For Each nos As Object In doc.GetElementsByTagName("ide")
                For Each no As Object In nos.childnodes
                    Select Case no.name
                        Case "dhEmi"
                            dataEmissao = no.innertext
                        Case "tpAmb"
                            pAmbiente = no.innertext
                        Case "tpEmis"
                            tpEmis = no.innertext

                    End Select
                Next
            Next

            For Each nos As Object In doc.GetElementsByTagName("ICMSTot")
                For Each no As Object In nos.childnodes
                    Select Case no.name
                        Case "vNF"
                            vNF = no.innertext
                        Case "vICMS"
                            vICMS = no.innertext
                    End Select
                Next
            Next

            ' The recipient's CPF or CNPJ is read only for version 3.10; for any other version
            ' cDest is never added.
            If sVersaoLayout = "3.10" And doc.GetElementsByTagName("dest").Count > 0 Then
                For Each nos As Object In doc.GetElementsByTagName("dest")
                    For Each no As Object In nos.childnodes
                        Select Case no.name
                            Case "CPF"
                                cpfCNPJ = no.innertext
                            Case "CNPJ"
                                cpfCNPJ = no.innertext
                        End Select
                    Next
                Next
            End If


            If sVersaoLayout = "4.00" Then

                ' For "2018-02-28T16:46:00-03:00", "T" is at position 11, so the two characters
                ' starting at position 9 give "28".
                dataEmissao = Mid(dataEmissao, InStr(dataEmissao, "T") - 2, 2) 'sData retornado no formato 2018-02-28T16:46:00-03:00, deste modo obtem-se a partir do segmento de tempo apenas a data no formato de dia

                ' Mid from 4 drops the first three characters of the Id, leaving the 44-digit key,
                ' followed by the fixed QR version 2 and the environment.
                cAux = Mid(chaveNFe, 4) & "|2|" & pAmbiente & "|"
                ' tpEmis 1 appends only the token number. Any other value adds day, total, hex
                ' digest and token, giving "key|2|2|28|10.00|6162...|1". Val drops leading zeros,
                ' so token "000001" becomes 1.
                If tpEmis = 1 Then
                    'Normal
                    cAux &= Val(sIdtoken)
                Else
                    'Contingencia
                    digValue = StringToHex(digValue)
                    cAux &= dataEmissao & "|" & vNF & "|" & digValue & "|" & Val(sIdtoken)
                End If

                ' The CSC is appended only for hashing; it never appears in the URL, which carries
                ' the payload plus the uppercase hash.
                QrCode = cAux & sCSC
                QrCode = getSHA1Hash(QrCode)
                ' The base URL must already end where the query begins, because "p=" is appended
                ' to it directly.
                If urlQrcode = "" Then
                    urlCompleta = oPlugin.RetUrl_NFCe(NFeLib.Funcoes.RetORgaoAmbiente.SEFAZ, UCase(uf), pAmbiente, sVersaoLayout)
                Else
                    urlCompleta = urlQrcode
                End If
                urlCompleta &= "p=" & cAux & "|" & UCase(QrCode)
            Else

                ' The older form hex-encodes the whole dhEmi text and the digest, and pads the
                ' token to six digits ("1" gives "000001").
                dataEmissao = StringToHex(dataEmissao)
                cAux = "chNFe=" & Mid(chaveNFe, 4) & "&nVersao=100" & "&tpAmb=" & pAmbiente
                If cpfCNPJ <> "" Then
                    cAux &= "&cDest=" & cpfCNPJ
                End If
                cAux &= "&dhEmi=" & dataEmissao
                digValue = StringToHex(digValue)
                cAux &= "&vNF=" & vNF
                cAux &= "&vICMS=" & vICMS
                cAux &= "&digVal=" & digValue
                cAux &= "&cIdToken=" & Format(Val(sIdtoken), "000000")
                QrCode = cAux & sCSC
                ' The hash stays lowercase here, while the 4.00 branch uppercases it.
                QrCode = getSHA1Hash(QrCode)
                urlCompleta = IIf(urlQrcode = "", oPlugin.RetUrl_NFCe(NFeLib.Funcoes.RetORgaoAmbiente.SEFAZ, UCase(uf), pAmbiente, sVersaoLayout), urlQrcode)
                urlCompleta &=
                    cAux & "&cHashQRCode=" & QrCode
            End If
            Return urlCompleta

        Catch ex As Exception
            ' cAux is the module-level field, so after any call it still holds the last payload
            ' built.
            CriarArquivoLog("Erro(GerarEndQRCode) Layout: " & sVersaoLayout & " / Mensagem: " & ex.Message & " - " & ex.StackTrace)
            Return ""
        End Try
    End Function


End Module
