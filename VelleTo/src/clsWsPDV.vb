' Connects a point-of-sale terminal to an HTTP web service whose base address comes from the
' [wslinear] hostaddress INI entry, and to a second service reached through the wsPDV.wsPDV
' client. Most requests build a string dictionary whose TipoArquivo key names the operation and
' pass it to processarConsultasSG. That method POSTs the dictionary as JSON to an
' /api/<controller>/upload endpoint and deserializes the reply into a type picked by the same key.
' Other methods send GET requests with query strings and parse the reply themselves. Error-log
' upload, the operational-status query, log cleanup and the date check run on low-priority
' background threads, and the status thread shares its result with WsLinearStatusOperacional
' through objTrRetorno and bWSLive. Failures are logged and turned into False, an empty string or
' an "Erro:" text instead of being thrown to callers.
Imports System.Data.SQLite
Imports RemoteViewing.Domain.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.Xml
Imports System.Security
Imports VelleTo.ApagarLogs
Imports RemoteViewing.Domain.Windows


''' <summary>
''' Instances hold the status-query thread and its cached reply, so starting the status query and
''' reading it back must go through the same instance.
''' </summary>
Public Class clsWsPDV
    Public iRetTr As Integer
    ''' <summary>
    ''' Last operational-status reply, written by THDWsLinear on its background thread and handed
    ''' out by WsLinearStatusOperacional and THDWsLinearStatusOperacional; it is Nothing until a
    ''' query succeeds, and again after a failed query or a stop.
    ''' </summary>
    Public objTrRetorno As Object
    ''' <summary>
    ''' True while a status query is running or after its last run succeeded;
    ''' THDWsLinearStatusOperacional sets it before the thread starts, so readers can see True while
    ''' objTrRetorno is still Nothing.
    ''' </summary>
    Public bWSLive As Boolean

    ''' <summary>
    ''' Handle of the status-query thread, kept so that a later call with bIniciarTHD False, or
    ''' FinalizarTH_StatusOperacional, can abort it.
    ''' </summary>
    Public trWS As Threading.Thread
    Private Abort_TH As Boolean
    Private iCont As Integer


    Public Sub New()

    End Sub

#Region "------------------------------------ LogErro ------------------------------------"
    ''' <summary>Adiciona log de erro ao serviço do sungastro</summary>
    ''' <returns>retorna list da class 'RetornosWS.retLogErro' em strRetorno</returns>
    Public Function wsLogErroAdd(ByRef strRetorno As Object, nCaixa As Integer, iFilial As Integer, querySql As String) As String
        ' querySql must return the columns id, num_erro, tipoerro, num_linha, modulo, rotina,
        ' data_hora, versaodriver and versaovelleto. A missing column raises, is logged, and
        ' nothing is sent. The declared type is String, so the Boolean results reach the caller as
        ' "True" or "False".
        Try
            ' Base URL of the host; the endpoint below is built on it, so a host value H gives
            ' H/api/LogErro/upload.
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")
            ' The database path is derived from AppPath, so DefinirAppPath must have set AppPath
            ' before this runs.
            Dim conDb3 As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & "\cfe.db3") & ";Version=3;" & SenhaSQLite())
            Dim retDb3 As SQLiteDataReader
            conDb3.Open()
            Dim oCmd As New SQLiteCommand(querySql, conDb3)
            retDb3 = oCmd.ExecuteReader

            Dim objRetorno As RetornosWS.retLogErro
            Dim objListRet As New List(Of RetornosWS.retLogErro)

            ' A query with no columns or no rows means nothing is pending, so the method reports
            ' success without calling the server and leaves strRetorno as it was.
            If Not retDb3.FieldCount = 0 And retDb3.HasRows Then
                Do While retDb3.Read
                    objRetorno = New RetornosWS.retLogErro
                    objRetorno.idPDV = retDb3.Item("id")
                    objRetorno.numero = retDb3.Item("num_erro")
                    objRetorno.descricao = retDb3.Item("tipoerro")
                    objRetorno.linha = retDb3.Item("num_linha")
                    objRetorno.modulo = retDb3.Item("modulo")
                    objRetorno.rotina = retDb3.Item("rotina")
                    ' The user field is always the fixed code 99999 and is not read from the
                    ' query.
                    objRetorno.usuario = "99999"
                    ' data_hora is read twice and split into a yyyy-MM-dd date and an HH:mm time;
                    ' seconds are dropped, so 14:05:59 is sent as 14:05.
                    objRetorno.data = Convert.ToDateTime(retDb3.Item("data_hora")).ToString("yyyy-MM-dd")
                    objRetorno.hora = Convert.ToDateTime(retDb3.Item("data_hora")).ToString("HH:mm")
                    ' The computer name comes from this machine's DNS host name, not from the
                    ' database row.
                    objRetorno.nomecomputador = Dns.GetHostName()
                    ' The driver and program versions share one field, joined by a pipe: versions
                    ' A and B become "A|B".
                    objRetorno.versao = retDb3.Item("versaodriver") & "|" & retDb3.Item("versaovelleto")
                    ' The terminal and branch go into the free-text field; nCaixa 3 and iFilial 10
                    ' give "Caixa: 3 - Filial: 10".
                    objRetorno.obs = "Caixa: " & nCaixa & " - " & "Filial: " & iFilial

                    objListRet.Add(objRetorno)
                Loop
            Else
                Return True
            End If
            ' The reader and connection are closed before the network call, so the database is not
            ' held open during the request.
            retDb3.Close()
            conDb3.Close()

            'converte o objeto pra um array de bytes
            Dim json As String = JsonConvert.SerializeObject(objListRet)
            ' The whole batch goes as one JSON array of retLogErro objects, encoded as UTF-8.
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(json)
            Dim Get_url As String = String.Format("{0}/api/LogErro/upload", urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            'faz a chamada pra enviar o array de bytes pro servidor
            Dim jsonRet As String
            ' A short 100 ms pause comes before every POST; processarConsultasSG does the same.
            Threading.Thread.Sleep(100)
            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "POST", "", 0)

            ' An empty body or the literal null counts as failure; strRetorno is then not set, so
            ' wsLogErro marks nothing as sent.
            If jsonRet = "" Or jsonRet = "null" Then
                Return False
            End If

            ' The server answers with a list of the same record type. Its idPDV values are what
            ' wsLogErro uses to mark rows, so only ids echoed back get marked as sent.
            Dim lstRetorno As List(Of RetornosWS.retLogErro) = JsonConvert.DeserializeObject(Of List(Of RetornosWS.retLogErro))(jsonRet)
            strRetorno = lstRetorno

            Return True
        Catch ex As Exception
            ' A failure while reading, serializing or sending is logged and becomes False, and
            ' strRetorno is left unchanged.
            CriarLog(ex.Message, "clsWsPDV", "wsLogErroAdd", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>Envia o log de erro para o sungastro.</summary>
    Public Function wsLogErro(nCaixa As Integer, iFilial As Integer, querySql As String) As Boolean
        ' Returns as soon as the thread starts; True means the upload was scheduled, not that it
        ' was sent.
        Try
            ' AddressOf picks the private wsLogErro(Object) overload, the only one that matches a
            ' parameterized thread start, so the thread runs that Sub and not this function.
            Dim thWsLogErro As New Threading.Thread(AddressOf wsLogErro)
            ' A thread start takes a single Object, so the three arguments travel as a List(Of
            ' String) in the order caixa, filial, query; the two integers become text here and are
            ' converted back in the thread body.
            Dim param As New List(Of String)
            param.Add(nCaixa)
            param.Add(iFilial)
            param.Add(querySql)
            ' Lowest priority and background mode keep the upload from competing with other
            ' threads and from keeping the process alive once foreground threads end.
            thWsLogErro.Priority = Threading.ThreadPriority.Lowest
            thWsLogErro.IsBackground = True
            thWsLogErro.Start(param)

            Return True
        Catch ex As Exception
            CriarLog(ex.Message & " / " & ex.StackTrace, "clsWsPDV", "wsLogErro", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>Thread de envio que grava '01' para as "ok" serem enviadas</summary>
    Private Sub wsLogErro(parametros As Object)
        ' Unpacks the list in the order the public wsLogErro filled it; changing the order on one
        ' side only breaks the integer conversions.
        Dim listParam As List(Of String) = parametros
        Dim nCaixa As Integer = listParam.Item(0)
        Dim iFilial As Integer = listParam.Item(1)
        Dim querySql As String = listParam.Item(2)
        Dim objRet As Object = Nothing
        Dim value As String

        ' Runs the read-and-upload step on this thread; its return value is ignored, and objRet is
        ' the only sign of success.
        wsLogErroAdd(objRet, nCaixa, iFilial, querySql)

        Try
            ' objRet is set only when the server returned a list that could be parsed, so a failed
            ' upload leaves EnviadoSG unchanged on every auditoria row and those rows stay
            ' eligible for a later attempt.
            If objRet IsNot Nothing Then

                Dim dbDbs As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & "\cfe.db3") & ";Version=3;" & SenhaSQLite())
                dbDbs.Open()

                ' Late-bound loop over the returned list; each item's idPDV is the auditoria id
                ' that wsLogErroAdd read from the id column.
                For Each objRetorno In objRet

                    Try
                        ' The id goes in as a parameter, so the statement text is the same for
                        ' every row.
                        value = "update auditoria set EnviadoSG = 1 where id = @id"

                        Dim oCmd As New SQLiteCommand(value, dbDbs)
                        oCmd.Parameters.AddWithValue("@id", objRetorno.idPDV)
                        oCmd.ExecuteReader()

                    Catch ex As Exception
                        ' A failure on one row is logged together with the SQL text, and the loop
                        ' moves on to the next id.
                        CriarLog(ex.Message & " sql = " & value, "clsWsPDV", "wsLogErro", False, True, False)
                    End Try
                Next

                dbDbs.Close()
            End If
        Catch ex As Exception
            ' Catches failures such as opening the database; rows updated before the failure stay
            ' updated.
            CriarLog(ex.Message, "clsWsPDV", "wsLogErro (Thread)", False, True, False)
        End Try


    End Sub
#End Region


#Region "Lincro - TPDV"
    Public Function WSLinear_UPTPDV() As Boolean

    End Function

#End Region

#Region "Bonds - CashBack"
    ''' <summary>
    ''' getToken is listed, but Bonds_CashBack's Select handles only registerPurchase and
    ''' registerReversal, so passing getToken just fetches a token and returns that result.
    ''' </summary>
    Public Enum Bonds_Action As Integer
        getToken
        registerPurchase
        registerReversal
    End Enum

    ''' <summary>
    ''' Every cash-back request first fetches a fresh token and then sends the chosen action with
    ''' it; objRetorno receives the action's reply, never the token reply.
    ''' </summary>
    Public Function Bonds_CashBack(TipoRequisicao As Bonds_Action, ByRef objRetorno As Object, caixa As Integer, Loja As Integer, strMobileNumber As String, NumeroCupom As Long, ValorCupom As Double, Optional strIDBonds As String = "") As Boolean
        Try
            Dim retObj As Object = Nothing
            Dim bRet As Boolean
            Dim strToken As String

            ' Up to three token attempts; the loop ends early only when the reply's success field
            ' reads "true". If Bonds_getToken leaves retObj as Nothing, reading success throws and
            ' the catch returns False.
            For i As Integer = 0 To 2
                bRet = Bonds_getToken(retObj, caixa, Loja)
                If retObj.success = "true" Then
                    Exit For
                End If
            Next

            ' A 300 ms pause sits between getting the token and using it.
            Threading.Thread.Sleep(300)

            ' bRet holds the result of the last token attempt, which is True whenever that reply
            ' was parsed, whatever its success field said.
            If bRet Then
                ' The token is the reply's result field; retObj is then cleared, so the action's
                ' reply reaches only objRetorno.
                strToken = retObj.result
                retObj = Nothing

                Select Case TipoRequisicao
                    Case Bonds_Action.registerPurchase
                        ' The description is built from the sale: caixa 5, Loja 2 and cupom 123
                        ' give "Venda PDV (Caixa:5| Loja: 2|Cupom 123". The value passes through
                        ' gVgPt before it is sent, and the coupon number doubles as the
                        ' transaction id.
                        bRet = Bonds_RegisterPurcharse(objRetorno, caixa, Loja, strMobileNumber, "Venda PDV (Caixa:" & caixa & "| Loja: " & Loja & "|Cupom " & NumeroCupom, gVgPt(ValorCupom.ToString, False), NumeroCupom, "", strToken)

                    Case Bonds_Action.registerReversal
                        ' A reversal uses the same token and the coupon number as transaction id,
                        ' and sends strIDBonds as bondsTransactionId; with its default that field
                        ' goes out empty.
                        bRet = Bonds_RegisterReversal(objRetorno, caixa, Loja, strMobileNumber, "Cancelamento CashBack (Caixa:" & caixa & "| Loja: " & Loja & "|Cupom " & NumeroCupom, gVgPt(ValorCupom.ToString, False), NumeroCupom, strIDBonds, strToken)

                End Select
            End If

            Return bRet
        Catch ex As Exception
            CriarLog(ex.Message, "clsWsPDV", "Bonds_CashBack", False, True, False)
            Return False
        End Try
    End Function

    ''' <summary>Obtém token necessário para requisições futuras</summary>
    ''' <param name="objRetorno">Objeto que deve receber a reposta</param>
    ''' <returns>Retornará True em caso de sucesso ou False em caso de exceções</returns>
    Private Function Bonds_getToken(ByRef objRetorno As Object, caixa As Integer, Loja As Integer) As Boolean
        Try
            Dim data As New Dictionary(Of String, String)
            Dim strParam As String

            ' The username and password slots are the literal placeholders {0} and {1}; no
            ' String.Format is applied here, so they are sent exactly as written.
            strParam = "action=getToken"
            strParam &= "&username={0}"
            strParam &= "&password={1}"

            ' Caixa is padded to three digits, so 7 becomes "007"; Loja becomes text through VB's
            ' implicit conversion.
            data.Add("Caixa", Format(caixa, "000"))
            data.Add("Loja", Loja)
            data.Add("TipoArquivo", "INTEGRACAO_BONDS")
            ' IpCaixa carries the action name here, and processarConsultasSG reads it to pick the
            ' response type.
            data.Add("IpCaixa", "getToken") '' Funçao no sungastro
            data.Add("ParametroConsulta", strParam)


            ' Because IpCaixa is getToken, processarConsultasSG parses the reply as a token
            ' object. An exception raised in this method itself gives False without a log entry.
            Return processarConsultasSG(data, objRetorno)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function Bonds_RegisterPurcharse(ByRef objRetorno As Object, caixa As Integer, loja As Integer, strMobileNumber As String, strDescription As String, strPrice As String, strTransacionalID As String, strIDCupons As String, strToken As String) As Boolean
        Try
            Dim data As New Dictionary(Of String, String)
            Dim strParam As String

            ' The action's parameters are joined into one query-style string inside
            ' ParametroConsulta; the values are appended without URL encoding, so spaces and pipes
            ' in the description go out verbatim.
            strParam = "action=registerPurchase"
            strParam &= "&token=" & strToken
            ' The country code is always sent as 55; only the mobile number varies.
            strParam &= "&countryCode=55&mobileNumber=" & strMobileNumber
            strParam &= "&description=" & strDescription
            strParam &= "&transactionId=" & strTransacionalID
            strParam &= "&price=" & strPrice

            data.Add("Caixa", Format(caixa, "000"))
            data.Add("Loja", loja)
            data.Add("TipoArquivo", "INTEGRACAO_BONDS")
            ' IpCaixa names the action, so processarConsultasSG parses the reply as a
            ' transaction-id result.
            data.Add("IpCaixa", "registerPurchase")
            data.Add("ParametroConsulta", strParam)

            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarLog(ex.Message, "clsWsPDV", "Bonds_RegisterPurcharse", False, True, False)
            Return False
        End Try
    End Function

    Private Function Bonds_RegisterReversal(ByRef objRetorno As Object, caixa As Integer, loja As Integer, strMobileNumber As String, strDescription As String, strPrice As String, strTransacionalID As String, strIDCupons As String, strToken As String) As Boolean
        Try
            Dim data As New Dictionary(Of String, String)
            Dim strParam As String

            ' A reversal sends the price and both transaction ids but no description; strIDCupons
            ' fills bondsTransactionId here.
            strParam = "action=registerReversal"
            strParam &= "&token=" & strToken
            strParam &= "&countryCode=55&mobileNumber=" & strMobileNumber
            strParam &= "&price=" & strPrice
            strParam &= "&transactionId=" & strTransacionalID
            strParam &= "&bondsTransactionId=" & strIDCupons

            data.Add("Caixa", Format(caixa, "000"))
            data.Add("Loja", loja)
            data.Add("TipoArquivo", "INTEGRACAO_BONDS")
            ' registerReversal makes processarConsultasSG use the reversal result type.
            data.Add("IpCaixa", "registerReversal")
            data.Add("ParametroConsulta", strParam)

            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarLog(ex.Message, "clsWsPDV", "Bonds_RegisterPurcharse", False, True, False)
            Return False
        End Try
    End Function

#End Region

#Region "Recriar Arquivo Base do PDV"
    ''' <summary>
    ''' Posts only the record count to the RecriarArquivo controller; the parsed reply stays in a
    ''' local variable, and the caller gets just success or failure.
    ''' </summary>
    Public Function RecriarArquivo_Finalizar(qtdRegistros As Long)
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim retObj As Object = Nothing
            Dim data As New Dictionary(Of String, String)

            data.Add("TipoArquivo", "RECRIARARQUIVO_FINALIZAR")
            ' qtdRegistros becomes text through implicit conversion; no Caixa or Loja key is sent.
            data.Add("qtdRegistros", qtdRegistros)
            Return processarConsultasSG(data, retObj, "RecriarArquivo")

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "RecriarArquivo_Finalizar", False, True, False)
            Return False
        End Try
    End Function
#End Region

#Region "Control Vasilhame"
    ''' <summary>
    ''' The Boolean from processarConsultasSG reaches the caller as "True" or "False" through the
    ''' String return type; the parsed reply arrives in objRetorno as a retWSControleVasilhame.
    ''' </summary>
    Public Function WSLinearControle_Vasilhame(ByRef objRetorno As Object, TipoConsulta As String, linhaVasilhame As String, CodigoTicket As String, Loja As Integer, Caixa As Integer) As String
        Try
            CriarArquivoLog("Consultar Vasilhames", "", "", False, False, False)
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim ParametroConsulta As String
            ' Three values joined by pipes: TipoConsulta T, linha L and ticket K give "T|L|K"; a
            ' pipe inside any of them adds an extra field.
            ParametroConsulta = TipoConsulta & "|" & linhaVasilhame & "|" & CodigoTicket

            Dim data As New Dictionary(Of String, String)
            data.Add("Caixa", Format(Caixa, "000"))
            data.Add("Loja", Loja)
            data.Add("TipoArquivo", "SG_VASILHAME")
            ' IpCaixa is sent empty; processarConsultasSG reads it only for INTEGRACAO_BONDS
            ' requests.
            data.Add("IpCaixa", "")
            data.Add("ParametroConsulta", ParametroConsulta)
            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "", "", False, False, False)
            Return False
        End Try
    End Function

#End Region


#Region "ECF-E - Série Inutilizada"

    ''' <summary>
    ''' The series-range request is a GET that carries its data in the query string; the body is
    ''' only the JSON text of an empty string.
    ''' </summary>
    Public Function wsPedirFaixa(nCaixa As Integer, iFilial As Integer, iFxReserva As Integer) As String
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            ' id=1 is fixed; caixa 2, filial 5 and reserva 10 give
            ' ?id=1&caixa=2&filial=5&reserva=10.
            Dim paramsConsulta As String = "?id=1&caixa=" & nCaixa & "&filial=" & iFilial & "&reserva=" & iFxReserva
            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            Dim Get_url As String = String.Format("{0}/api/Consulta" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)
            Dim jsonRet As String


            Dim objRetorno As Dictionary(Of String, String)

            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)
            ' The reply must be a flat JSON object; a missing serie, inicio or final key throws,
            ' and the method then returns an empty string.
            objRetorno = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jsonRet)

            ' The three fields are returned joined by pipes, so serie 1, inicio 100 and final 199
            ' give "1|100|199".
            Return objRetorno("serie") & "|" & objRetorno("inicio") & "|" & objRetorno("final")

        Catch ex As Exception
            ' Every failure, including an unreachable server, becomes an empty string with no log
            ' entry.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' linha_ must hold four pipe-separated fields, serie|inicial|final|tipo. The three-field
    ''' string from wsPedirFaixa needs a tipo appended first; fewer than four fields cause an index
    ''' error and give False.
    ''' </summary>
    Public Function wsAtualizarStatusFaixa(nCaixa As Integer, iFilial As Integer, linha_ As String) As Boolean
        Try
            Dim retWS As Boolean

            Dim aFaixa() As String = Split(linha_, "|")
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim paramsConsulta As String = "?caixa=" & nCaixa & "&filial=" & iFilial & "&serie=" & aFaixa(0) & "&inicial=" & aFaixa(1) & "&final=" & aFaixa(2) & "&tipo=" & aFaixa(3)
            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            Dim Get_url As String = String.Format("{0}/api/Consulta" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)
            Dim jsonRet As String

            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)
            ' Only a body of exactly true counts as success; "True", a quoted string or
            ' surrounding whitespace all give False.
            retWS = jsonRet.Equals("true")

            Return retWS

        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Titulos Cliente"


    ''' <summary>Consultar Titulos de Clientes</summary>
    Public Function WsLinearTitulosCliente(ByVal CodigoCliente As Long, filial As Integer, ByRef objRetWS As Object, Optional ByRef StrRetWS As String = "") As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            ' StrRetWS works both ways: its incoming value goes out as sRetorno, and on return it
            ' holds the raw reply. Values are placed in the query without encoding.
            Dim Get_url As String = String.Format("{0}/api/TitulosCliente" & "?" & "id=" & CodigoCliente & "&sRetorno=" & StrRetWS & "&filial=" & filial, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)
            CriarArquivoLog("Dados para consulta de títulos: " & Get_url, "", "", False, False, False)
            Dim jsonRet As String
            ' This request goes through WRequest instead of SendRequest, with an empty string as
            ' the last argument.
            jsonRet = WRequest(Get_Uri, DataBc, "application/json", "GET", "", "")
            CriarArquivoLog("Retorno consulta: " & jsonRet, "", "", False, False, False)
            ' The raw reply is stored for the caller before parsing, so it stays available even if
            ' deserialization then throws and the method returns False.
            StrRetWS = jsonRet.ToString()

            ' objRetWS receives a list of retWSTitulosCliente; an empty JSON array gives an empty
            ' list.
            objRetWS = JsonConvert.DeserializeObject(Of List(Of RetornosWS.retWSTitulosCliente))(jsonRet.ToString())

            Return True

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsWSPDV", "WsLinearTitulosCliente", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Settles customer titles by posting the payment to the TitulosCliente controller; TipoArquivo
    ''' SG_BAIXATITULOS makes the reply a list of retWSTitulosCliente.
    ''' </summary>
    Public Function WsLinearBaixarTitulos(ByVal CodigoCliente As Long, ByRef objRetWS As Object, vlrPagamento As Double, CodFinalizadora As Integer, Optional strJsonTitulos As String = "", Optional Caixa As Integer = 0, Optional OperadorID As Integer = 0) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim data As New Dictionary(Of String, String)
            data.Add("CodigoCliente", CodigoCliente)
            ' The Double amount becomes text through VB's implicit conversion, which follows the
            ' current culture, so the decimal separator depends on the machine's regional
            ' settings.
            data.Add("VlrPagamento", vlrPagamento)
            data.Add("CodFinalizadora", CodFinalizadora)
            ' strJsonTitulos is stored as a plain string value, so it is sent as escaped JSON text
            ' inside the outer JSON object.
            data.Add("JsonTitulosBaixar", strJsonTitulos)
            data.Add("TipoArquivo", "SG_BAIXATITULOS")
            data.Add("Caixa", Caixa)
            data.Add("OperadorID", OperadorID)
            Return processarConsultasSG(data, objRetWS, "TitulosCliente")

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsWSPDV", "WsLinearBaixarTitulos", False, False, False)
            Return False
        End Try
    End Function

#End Region

#Region "Pedir Dados do Cliente"
    Public Function wsPedirDadosCliente(strCPFCNPJ As String, iFilial As Integer) As String
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            ' The CPF or CNPJ is placed in the query without encoding.
            Dim paramsConsulta As String = "?cpfcnpj=" & strCPFCNPJ & "&filial=" & iFilial
            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            Dim Get_url As String = String.Format("{0}/api/DadosCliente" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)
            Dim jsonRet As String

            Dim objRetorno As Dictionary(Of String, String)

            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)

            objRetorno = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jsonRet)

            ' Only the linha field of the reply is returned; a reply without it throws, and the
            ' result is an empty string.
            Return objRetorno("linha")

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsWSPDV", "wsPedirDadosCliente", False, False, False)
            Return ""
        End Try
    End Function
#End Region

#Region "SungastroWS"
    ''' <summary>
    ''' Makes no request and hands out whatever THDWsLinear last stored, so
    ''' THDWsLinearStatusOperacional with bIniciarTHD True has to run first. While that thread is
    ''' still running, this returns True with Nothing in objRetorno.
    ''' </summary>
    Public Function WsLinearStatusOperacional(ByRef objRetorno As Object, Loja As Integer, caixa As Integer, IpCaixa As String, ByVal Optional iTipoConsulta As Integer = 0) As Boolean
        Try

            If bWSLive Then
                objRetorno = objTrRetorno
                Return True

            Else
                ' After a failed query, callers get Nothing and False.
                objRetorno = Nothing
                Return False
            End If

        Catch ex As Exception
            objRetorno = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With bIniciarTHD True it starts a new background status query and returns at once; with
    ''' False it aborts the thread started earlier. In both cases objRetorno first receives the
    ''' reply cached before this call.
    ''' </summary>
    Public Function THDWsLinearStatusOperacional(ByRef objRetorno As Object, Loja As Integer, caixa As Integer, IpCaixa As String, ByVal Optional iTipoConsulta As Integer = 0, Optional bIniciarTHD As Boolean = False, Optional verDriveDll As String = "", Optional dtDriverDll As String = "", Optional dtContigenciaAuto As String = "") As Boolean
        Try
            objRetorno = Nothing
            ' The previous reply is copied out before objTrRetorno is cleared, so a restart still
            ' returns the last known status.
            objRetorno = objTrRetorno
            If bIniciarTHD Then
                ' The flag is raised before the thread runs, so polling during the request reports
                ' live with a Nothing reply.
                bWSLive = True

                objTrRetorno = Nothing

                Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

                Dim data As New Dictionary(Of String, String)
                trWS = New Threading.Thread(AddressOf THDWsLinear)

                ' Caixa is padded to three digits; the driver version, its date and the automatic
                ' contingency date travel as extra keys.
                data.Add("Caixa", Format(caixa, "000"))
                data.Add("Loja", Loja)
                data.Add("TipoArquivo", "WS_STATUSOPERACIONAL")
                data.Add("IpCaixa", IpCaixa)
                data.Add("ParametroConsulta", iTipoConsulta.ToString)
                data.Add("versaoDriveDll", verDriveDll)
                data.Add("dataVersaoDriveDll", dtDriverDll)
                data.Add("dataContigenciaAuto", dtContigenciaAuto)

                trWS.IsBackground = True
                trWS.Priority = Threading.ThreadPriority.Lowest
                ' The dictionary is the thread's only input, and THDWsLinear receives it as its
                ' parameter.
                trWS.Start(data)


                Return True
            Else

                ' This needs a thread from an earlier start; if trWS is Nothing the call throws
                ' and the method returns False. bWSLive is not cleared on this path.
                trWS.Abort()
                objTrRetorno = Nothing
                trWS = Nothing

                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Abort_TH and aborts the status thread; if no thread was started, the resulting
    ''' exception is logged.
    ''' </summary>
    Public Function FinalizarTH_StatusOperacional() As Boolean
        Try
            Abort_TH = True
            trWS.Abort()

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "FinalizarTH_StatusOperacional", "clsWSPDV", False, True, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs one status query on the background thread and stores the parsed
    ''' retWSConsultaStatusOperarcional straight into objTrRetorno through the ByRef argument; on
    ''' failure it clears both the cache and the live flag.
    ''' </summary>
    Public Sub THDWsLinear(data As Dictionary(Of String, String))
        Try

            If processarConsultasSG(data, objTrRetorno) Then
                bWSLive = True
            Else
                bWSLive = False
                objTrRetorno = Nothing
            End If

        Catch ex As Exception
            CriarArquivoLog(ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server for its date and time; the reply is parsed as retWSDataHora.
    ''' </summary>
    Public Function WsLinearDataHoraServidor(ByRef objRetorno As Object, Loja As Integer, caixa As Integer, ByVal Optional iTipoConsulta As Integer = 0) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim data As New Dictionary(Of String, String)
            data.Add("Caixa", Format(caixa, "000"))
            data.Add("Loja", Loja)
            data.Add("TipoArquivo", "WS_DATAHORA")
            data.Add("IpCaixa", "")
            data.Add("ParametroConsulta", iTipoConsulta.ToString)
            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared POST path for the dictionary-based requests: the dictionary is serialized as a flat
    ''' JSON object of strings and sent to &lt;host&gt;/api/&lt;controller&gt;/upload, with
    ''' ConsultasSG as the default controller. It returns True only when a non-empty, non-null reply
    ''' was parsed for a listed TipoArquivo.
    ''' </summary>
    Private Function processarConsultasSG(data As Dictionary(Of String, String), ByRef objRetorno As Object, Optional StrController As String = "ConsultasSG") As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim jsonData As String = JsonConvert.SerializeObject(data)
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonData)
            ' With StrController Contingencia539 and host H, the URL is
            ' H/api/Contingencia539/upload.
            Dim Get_url As String = String.Format("{0}/api/" & StrController & "/upload", urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            Dim jsonRet As String
            ' A fixed 100 ms pause comes before every request sent through here.
            System.Threading.Thread.Sleep(100)

            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "POST", "", 0)

            If jsonRet = "" Or jsonRet = "null" Then
                Return False
            End If

            ' The TipoArquivo that was sent also picks the reply type; a dictionary without that
            ' key throws, is logged and gives False.
            Select Case data("TipoArquivo")
                Case "SG_BAIXATITULOS"
                    objRetorno = JsonConvert.DeserializeObject(Of List(Of RetornosWS.retWSTitulosCliente))(jsonRet)
                    Return True
                Case "SG_VASILHAME"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSControleVasilhame)(jsonRet)
                    Return True
                Case "SG_FIDELIDADE_CONSULTARESGATE"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSFidelConsultaResgate)(jsonRet)
                    Return True
                Case "SG_FIDELIDADE_BAIXARESGATE"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSFidelConsultaResgate)(jsonRet)
                    Return True
                Case "SG_FIDELIDADE_ESTORNORESGATE"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSFidelConsultaResgate)(jsonRet)
                    Return True
                Case "SG_FIDELIDADE_EXTRATO"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSFidelExtrato)(jsonRet)
                    Return True
                Case "WS_DATAHORA"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSDataHora)(jsonRet)
                    Return True
                Case "WS_STATUSOPERACIONAL"
                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retWSConsultaStatusOperarcional)(jsonRet)
                    Return True
                ' All the cash-back replies share one TipoArquivo, so IpCaixa picks the type. An
                ' IpCaixa outside the three names leaves objRetorno as Nothing and still returns
                ' True.
                Case "INTEGRACAO_BONDS"

                    Dim objTmp As Object = Nothing
                    If data("IpCaixa") = "getToken" Then
                        objTmp = JsonConvert.DeserializeObject(Of RetornosWS.retBondsToken)(jsonRet)

                    ElseIf data("IpCaixa") = "registerPurchase" Then
                        objTmp = JsonConvert.DeserializeObject(Of RetornosWS.retResultTransacion_id)(jsonRet)

                    ElseIf data("IpCaixa") = "registerReversal" Then
                        objTmp = JsonConvert.DeserializeObject(Of RetornosWS.retBondsReversal)(jsonRet)

                    End If

                    objRetorno = objTmp
                    Return True

                Case "CONTINGENCIA539_DADOSREMOVER"

                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.ret539DadosRemover)(jsonRet)
                    Return True
                ' This case expects a JSON array and yields a list, unlike the single-object cases
                ' around it.
                Case "CONTINGENCIA539_RETORNARDADOS"

                    objRetorno = JsonConvert.DeserializeObject(Of List(Of RetornosWS.ret539Dados))(jsonRet)
                    Return True

                Case "CONTINGENCIA539_PROCESSARDADOS"

                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.ret539DadosRemover)(jsonRet)
                    Return True

                Case "RECRIARARQUIVO_PROCESSAR"

                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retRecriarArquivoDados)(jsonRet)
                    Return True

                Case "RECRIARARQUIVO_FINALIZAR"

                    objRetorno = JsonConvert.DeserializeObject(Of RetornosWS.retRecriarArquivoDados)(jsonRet)
                    Return True

            End Select

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "processarConsultasSG", "clsWSPDV", False, True, False)
        End Try

        ' Reached for TipoArquivo values not listed above and after a caught exception; in both
        ' cases objRetorno keeps its previous value.
        Return False
    End Function

    ''' <summary>
    ''' Uses the wsPDV.wsPDV client with the URL from [WSPDV] URLWSPDV, a different setting from the
    ''' wslinear host used by the other requests.
    ''' </summary>
    Public Function wsInserir_LogErro(strErr As String, Desc As String, Linha As Integer, Modulo As String, Rotina As String, Usuario As String, NomeComp As String, nCaixa As Integer, iFilial As Integer, ByRef retWS As String) As Boolean
        Try
            Dim retornoWS As String

            Dim wsurl_ As String = LeINI("WSPDV", "URLWSPDV", "", "")

            Dim iConn As New wsPDV.wsPDV
            iConn.Url = wsurl_
            retornoWS = iConn.Inserir_LogErro(strErr, Desc, Linha, Modulo, Rotina, Usuario, NomeComp, nCaixa, iFilial, retWS)

            ' The string result is converted to Boolean: "True" and "False" convert, and any other
            ' text throws and becomes False.
            Return retornoWS

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one data line to ProcessarDADOSCX on the same client. Service errors come back through
    ''' strErros, and the string result becomes the Boolean the same way as in wsInserir_LogErro.
    ''' </summary>
    Public Function wsProcessarDADOSCX(nCaixa As Integer, iFilial As Integer, sLinha As String, ByRef strErros As String) As Boolean
        Try
            Dim retWS As String

            Dim wsurl_ As String

            wsurl_ = LeINI("WSPDV", "URLWSPDV", "", "")

            Dim iConn As New wsPDV.wsPDV
            iConn.Url = wsurl_
            retWS = iConn.ProcessarDADOSCX(nCaixa, iFilial, sLinha, strErros)

            Return retWS

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function wsUpLoadArquivo(strNomeArq As String, arquivo() As Byte) As String
        Try
            Dim wsurl_ As String

            wsurl_ = LeINI("WSPDV", "URLWSPDV", "", "")

            Dim wsServidor As New wsPDV.wsPDV
            wsServidor.Url = wsurl_

            ' The service's string result is returned as it is; local failures come back as text
            ' starting with "Erro:", which is how callers can tell the two apart.
            Return wsServidor.UploadArquivo(strNomeArq, arquivo)
        Catch ex As Exception
            Return "Erro:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sets the module-level paths and CaixaImpressora; AppPath is where wsLogErroAdd finds
    ''' cfe.db3, so this must run before any log upload.
    ''' </summary>
    Public Sub DefinirAppPath(strPath As String, strPathTrans As String, strCX As String)
        AppPath = strPath
        AppPathTrans = strPathTrans
        CaixaImpressora = strCX
    End Sub

#End Region

#Region "Consultas FIdelidade na Sungastro"
    Public Function WSLinearFidelidade_ConsultaResgate(ByVal lCodigoCliente As Long, ByVal iEmpresa As Integer, ByRef objRetorno As Object) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")
            Dim data As New Dictionary(Of String, String)

            ' Loyalty requests carry only Loja, TipoArquivo and ParametroConsulta; no Caixa key is
            ' sent.
            data.Add("Loja", iEmpresa)
            data.Add("TipoArquivo", "SG_FIDELIDADE_CONSULTARESGATE")
            data.Add("ParametroConsulta", lCodigoCliente)

            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "", "", False, False, False)
            Return False
        End Try
    End Function

    Public Function WSLinearFidelidade_BaixaResgate(lCodigoCliente As Long, ByVal iEmpresa As Integer, ByRef objRetorno As Object, sCupom As String, sData As String, sHora As String, cPontos As Decimal) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")
            Dim data As New Dictionary(Of String, String)

            data.Add("Loja", iEmpresa)
            data.Add("TipoArquivo", "SG_FIDELIDADE_BAIXARESGATE")
            ' Five pipe-joined fields: code 42, cupom C, date D, time T and 10 points give
            ' "42|C|D|T|10". The Decimal is converted with the current culture, so a fraction uses
            ' the machine's decimal separator.
            data.Add("ParametroConsulta", lCodigoCliente & "|" & sCupom & "|" & sData & "|" & sHora & "|" & cPontos)
            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "", "", False, False, False)
            Return False
        End Try
    End Function

    Public Function WSLinearFidelidade_EstornoResgate(lCodigoCliente As Long, ByVal iEmpresa As Integer, ByRef objRetorno As Object, cPontos As Decimal) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")
            Dim data As New Dictionary(Of String, String)


            data.Add("Loja", iEmpresa)
            data.Add("TipoArquivo", "SG_FIDELIDADE_ESTORNORESGATE")
            ' Two fields: code 42 and 10 points give "42|10".
            data.Add("ParametroConsulta", lCodigoCliente & "|" & cPontos)

            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "", "", False, False, False)
            Return False
        End Try
    End Function
    Public Function WSLinearFidelidade_Extrato(lCodigoCliente As Long, ByVal iEmpresa As Integer, ByRef objRetorno As Object) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")
            Dim data As New Dictionary(Of String, String)

            data.Add("Loja", iEmpresa)
            data.Add("TipoArquivo", "SG_FIDELIDADE_EXTRATO")
            ' The reply is parsed as retWSFidelExtrato.
            data.Add("ParametroConsulta", lCodigoCliente)

            Return processarConsultasSG(data, objRetorno)

        Catch ex As Exception
            CriarArquivoLog(ex.Message, "", "", False, False, False)
            Return False
        End Try
    End Function

#End Region

#Region "Segurança da Contingência 0539"

    ''' <summary>
    ''' Sends the NFC-e list to the Contingencia539 controller; the reply is parsed into a local
    ''' variable only, so the caller learns just whether the call succeeded.
    ''' </summary>
    Public Function Contingencia539_DadosRemover(iFilial As Integer, strListaNFCe As String, ByRef strRetorno As Object)
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim retObj As Object = Nothing
            Dim data As New Dictionary(Of String, String)

            data.Add("TipoArquivo", "CONTINGENCIA539_DADOSREMOVER")
            data.Add("ParametroConsulta", strListaNFCe)
            Return processarConsultasSG(data, retObj, "Contingencia539")


        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "Contingencia539_DadosRemover", False, True, False)
            Return False
        End Try


    End Function

#End Region

#Region "ApagarLogsLT"
    ''' <summary>
    ''' Starts LogsLT.DeleteFiles on a low-priority background thread, passing the folder and the
    ''' retention days in a dictionary keyed caminho and diasLogs; it returns True at once, before
    ''' any file is deleted.
    ''' </summary>
    Public Function Th_ApagarLogsLT(caminho_ As String, diasLogs_ As String)

        Dim Parametros As New Dictionary(Of String, String)

        Parametros.Add("caminho", caminho_)
        Parametros.Add("diasLogs", diasLogs_)

        Dim apagarLogs As New LogsLT

        Dim thBuscarPromocao As New Threading.Thread(AddressOf apagarLogs.DeleteFiles)

        thBuscarPromocao.Priority = Threading.ThreadPriority.Lowest
        thBuscarPromocao.IsBackground = True
        thBuscarPromocao.Start(Parametros)

        Return True
    End Function
#End Region

#Region "Segurança da Contingência 0539"
    Public Function Contingencia539_RetornarDados(filial As Integer, caixa As Integer, dtInicial As String, dtFinal As String, ByRef objRetWS As Object)

        Dim data As String = JsonConvert.SerializeObject("")
        Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            ' Date-range form: a GET to /api/Contingencia539 with filial, caixa, dataInicial and
            ' dataFinal, with the reply read as a list of ret539Dados.
            Dim paramsConsulta As String = "?" & "filial=" & filial & "&caixa=" & caixa & "&dataInicial=" & dtInicial & "&dataFinal=" & dtFinal

            Dim Get_url As String = String.Format("{0}/api/Contingencia539" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            Dim jsonRet As String
            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)

            ' A reply of null deserializes to Nothing, so objRetWS can be Nothing while the method
            ' returns True.
            objRetWS = JsonConvert.DeserializeObject(Of List(Of RetornosWS.ret539Dados))(jsonRet.ToString())
            Return True

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "Contingencia539_RetornarDados", False, True, False)
            Return False
        End Try

    End Function

    ''' <summary>Selecionar status 0 ou 1 da tabela [contingencia_539] para retornar os dados associados ao status</summary>
    Public Function Contingencia539_RetornarDados(filial As Integer, caixa As Integer, dtInicial As String, num_nfce As Long, tipo As Integer, ByRef objRetWS As Object)

        Dim data As String = JsonConvert.SerializeObject("")
        Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            ' Same endpoint as the range form, filtered by one day (datareg), one num_nfce and
            ' tipo; the two overloads are told apart by their parameter count.
            Dim paramsConsulta As String = "?" & "filial=" & filial & "&caixa=" & caixa & "&datareg=" & dtInicial & "&num_nfce=" & num_nfce & "&tipo=" & tipo

            Dim Get_url As String = String.Format("{0}/api/Contingencia539" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            Dim jsonRet As String
            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)

            objRetWS = JsonConvert.DeserializeObject(Of List(Of RetornosWS.ret539Dados))(jsonRet.ToString())
            Return True

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "Contingencia539_RetornarDados", False, True, False)
            Return False
        End Try

    End Function


    ''' <summary>Processar as pendencias juto ao servidor e gravar retorno</summary>
    Public Function Contingencia539_ProcessarDados(stringJson As String, Optional removerRegistrosTabela As Boolean = True) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim retObj As Object = Nothing
            Dim data As New Dictionary(Of String, String)

            data.Add("TipoArquivo", "CONTINGENCIA539_PROCESSARDADOS")
            ' The Boolean is appended as text, so JSON J with the default gives "J|True"; the flag
            ' is whatever follows the last pipe.
            data.Add("ParametroConsulta", stringJson & "|" & removerRegistrosTabela)
            Return processarConsultasSG(data, retObj, "Contingencia539")


        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "Contingencia539_ProcessarDados", False, True, False)
            Return False
        End Try
    End Function

#End Region

#Region "Recriar Arquivo Base do PDV Retornar Dados"
    Public Function RecriarArquivo_Retornar(filial As Integer, caixa As Integer, ByRef objRetWS As Object)

        Dim data As String = JsonConvert.SerializeObject("")
        Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            ' A GET to /api/RecriarArquivo with filial and caixa; the reply is read as a list of
            ' retRecriarArquivoDados.
            Dim paramsConsulta As String = "?" & "filial=" & filial & "&caixa=" & caixa

            Dim Get_url As String = String.Format("{0}/api/RecriarArquivo" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            Dim jsonRet As String
            jsonRet = SendRequest(Get_Uri, DataBc, "application/json", "GET", "", 0)

            objRetWS = JsonConvert.DeserializeObject(Of List(Of RetornosWS.retRecriarArquivoDados))(jsonRet.ToString())
            Return True

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "RecriarArquivo_RetornarDados", False, True, False)
            Return False
        End Try

    End Function

    ''' <summary>Enviar para servidor </summary>
    Public Function RecriarArquivo_Processar(stringJson As String, retArquivo As String, nomeArquivo As String) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim retObj As Object = Nothing
            Dim data As New Dictionary(Of String, String)

            ' The three text values go into the dictionary under their own names instead of
            ' ParametroConsulta; TipoArquivo RECRIARARQUIVO_PROCESSAR picks the reply type, and
            ' the request goes to the RecriarArquivo controller.
            data.Add("TipoArquivo", "RECRIARARQUIVO_PROCESSAR")
            data.Add("stringJson", stringJson)
            data.Add("retArquivo", retArquivo)
            data.Add("nomeArquivo", nomeArquivo)
            Return processarConsultasSG(data, retObj, "RecriarArquivo")

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "RecriarArquivo_Processar", False, True, False)
            Return False
        End Try
    End Function

#End Region

#Region "Verifica Data Hora"
    ''' <summary>
    ''' Hands the check to ClsPlugin's TrVerificaDataHora on a low-priority background thread; True
    ''' means the thread started, not that the time was verified.
    ''' </summary>
    Public Function VerificaDataHora(Tipo As Integer, bExibeMsgERRO As Boolean, ByRef ClsPlugin As Object) As Boolean
        Try
            Dim ThVerdataHora As New Threading.Thread(AddressOf trVerificaDataHora)

            ' A List(Of Object) keeps the Integer, the Boolean and the plugin object as they are,
            ' for unpacking in trVerificaDataHora in the same order.
            Dim param As New List(Of Object)
            param.Add(Tipo)
            param.Add(bExibeMsgERRO)
            param.Add(ClsPlugin)

            ThVerdataHora.Priority = Threading.ThreadPriority.Lowest
            ThVerdataHora.IsBackground = True
            ThVerdataHora.Start(param)

            Return True

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "VerificaDataHora", False, True, False)
            Return False
        End Try

    End Function

    Private Sub trVerificaDataHora(parametros As Object)
        Try
            Dim lstObj As List(Of Object) = parametros

            Dim Tipo As Integer = lstObj.Item(0)
            Dim bExibeMsgERRO As Boolean = lstObj.Item(1)
            Dim ClsPlugin As Object = lstObj.Item(2)

            If ClsPlugin IsNot Nothing Then
                ' Late-bound call: a plugin without that method throws at run time, and the error
                ' is logged. With ClsPlugin Nothing, the thread just ends.
                ClsPlugin.TrVerificaDataHora(Tipo, bExibeMsgERRO)
            End If

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsWsPDV", "trVerificaDataHora", False, True, False)
        End Try
    End Sub

#End Region

#Region "Liberação Remota"

    ''' <summary>Abrir Liberação Remota da Fila</summary>
    ''' <returns>Código Liberação Remota Status salvo no Servidor</returns>
    Public Function WsLinearLiberacaoRemotaSolicitar(ByRef objRetWS As Object, empresa As Integer, operador As Integer, caixa As Integer, observacao As String, datahora As String, cupom As Integer, codtipoliberacao As Integer) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim retWS As Object

            ' retWS is still Nothing here, so sRetorno goes out empty; observacao and datahora are
            ' placed in the query without encoding.
            Dim paramsConsulta As String = "?sRetorno=" & retWS & "&empresa=" & empresa & "&operador=" & operador & "&caixa=" & caixa & "&observacao=" & observacao & "&datahora=" & datahora & "&cupom=" & cupom & "&codtipoliberacao=" & codtipoliberacao
            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            Dim Get_url As String = String.Format("{0}/api/LiberacaoRemota" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            ' WRequest's reply is kept as an Object and returned through the Boolean result: a
            ' body of true or false converts, and other text throws and gives False.
            retWS = WRequest(Get_Uri, DataBc, "application/json", "GET", "", "")

            Return retWS

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsWSPDV", "WsLinearLiberacaoRemotaSolicitar", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>Verificar Status da Liberação Remota na Fila</summary>
    ''' <returns>Retorna String do Json</returns>
    Public Function WsLinearLiberacaoRemotaConsultar(ByRef objRetWS As Object, ByRef strRetorno As String, ByRef strUsuarioLiberacao As String, empresa As Integer, caixa As Integer, datahora As String, cupom As Integer) As Boolean
        Try
            Dim urlServer As String = LeINI("wslinear", "hostaddress", "", "")

            Dim objRetorno As Object

            ' objRetorno is Nothing here, so sRetorno is sent empty.
            Dim paramsConsulta As String = "?sRetorno=" & objRetorno & "&empresa=" & empresa & "&caixa=" & caixa & "&datahora=" & datahora & "&cupom=" & cupom
            Dim data As String = JsonConvert.SerializeObject("")
            Dim DataBc() As Byte = System.Text.Encoding.UTF8.GetBytes(data)
            Dim Get_url As String = String.Format("{0}/api/LiberacaoRemota" & paramsConsulta, urlServer)
            Dim Get_Uri As Uri = New Uri(Get_url)

            Dim retWS As String
            retWS = WRequest(Get_Uri, DataBc, "application/json", "GET", "", "")

            ' Every double quote is removed from the raw reply, so a JSON string "ABC" comes back
            ' as ABC.
            strRetorno = Replace(retWS, """", "")

            ' True only means the request did not throw; the status itself is in strRetorno.
            Return True

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & " - " & ex.StackTrace, "clsWSPDV", "WsLinearLiberacaoRemotaConsultar", False, False, False)
            Return False
        End Try
    End Function


#End Region


End Class
