' Sends point-of-sale sales to a partner's affiliate transactions endpoint, either one sale at a
' time as JSON or a whole day as a semicolon-delimited text report. GerarVendaMeliuz reads a
' sale's header, payments, items and product categories from the local database and builds a
' RoutTransactionPost holding a single Transaction. Meliuz_EnviarVenda posts that object and
' records the outcome through Integracao_Logs. Meliuz_EnviarVenda_Pendente reads the integration
' settings and pending rows, calls Meliuz_EnviarVenda for each, and marks successful rows. Every
' HTTP call goes through EnviaRequisicao, which hands the response text back through Retorno. The
' methods share the outer cSql variable, and each query overwrites it before running.
Imports CydeRo.Entities
Imports VelleTo.Entities
Imports VelleTo.Integracao
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text

Namespace Meliuz
''' <summary>
''' ComClass exposes the public methods to COM callers, so their names and parameter lists act as an
''' external interface.
''' </summary>
<ComClass()>
Public Class clsMeliuz

    ''' <summary>
    ''' Builds a day report with an "H" summary line, one line per sale and a "T" trailer, then
    ''' posts it as text/plain and returns EnviaRequisicao's result; any exception is logged and the
    ''' function returns False.
    ''' </summary>
    Public Function Meliuz_EnviarRelatorio(Token As String, urlBase As String, Caixa As Integer, cnpjEmpresa As String, CNPJParceiro As String, DataVenda As String) As Boolean

        Dim myDAL As New ClsDAL()
        Dim contadorLinhas As Integer = 0
        ' Running sum of every product total_value across all sales of the day, cancelled products
        ' included because status is not filtered; it feeds the "H" line.
        Dim ValorTotal As Double
        Dim objPost As RoutTransactionPost

        ' Scratch buffer reused three ways: the payments field, the products field, and finally
        ' the "H" line.
        Dim cMPs = ""
        Dim cTransactions = ""
        Dim Message As String
        Dim Retorno As String = ""

        Dim objHeaders As New Dictionary(Of String, String)

        Try
            ' Quotes in DataVenda are doubled before it is embedded in SQL. Every integracao row
            ' for the date is included, whatever its status or till; each sale is rebuilt with its own till.
            cSql = "select nrv, caixa,tel_consumidor, serie from integracao where data = '" & Replace(DataVenda, "'", "''") & "' order by nrv, data"
            Dim dtVendasPendentes As DataTable = myDAL.ExecutaQueryDT(cSql, "")

            For Each dr As DataRow In dtVendasPendentes.Rows

                'Gerando arquivo de Transação
                objPost = GerarVendaMeliuz(dr("nrv"), dr("caixa"), cnpjEmpresa, CNPJParceiro, DataVenda, dr("tel_consumidor"), dr("serie"))

                If cTransactions <> "" Then
                    cTransactions = cTransactions & vbCrLf
                End If

                ' Each sale line has 14 quoted fields separated by ";": id, value, discount,
                ' extra, status, created_at, order, employee, phone, three blanks, payments and
                ' products. Only the last field has no trailing ";".
                cTransactions = cTransactions & """" & objPost.transactions(0).transaction_id & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).value.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).discount_value.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).extra_value.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).status.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).created_at.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).affiliate.order_id.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).affiliate.employee_id.ToString & """;"
                cTransactions = cTransactions & """" & objPost.transactions(0).customer.phone_number.ToString & """;"
                ' The three empty quoted fields keep later columns in fixed positions.
                cTransactions = cTransactions & """"";"
                cTransactions = cTransactions & """"";"
                cTransactions = cTransactions & """"";"

                'Payments
                For Each itemMP As Meliuz.Payment In objPost.transactions(0).payments

                    If cMPs <> "" Then
                        cMPs = cMPs & "|"
                    End If

                    ' Payments become "method:value" pairs joined by "|". For example, two
                    ' payments of 30 and 20 give "<method>:30|<method>:20", with each method being
                    ' whatever RetMPMeliuz returned.
                    cMPs = cMPs & itemMP.method & ":" & itemMP.value

                Next

                cTransactions = cTransactions & """" & cMPs & """;"

                cMPs = ""

                For Each itemProduct As Meliuz.Product In objPost.transactions(0).products

                    If cMPs <> "" Then
                        cMPs = cMPs & "|"
                    End If

                    ' Each product becomes "ean:sku:quantity:total:status", and products are
                    ' joined by "|". Numbers are rendered with the current culture's formatting.
                    cMPs = cMPs & itemProduct.ean_id & ":" &
                                  itemProduct.sku_id & ":" &
                                  itemProduct.quantity & ":" &
                                  itemProduct.total_value & ":" &
                                  itemProduct.status

                    ValorTotal = ValorTotal + itemProduct.total_value

                Next

                cTransactions = cTransactions & """" & cMPs & """"
                ' Emptied again, so the next sale's payments do not start with these products.
                cMPs = ""

                ' Counts sale lines for the "H" line's second field.
                contadorLinhas = contadorLinhas + 1

            Next

            'Rodapé
            cTransactions = cTransactions & vbCrLf
            ' "H" line fields: count, formatted total, partner CNPJ, company CNPJ, till padded to
            ' three digits (7 gives "007"), current UTC time with "Z", sale day as yyyy-MM-dd, the
            ' local UTC offset in hours ("zz", for example "-03"), and a literal "1".
            cMPs = """H"";" & """" & contadorLinhas.ToString & """;" & """" & gVgPt(ValorTotal.ToString, False) & """;" & """" & CNPJParceiro & """;" & """" & cnpjEmpresa & """;" & """" & Caixa.ToString("000") & """;" & """" & DateTime.Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z"";" & """" & Convert.ToDateTime(DataVenda).ToString("yyyy-MM-dd") & """;" & """" & DateTime.Now.ToString("zz") & """;" & """1""" & vbCrLf

            ' "T" trailer line: partner CNPJ, company CNPJ and the padded till.
            Message = "" & """" & "T" & """" & ";"

            Message = Message & """" & CNPJParceiro & """" & ";"

            Message = Message & """" & cnpjEmpresa & """" & ";"

            Message = Message & """" & Caixa.ToString("000") & """" & vbCrLf

            ' Final order is "H" line, sale lines, then "T" line. The CRLF appended to
            ' cTransactions just above puts the trailer on its own line.
            Message = cMPs & cTransactions & Message

            ' EnviaRequisicao reads "Method" to choose the verb and whether a body is written, and
            ' sends "token" as the Authorization header; "jsondata" is not read there.
            objHeaders.Add("Method", "POST")
            objHeaders.Add("token", Token)
            objHeaders.Add("jsondata", "")

            Return EnviaRequisicao(objHeaders, Retorno, urlBase, Message, "text/plain")

        Catch ex As Exception
            ' No Return follows, so after logging, the function yields False.
            CriarLog("Erro ao tentar gravar a venda Méliuz: " & ex.Message & " / " & ex.StackTrace, "clsMeliuz", "Meliuz_EnviarRelatorio", False, False, False)
        End Try

    End Function

    ''' <summary>
    ''' Posts one sale as JSON, records the attempt through Integracao_Logs, and returns whether the
    ''' post succeeded. The result is False when the sale is not found or any step throws.
    ''' objRetLogs is passed through to Gravar_Log.
    ''' </summary>
    Public Function Meliuz_EnviarVenda(Token As String, urlBase As String, NRV As Int64, Caixa As Integer, cnpjEmpresa As String, CNPJParceiro As String, DataVenda As String, Tel_Cliente_Meliuz As String, lSerie As Int64, Filial As Integer, ByRef objRetLogs As Object, Optional id_Logs As Int64 = 0) As Boolean

        Dim objHeaders As New Dictionary(Of String, String)
        Dim Retorno As String = ""
        Dim vRes As Object = Nothing
        Dim pResult As Boolean
        Dim controller As New VelleTo.Integracao.Integracao_Logs
        Dim settings As New Newtonsoft.Json.JsonSerializerSettings

        Try

            ' DataVenda is converted implicitly to the Date parameter; a Nothing result means no
            ' sale row matched or the build failed.
            vRes = GerarVendaMeliuz(NRV, Caixa, cnpjEmpresa, CNPJParceiro, DataVenda, Tel_Cliente_Meliuz, lSerie)

            If vRes IsNot Nothing Then

                objHeaders.Add("Method", "POST")
                objHeaders.Add("token", Token)
                objHeaders.Add("jsondata", "")

                pResult = EnviaRequisicao(objHeaders, Retorno, urlBase, vRes, "application/json")

            Else
                ' pResult stays False here and Retorno stays empty, so the failure branch below
                ' runs but the log condition writes no record.
                CriarLog("Não conseguiu localizar informações da venda NRV: " & NRV & " data " & Convert.ToDateTime(DataVenda).ToString("yyyy-MM-dd") & " caixa " & Caixa & ". Venda não será integrada.", "", "", False, False, False)
            End If

            ' An existing log id links this attempt to that log row. Without one, id keeps
            ' whatever default Integracao_Logs gives it.
            If id_Logs > 0 Then
                controller.id = id_Logs
            End If
            controller.nome_integracao = "MELIUZ"
            ' Local date and short local time of the attempt, not of the sale.
            controller.data = DateTime.Now.ToString("yyyy-MM-dd")
            controller.hora = DateTime.Now.ToShortTimeString
            controller.filial = Filial
            controller.url = urlBase
            controller.origem = "ZenbeZo"
            controller.id_origem = Caixa.ToString
            controller.retorno = Retorno

            ' On failure the payload is stored with nulls omitted, matching what EnviaRequisicao
            ' sent.
            If pResult = False Then
                settings.NullValueHandling = NullValueHandling.Ignore
                controller.payload = JsonConvert.SerializeObject(vRes, settings)
                controller.status = 0
            Else
                controller.status = 1
                'Não é preciso gravar o payload caso o envio tenha sido bem-sucedido.
                controller.payload = ""
            End If

            ' A failure is recorded only if the server or error path returned text. A success is
            ' recorded only when id is positive, for example after an earlier failed attempt
            ' supplied id_Logs. A timeout, which leaves Retorno empty, is not recorded.
            If (controller.status = 0 And controller.retorno <> "") Or (controller.status = 1 And controller.id > 0) Then
                controller.Gravar_Log(objRetLogs)
            End If

            Return pResult

        Catch ex As Exception
            CriarLog("Erro ao tentar gravar a venda Méliuz: " & ex.Message & " / " & ex.StackTrace, "clsMeliuz", "Meliuz_EnviarVenda", False, False, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends one HTTP request and returns True only for status 200, 202 or 204. Retorno receives
    ''' the response body, or on an error response the error body. It is set to "" when no readable
    ''' error body exists.
    ''' </summary>
    Private Function EnviaRequisicao(
                                    data As Dictionary(Of String, String),
                                    ByRef Retorno As String,
                                    urlCompleta As String,
                                    Optional objPost As Object = Nothing,
                                    Optional ContentType As String = "application/json") As Boolean

        Dim Request As System.Net.HttpWebRequest
        Dim Contents As Stream
        Dim Sreader As StreamReader
        Dim StringContent As String

        Try

            Dim objCookies As New System.Net.CookieContainer

            Request = System.Net.WebRequest.Create(urlCompleta)
            Request.CookieContainer = objCookies

            Request.ContentType = ContentType

            Dim settings As New Newtonsoft.Json.JsonSerializerSettings
            Dim jsonPayload As String = ""

            CriarLog("EnviaRequisicao - urlCompleta: " & urlCompleta, "", "", False, False, False)

            ' The dictionary must hold "Method" and "token". A missing key throws and ends in the
            ' general Catch with False.
            Request.Method = data("Method").ToString

            Request.Headers.Add("Authorization", data("token"))
            Request.CookieContainer = objCookies
            ' 8000 ms. When it expires, a WebException is raised without a response, so Retorno
            ' comes back empty.
            Request.Timeout = 8000

            ' Only POST writes a body. DELETE and GET fall straight through to reading the
            ' response.
            Select Case data("Method")
                Case "POST" 'Vai enviar dados
                    If ContentType = "application/json" Then
                        settings.NullValueHandling = NullValueHandling.Ignore
                        ' Null members are dropped from the JSON, for example customer when no
                        ' phone was given, or phone_number when its length was rejected.
                        jsonPayload = JsonConvert.SerializeObject(objPost, settings)
                        CriarLog("Json Venda: " & jsonPayload, "", "", False, False, False)
                    ElseIf ContentType = "text/plain" Then
                        ' text/plain sends objPost's text unchanged. Any other content type leaves
                        ' jsonPayload empty and posts an empty body.
                        jsonPayload = objPost.ToString
                    End If
                    ' ContentLength must be the UTF-8 byte count, not the character count; an
                    ' accented letter such as "ç" takes two bytes.
                    Dim byteArray = System.Text.Encoding.UTF8.GetBytes(jsonPayload)

                    Request.ContentLength = byteArray.Length
                    Dim dataStream = Request.GetRequestStream()
                    dataStream.Write(byteArray, 0, byteArray.Length)
                    dataStream.Close()
                Case "DELETE" 'Exclui algo
                Case "GET" 'Trata a resposta da operação
            End Select

            ' HttpWebRequest raises WebException for 4xx and 5xx statuses, so those are handled in
            ' the Catch below rather than here.
            Using Response As System.Net.HttpWebResponse = CType(Request.GetResponse, System.Net.HttpWebResponse)
                Contents = Response.GetResponseStream
                Sreader = New StreamReader(Contents)
                StringContent = Sreader.ReadToEnd()
                Contents.Close()
                Retorno = StringContent

                Try
                    CriarLog("Retorno Requisição Méliuz: " & Response.StatusCode & " - " & Response.StatusDescription, "", "", False, False, False)

                    ' An empty body, as with 204, is replaced by the status code and description,
                    ' so Meliuz_EnviarVenda still sees non-empty Retorno.
                    If Retorno = "" Then
                        Retorno = Response.StatusCode & " - " & Response.StatusDescription
                    End If

                Catch ex As Exception
                    CriarLog("Não foi possível gravar o status de retorno.", "clsMeliuz", "EnviaRequiscao", False, True, False)
                End Try

                ' Any other status that reaches here, for example 201, returns False even though
                ' the request was delivered.
                If Response.StatusCode = System.Net.HttpStatusCode.OK Or Response.StatusCode = System.Net.HttpStatusCode.NoContent Or Response.StatusCode = System.Net.HttpStatusCode.Accepted Then
                    Return True
                Else
                    Return False
                End If

            End Using

        Catch ex As Net.WebException
            ' ContentLength of -1 (unknown length) also passes this test, so its body is read.
            If ex.Response IsNot Nothing AndAlso ex.Response.ContentLength <> 0 Then
                Using str As Stream = ex.Response.GetResponseStream()
                    Using sr As StreamReader = New StreamReader(str)
                        Retorno = sr.ReadToEnd()
                        CriarLog("Erro: " & Retorno, "clsMeliuz", "EnviaRequisicao", False, False, False)
                        Return False
                    End Using
                End Using
            End If
            CriarLog("Erro: " & ex.Message, "clsMeliuz", "EnviaRequisicao", False, False, False)
            ' Cleared so callers can tell that no server text is available.
            Retorno = ""
            Return False

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsMeliuz", "EnviaRequisicao", False, False, False)
            Retorno = ""
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads one sale identified by series, number, till and day, and returns a RoutTransactionPost
    ''' with one Transaction. It returns Nothing when the sale is absent or any query or conversion
    ''' throws.
    ''' </summary>
    Public Function GerarVendaMeliuz(NRV As Int64, Caixa As Integer, CNPJEmpresa As String, CNPJParceiro As String, DataVenda As Date, Tel_cliente_Meliuz As String, lSerie As Int64) As Object

        Dim Transactions As New RoutTransactionPost
        Dim Transaction As New Transaction
        Dim Affiliate As New Affiliate
        Dim Customer As New Customer

        Dim plugin As New clsPlugin

        Dim myDAL As New ClsDAL()

        Try

            ''VENDA
            cSql = "select d.caixa, d.nrv, d.num_nfce, d.serie, d.data, d.hora, d.nfce_cancelada, d.operador, opr.cod_interno as cod_interno_opr, "
            ' Gross minus item discount and retroactive discount per item, summed over the sale's
            ' items.
            cSql = cSql & "sum((((i.quantidade * i.vlrunitario) - i.desconto) - i.descretro)) as totalliqcupom, "
            ' Payments with tipofin 4 are kept apart from the others. totalmp, descsub and acrsub
            ' cover the other payment types, while totalmpTroca sums only type 4.
            cSql = cSql & "(select sum(vlrmp) from mpcfe m where m.caixa = d.caixa and m.nrv = d.nrv and m.data = d.data and m.serie = d.serie and m.tipofin<>4) as totalmp, "
            cSql = cSql & "(select sum(vlrmp) from mpcfe m where m.caixa = d.caixa and m.nrv = d.nrv and m.data = d.data and m.serie = d.serie and m.tipofin=4) as totalmpTroca, "
            cSql = cSql & "(select sum(descsub) from mpcfe m where m.caixa = d.caixa and m.nrv = d.nrv and m.data = d.data and m.serie = d.serie and m.tipofin<>4) as descsub,"
            cSql = cSql & "(select sum(acrsub) from mpcfe m where m.caixa = d.caixa and m.nrv = d.nrv and m.data = d.data and m.serie = d.serie and m.tipofin<>4) as acrsub "
            cSql = cSql & "from dados_nfce d "
            cSql = cSql & "left outer join itenscfe i on i.caixa = d.caixa and i.nrv = d.nrv and i.data = d.data "
            cSql = cSql & "left outer join operador opr on opr.id = d.operador "
            cSql = cSql & " and i.serie = d.serie "
            ' Numeric keys are concatenated as digits, and the day is compared as yyyy-MM-dd text.
            cSql = cSql & "where d.serie = " & lSerie & " and d.nrv = " & NRV & " and d.caixa = " & Caixa & " and d.data = '" & DataVenda.ToString("yyyy-MM-dd") & "'"
            Dim dtVendas As DataTable = myDAL.ExecutaQueryDT(cSql, "")

            ' Because the query aggregates without GROUP BY, it returns one row even when no sale
            ' matches. That is why a null data is also checked below.
            If dtVendas.Rows.Count = 0 Then
                Return Nothing
            End If

            For Each drVenda As DataRow In dtVendas.Rows

                If IsDBNull(drVenda("data")) Then
                    drVenda = Nothing
                    dtVendas = Nothing
                    Return Nothing
                End If

                ' The id is the sale's UTC timestamp, company CNPJ, till and NFC-e number joined
                ' by "|". If hora holds text such as "yyyy-MM-dd HH:mm:ss", Mid(…,12,8) keeps
                ' "HH:mm:ss". With a -03 offset, 14:05:09 local becomes 17:05:09Z.
                Transaction.transaction_id = Convert.ToDateTime(drVenda("data") & " " & Mid(drVenda("hora"), 12, 8)).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z" & "|" & CNPJEmpresa & "|" & Caixa & "|" & drVenda("num_nfce")
                Transaction.currency = "BRL"
                Transaction.value = plugin.FormatABNT(fgVerificaNulo(drVenda("totalmp"), 0))
                Transaction.extra_value = fgVerificaNulo(drVenda("acrsub"), 0)
                ' Exchange payments count as discount. For example, descsub 2.00 plus a type-4
                ' payment of 15.00 gives 17.00.
                Transaction.discount_value = fgVerificaNulo(drVenda("descsub"), 0) + fgVerificaNulo(drVenda("totalmpTroca"), 0)
                ' A zero flag is sent as "approved" and any other value as "cancelled".
                If drVenda("nfce_cancelada") = 0 Then
                    Transaction.status = "approved"
                Else
                    Transaction.status = "cancelled"
                End If
                Transaction.origin = "real-time"
                ' Same timestamp as the id's first segment.
                Transaction.created_at = Convert.ToDateTime(drVenda("data") & " " & Mid(drVenda("hora"), 12, 8)).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z"

                Transaction.affiliate.order_id = drVenda("num_nfce")
                Transaction.affiliate.partner_id = CNPJParceiro 'cnpj do parceiro
                Transaction.affiliate.branch_id = CNPJEmpresa 'cnpj do cliente
                Transaction.affiliate.employee_id = drVenda("cod_interno_opr")
                Transaction.affiliate.terminal_id = Caixa

                ' A customer is attached only when a phone is given. The 10–11 length test uses
                ' the untrimmed string, so a 9-digit number with a trailing space passes.
                If Tel_cliente_Meliuz.Trim <> "" Then
                    Transaction.customer = New Customer
                    If Len(Tel_cliente_Meliuz) >= 10 And Len(Tel_cliente_Meliuz) <= 11 Then
                        Transaction.customer.phone_number = Tel_cliente_Meliuz
                    Else
                        Transaction.customer.phone_number = Nothing
                    End If
                End If

            Next

            'MPs
            'Buscando Autorizações
            cSql = "select mp.nrv, mp.caixa, mp.serie, mp.codmp, mp.vlrmp, mp.vlr_troco, mp.data, mp.codautorizacao, tef.bin, tef.parcelas "
            cSql = cSql & "from mpcfe mp "
            ' Payments without a matching TEF row keep null bin and parcelas from the left join.
            cSql = cSql & "left outer join tef on tef.coo = mp.nrv and mp.caixa = tef.caixa and mp.vlrmp = tef.valortef and mp.codautorizacao = tef.autorizatrans "
            ' Type-4 payments are left out here because they were already folded into
            ' discount_value.
            cSql = cSql & "where tipofin <> 4 and mp.nrv = " & NRV & " and mp.caixa = " & Caixa & " and mp.serie = " & lSerie & " and mp.data = '" & DataVenda.ToString("yyyy-MM-dd") & "'"
            Dim dtMpsVenda As DataTable = myDAL.ExecutaQueryDT(cSql, "")

            For Each DRMp As DataRow In dtMpsVenda.Rows

                Dim objPayments_Simple As New Payment

                objPayments_Simple.method = RetMPMeliuz(DRMp("codmp"))
                objPayments_Simple.value = DRMp("vlrmp")
                ' For card codes 3 and 4, a single installment is sent as 0. For example, parcelas
                ' 3 is sent as 3.
                If DRMp("codmp") = 3 Or DRMp("codmp") = 4 Then 'Os campos abaixo só são preenchidos qdo: Cartão de Crédito (3) ou Cartão de Débito (4) 
                    If DRMp("parcelas") = 1 Then
                        objPayments_Simple.installments = 0
                    Else
                        objPayments_Simple.installments = DRMp("parcelas")
                    End If
                    objPayments_Simple.authorization_code = DRMp("codautorizacao")
                    objPayments_Simple.bin = DRMp("bin")
                Else

                    objPayments_Simple.installments = 0
                    ' For other methods, tendered amount is value plus change. For example, vlrmp
                    ' 50 with vlr_troco 10 gives paid 60 and change 10.
                    objPayments_Simple.paid_value = DRMp("vlrmp") + DRMp("vlr_troco")
                    objPayments_Simple.change_value = DRMp("vlr_troco")

                End If

                Transaction.payments.Add(objPayments_Simple)

            Next

            'ITENS DE VENDA
            Dim objProduct As Product

            cSql = "select it.nrv, it.caixa, it.serie, it.data, it.codigo, it.cod_red, it.nome_s, it.quantidade, it.UN, it.vlrunitario, it.desconto, it.descretro, it.cancelado, it.statuscupom,"
            cSql = cSql & "(it.desconto + it.descretro) as descontototalitem,(it.quantidade * it.vlrunitario) as valortotalitem, "
            cSql = cSql & "it.descretro, it.desconto "
            cSql = cSql & "from itenscfe it "

            ' Every item row of the sale is read, cancelled ones included; those are sent with
            ' status "cancelled".
            cSql = cSql & "where it.nrv = " & NRV & " and it.caixa = " & Caixa & " and it.serie = " & lSerie & " and it.data = '" & DataVenda.ToString("yyyy-MM-dd") & "'"
            Dim dtItensVenda As DataTable = myDAL.ExecutaQueryDT(cSql, "")

            For Each drItensVenda As DataRow In dtItensVenda.Rows

                objProduct = New Product

                ' Val reads leading digits only. For example, "789abc" gives 789, and text
                ' starting with a letter gives 0.
                objProduct.ean_id = Val(drItensVenda("codigo"))
                objProduct.sku_id = drItensVenda("cod_red")
                objProduct.name = drItensVenda("nome_s")

                'Obtendo os departamentos, seções e famílias
                cSql = "select p.codred, p.es1_familia,sf.tab_desc as familia, p.es1_departamento,sd.tab_desc as departamento, p.es1_secao, sc.tab_desc as secao "
                cSql = cSql & "from produtos p "
                cSql = cSql & "left outer join st_familia sf on sf.tab_cod = p.es1_familia "
                cSql = cSql & "left outer join st_departamento sd on sd.tab_cod = p.es1_departamento "
                cSql = cSql & "left outer join st_secao sc on sc.tab_cod = p.es1_secao "
                cSql = cSql & "where p.codred = " & drItensVenda("cod_red").ToString & " "
                cSql = cSql & "limit 1 "

                ' At most one row is returned. When the product is not found, the loop does
                ' nothing and categories stays empty.
                Dim dr As DataTable = myDAL.ExecutaQueryDT(cSql, nomeArquivoPLU)

                For Each itemCat In dr.Rows

                    ' Levels nest: department is added only under a positive family, and section
                    ' only under a positive department. For example, family 5 with department 0
                    ' yields just the family, while family 0 yields the single "999999" "Diversos"
                    ' category.
                    If itemCat("es1_familia") > 0 Then
                        Dim aNivelCat As New Category
                        aNivelCat.category_id = itemCat("es1_familia")
                        aNivelCat.category_name = fgVerificaNulo(itemCat("familia"), "SEM NOME")
                        objProduct.categories.Add(aNivelCat)

                        If itemCat("es1_departamento") > 0 Then
                            Dim bNivelCat As New Category
                            bNivelCat.category_id = itemCat("es1_departamento")
                            bNivelCat.category_name = fgVerificaNulo(itemCat("departamento"), "SEM NOME")
                            objProduct.categories.Add(bNivelCat)

                            If itemCat("es1_secao") > 0 Then
                                Dim cNivelCat As New Category
                                cNivelCat.category_id = itemCat("es1_secao")
                                cNivelCat.category_name = fgVerificaNulo(itemCat("secao"), "SEM NOME")
                                objProduct.categories.Add(cNivelCat)
                            End If
                        End If
                    Else
                        Dim aNivelCat As New Category
                        aNivelCat.category_id = "999999"
                        aNivelCat.category_name = "Diversos"
                        objProduct.categories.Add(aNivelCat)
                    End If

                Next

                objProduct.quantity = drItensVenda("quantidade")
                objProduct.measurement_unit = "unit"
                objProduct.unit_value = drItensVenda("vlrunitario")
                objProduct.total_discount_value = drItensVenda("descontototalitem")
                ' Gross minus both discounts. If FormatABNT gives 10.00 for 2 × 5.00, discounts of
                ' 1.00 and 0.50 leave 8.50.
                objProduct.total_value = plugin.FormatABNT(drItensVenda("valortotalitem")) - drItensVenda("descretro") - drItensVenda("desconto")
                If drItensVenda("cancelado") = 0 Then
                    objProduct.status = "confirmed"
                Else
                    objProduct.status = "cancelled"
                End If

                Transaction.products.Add(objProduct)

            Next

            ' Exactly one transaction is added; Meliuz_EnviarRelatorio depends on this by reading
            ' transactions(0).
            Transactions.transactions.Add(Transaction)

            Return Transactions

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message & vbCrLf & ex.StackTrace, "clsMeliuz", "GerarVendaMeliuz", False, False, False)
            ' Callers treat Nothing as "sale not available".
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the integration settings, then sends every pending sale. parametros must contain
    ''' "cnpjempresa" and "filial". Each success is marked with status 1 so the next run skips it.
    ''' </summary>
    Public Sub Meliuz_EnviarVenda_Pendente(parametros As Dictionary(Of String, String))

        Dim CNPJEmpresa As String
        Dim Filial As Integer
        Dim LinkBase As String
        Dim TokenParceiro As String

        Dim arResult As Boolean
        Dim myDAL As New ClsDAL()
        Dim objRetLogs As Object = Nothing

        Try

            CNPJEmpresa = parametros("cnpjempresa")
            Filial = Convert.ToInt32(parametros("filial"))

            ' Settings rows are selected by name. Each row supplies base_url, Alias, token,
            ' cnpjmatriz and the habilitado flag.
            cSql = "select * from integracao where nome_integracao = 'MELIUZ'"
            Dim dtIntegracao As DataTable = myDAL.ExecutaQueryDT(cSql, nomeArquivoPLU)

            If dtIntegracao.Rows.Count = 0 Then
                Exit Sub
            Else
                For Each drIntegracoes As DataRow In dtIntegracao.Rows
                    ' Exit Sub stops the whole routine here, so any settings rows after a disabled
                    ' one are not processed either.
                    If drIntegracoes("habilitado") = 0 Then
                        Exit Sub
                    End If

                    ' Guarantees a single slash before the path. For example, both "…/api" and
                    ' "…/api/" become "…/api/affiliates/<Alias>/transactions".
                    LinkBase = IIf(Right(drIntegracoes("base_url"), 1) = "/", drIntegracoes("base_url"), drIntegracoes("base_url") & "/")
                    LinkBase = LinkBase & "affiliates/" & drIntegracoes("Alias") & "/transactions"

                    ' The Authorization header value takes the form "Token <token>".
                    TokenParceiro = "Token " & drIntegracoes("token")

                    ''''''''''' VENDAS

                    cSql = "select * from integracao where status = 0"

                    ' Status 0 rows are selected regardless of settings row. The query is repeated
                    ' for each settings row, so sales marked 1 on an earlier pass are not resent.
                    Dim dtVendasPendentes As DataTable = myDAL.ExecutaQueryDT(cSql, "")

                    ' NRV and Caixa are passed as text and converted implicitly to the numeric
                    ' parameters. The partner CNPJ comes from the settings row's cnpjmatriz, and
                    ' id_logs links the attempt to its earlier log record.
                    For Each dr As DataRow In dtVendasPendentes.Rows

                        'Processando venda pendente de Integração
                        arResult = Meliuz_EnviarVenda(TokenParceiro, LinkBase, dr("NRV").ToString, dr("Caixa").ToString, CNPJEmpresa, drIntegracoes("cnpjmatriz"), dr("data"), dr("tel_consumidor"), dr("serie"), Filial, objRetLogs, dr("id_logs"))

                        If arResult = True Then
                            ' The row is matched on number, till and day, with serie left out of
                            ' the match. A failed row keeps status 0 and is retried on the next
                            ' call.
                            cSql = "update integracao set status = 1 where nrv = " & dr("NRV").ToString & " and caixa = " & dr("Caixa").ToString & " and data = '" & Convert.ToDateTime(dr("data")).ToString("yyyy-MM-dd") & "'"
                            myDAL.ExecuteSQL(cSql, AppPath & "\cfe.db3", 0)
                        End If

                    Next

                Next
            End If

        Catch ex As Exception
            ' Errors end the run after logging. Sales already marked stay marked; the rest remain
            ' pending.
            CriarLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsMeliuz", "Meliuz_EnviarVenda_Pendente", False, False, False)
        End Try

    End Sub

End Class
End Namespace
